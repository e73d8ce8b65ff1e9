/*
 * Builds two workspace views and a confirmation dialog. ComplaintsAsync loads one page of
 * complaints for the chosen period and shows a period filter, one card per complaint with open and
 * history actions, and paging. HomeAsync rebuilds the home header, which holds a search box and a
 * loading ring. For admins of non-school institutions it then loads nine data sources in parallel
 * through a HomeDashboard and turns them into metric cards, including capacity and free places. It
 * raises CountsChanged with the counts. Both views write into the shared _records and _tools
 * panels, and the per-render state lives in helper objects that handle the events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage : Page
    {
        /// <summary>
        /// ComplaintsAsync passes itself to BeginList and Paging, so later page changes and reloads
        /// come back here with the current _page and _complaintPeriodId.
        /// </summary>
        private async Task ComplaintsAsync()
        {
            // The view object carries the period box and the handlers, so events raised after this
            // method returns still reach this render's state.
            ComplaintsView view = new ComplaintsView { page = this };
            BeginList(ComplaintsAsync);
            _listing = await _service.PortalAsync("complaint_page", new JObject
            {
                ["page"] = _page,
                ["periodId"] = _complaintPeriodId
            });
            view.periods = new ComboBox
            {
                Header = T("Период")
            };
            view.periods.MinWidth = 240.0;
            // The all-periods entry is tagged "0", while real periods use their id, so each tag is
            // a string form of a period id.
            view.periods.Items.Add(new ComboBoxItem
            {
                Content = T("Сите периоди"),
                Tag = "0"
            });
            foreach (JObject item in Items(_listing, "periods").OfType<JObject>())
                view.periods.Items.Add(new ComboBoxItem
                {
                    Content = item.Value<string>("name"),
                    Tag = item["id"].ToString()
                });
            // If IsSelectedPeriod matches no item, the all-periods entry at index 0 is selected.
            view.periods.SelectedItem = view.periods.Items.OfType<ComboBoxItem>().FirstOrDefault(view.IsSelectedPeriod) ?? view.periods.Items[0];
            // The handler is attached after the initial selection is set, so setting it does not
            // trigger OnPeriodChanged.
            view.periods.SelectionChanged += view.OnPeriodChanged;
            _records.Children.Add(view.periods);
            // Only users who are neither admins nor allowed to manage see the create button. A
            // missing canCreate counts as allowed, and only an explicit false hides the button.
            if (!Admin && !_listing.Value<bool>("canManage"))
            {
                if (_listing.Value<bool?>("canCreate") != false)
                    ActionButton(_tools, "Нова поплака", view.NewComplaintAsync);
            }
            foreach (JObject item in Items(_listing, "items").OfType<JObject>())
            {
                // Each card gets its own ComplaintRow, so its Open and History buttons act on that
                // row.
                ComplaintRow entry = new ComplaintRow { view = view, row = item };
                // A missing title or status becomes an empty string. The subtitle joins the period
                // name and the translated status with " · ".
                StackPanel card = Card(entry.row.Value<string>("title") ?? "", entry.row.Value<string>("periodName") + " · " + T(entry.row.Value<string>("status") ?? ""));
                card.Children.Add(Text(entry.row.Value<string>("complainantName") ?? "", 15.0));
                ActionButton(card, "Отвори", entry.OpenAsync);
                ActionButton(card, "Историја", entry.HistoryAsync);
            }
            Paging(_listing, ComplaintsAsync);
        }

        /// <summary>
        /// The result is true only when the primary button is pressed. Close is the default button,
        /// so any other way of dismissing the dialog gives false.
        /// </summary>
        private async Task<bool> Confirm(string title, string message)
        {
            ContentDialog dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                RequestedTheme = ActualTheme,
                Title = T(title),
                Content = new TextBlock
                {
                    Text = T(message),
                    TextWrapping = TextWrapping.Wrap
                },
                PrimaryButtonText = T("Потврди"),
                CloseButtonText = T("Откажи"),
                DefaultButton = ContentDialogButton.Close
            };
            return await dialog.ShowAsync() == ContentDialogResult.Primary;
        }

        private async Task HomeAsync()
        {
            HomeDashboard home = new HomeDashboard { page = this };
            RememberView(HomeAsync);
            _homeMetricDestinations.Clear();
            // This records whether either spinner was running before both are stopped, so the
            // replacement ring created below starts in the same state. For example, if _loading is
            // active, the new ring is active and visible.
            bool loadingActive;
            if (!_loading.IsActive)
            {
                if (_homeLoading == null)
                    loadingActive = false;
                else
                    loadingActive = _homeLoading.IsActive;
            }
            else
            {
                loadingActive = true;
            }
            _loading.IsActive = false;
            _loading.Visibility = Visibility.Collapsed;
            if (_homeLoading != null)
            {
                _homeLoading.IsActive = false;
            }
            _records.Children.Clear();
            _tools.Children.Clear();
            // The header text depends on the profile: an education center first, then a
            // kindergarten, and a school in every other case.
            string overview = T(Center ? "Преглед на образовниот центар" : _profile.Value<string>("institutionType") == "kindergarten" ? "Преглед на градинката" : "Преглед на училиштето");
            // Card is used here only as a styled container, so the children it creates are cleared
            // first.
            StackPanel section = Card("", null);
            section.Children.Clear();
            // The grid has a star column for the heading and two auto columns for search and the
            // ring. It is fixed left-to-right so the columns keep that order, while the heading
            // and the search box follow the page's flow direction.
            Grid overviewRow = new Grid
            {
                ColumnSpacing = 16.0,
                FlowDirection = FlowDirection.LeftToRight
            };
            overviewRow.ColumnDefinitions.Add(new ColumnDefinition());
            overviewRow.ColumnDefinitions.Add(new ColumnDefinition
            {
                Width = GridLength.Auto
            });
            overviewRow.ColumnDefinitions.Add(new ColumnDefinition
            {
                Width = GridLength.Auto
            });
            StackPanel heading = new StackPanel
            {
                Spacing = 10.0,
                FlowDirection = FlowDirection
            };
            heading.Children.Add(Text(overview, 19.0));
            heading.Children.Add(Text(AlmanacValues.Today.ToString("D", AlmanacValues.Culture(_language)), 15.0));
            overviewRow.Children.Add(heading);
            _homeLoading = new ProgressRing
            {
                Width = 28.0,
                Height = 28.0,
                VerticalAlignment = VerticalAlignment.Center,
                IsActive = loadingActive,
                Visibility = loadingActive ? Visibility.Visible : Visibility.Collapsed
            };
            AutomationProperties.SetName(_homeLoading, T("Се подготвува почетниот преглед…"));
            home.search = new TextBox
            {
                Width = 240.0,
                PlaceholderText = T("Пребарај"),
                VerticalAlignment = VerticalAlignment.Center,
                FlowDirection = FlowDirection
            };
            AutomationProperties.SetName(home.search, home.search.PlaceholderText);
            home.search.TextChanged += home.OnSearchChanged;
            Grid.SetColumn(home.search, 1);
            overviewRow.Children.Add(home.search);
            Grid.SetColumn(_homeLoading, 2);
            overviewRow.Children.Add(_homeLoading);
            section.Children.Add(overviewRow);
            // Non-admins and schools stop here with only the header, so the metric cards are built
            // only for admin users of other institution types.
            if (!Admin || _profile.Value<string>("institutionType") == "school")
            {
                home.RefreshNavigation();
                return;
            }
            // A center needs both contract versions. Without either of them, only a notice is
            // shown.
            if (Center && (!AlmanacContract.Supports(_profile, "educationCenterVersion") || !AlmanacContract.Supports(_profile, "periodListVersion")))
            {
                section.Children.Add(Text(T("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување."), 15.0));
                home.RefreshNavigation();
                return;
            }
            // A center takes its periods from the profile, and others fetch years when
            // yearLifecycleVersion is supported. Otherwise the list is empty and the box offers
            // only the all-periods entry.
            JArray periods;
            if (Center)
                periods = Items(_profile, "periods");
            else if (AlmanacContract.Supports(_profile, "yearLifecycleVersion"))
                periods = Items(await _service.PortalAsync("years", null), "items");
            else
                periods = new JArray();
            home.period = new ComboBox
            {
                Header = T(Center ? "Период" : "Воспитна година")
            };
            home.period.MinWidth = 280.0;
            home.period.Items.Add(new ComboBoxItem
            {
                Content = T("Сите периоди"),
                Tag = ""
            });
            foreach (JObject item in periods.OfType<JObject>())
            {
                // The tag is the display name itself, and the all-periods entry has an empty tag.
                string value = item.Value<string>("name") ?? F(item, "name");
                home.period.Items.Add(new ComboBoxItem
                {
                    Content = value,
                    Tag = value
                });
            }
            home.period.SelectedItem = home.period.Items.OfType<ComboBoxItem>().FirstOrDefault(home.IsSelectedYear) ?? home.period.Items[0];
            home.period.SelectionChanged += home.OnPeriodChanged;
            _records.Children.Add(home.period);
            // The prefix and a fresh sources map and error are set before the parallel loads
            // below, which run on this home object.
            home.prefix = Center ? "ec_" : "";
            home.sources = new Dictionary<string, List<JObject>>();
            home.listingError = null;
            // All nine sources load concurrently. A recorded listingError is reported after they
            // all finish, and the method still goes on to build cards.
            await Task.WhenAll(new string[]
            {
                "children",
                "staff",
                "guardians",
                "enrollments",
                "groups",
                "programs",
                "attendance",
                "terms",
                "bookings"
            }.Select(home.LoadSourceAsync));
            if (home.listingError != null)
                Error(home.listingError);
            home.today = AlmanacValues.WireDate(AlmanacValues.Today);
            // Filter can return null, as the checks below show. Bookings are filtered only when
            // today's terms are known.
            List<JObject> currentEnrollments = home.Filter("enrollments", home.IsCurrentEnrollment);
            home.todayTerms = home.Filter("terms", home.IsTodayActive);
            home.bookings = (home.todayTerms == null) ? null : home.Filter("bookings", home.IsBookedToday);
            home.cards = new FlowPanel
            {
                Spacing = 12.0
            };
            _records.Children.Add(home.cards);
            // Center cards pass an extra kg_ec_ key as the last argument, and other cards pass
            // null there.
            home.AddCard("Вкупно деца", "children", home.sources["children"], null, Center ? "kg_ec_children" : null);
            home.AddCard(Center ? "Наставници" : "Вработени", "staff", home.sources["staff"], null, Center ? "kg_ec_staff" : null);
            home.AddCard(Center ? "Родители / старатели" : "Записи за родители", "guardians", home.sources["guardians"], null, Center ? "kg_ec_guardians" : null);
            home.AddCard("Активни деца", "children", home.ChildrenOf(currentEnrollments), null, null);
            home.AddCard("На чекање", "children", home.ChildrenOf(home.Filter("enrollments", home.IsWaiting)), null, null);
            home.AddCard(Center ? "Групи по период" : "Групи", "groups", home.sources["groups"], null, Center ? "kg_ec_groups" : null);
            // The capacity and free-place cards are built only when _year is not empty.
            if (_year != "")
            {
                List<JObject> vacancies = new List<JObject>();
                long capacity = 0L;
                long availableSpaces = 0L;
                // Missing groups make capacity unknown. Missing current enrollments also make free
                // places unknown.
                bool capacityUnknown = home.sources["groups"] == null;
                bool availabilityUnknown = capacityUnknown || currentEnrollments == null;
                foreach (JObject group in home.sources["groups"] ?? new List<JObject>())
                {
                    GroupEntryMatch groupScope = new GroupEntryMatch { scope = home, group = group };
                    long groupCapacity;
                    // Any group with a capacity that is not a number or is negative marks both
                    // metrics unknown and stops the loop, so the partial totals are not shown.
                    if (!long.TryParse(F(group, "capacity"), out groupCapacity) || groupCapacity < 0L)
                    {
                        capacityUnknown = (availabilityUnknown = true);
                        break;
                    }
                    capacity += groupCapacity;
                    // The raw capacity is written into the shared group row, so the capacity card
                    // reads each group's amount from it.
                    group["_metricAmount"] = groupCapacity;
                    // Free places are the capacity minus the distinct children currently enrolled
                    // in the group, with a floor of zero. For example, a capacity of 20 with 15
                    // children gives 5, and with 23 children it gives 0.
                    long groupFreeSpace = Math.Max(0L, groupCapacity - ((currentEnrollments == null) ? 0L : currentEnrollments.Where(groupScope.Matches).Select(home.EntryChildId).Distinct().Count()));
                    availableSpaces += groupFreeSpace;
                    if (groupFreeSpace <= 0L)
                        continue;
                    // A clone is taken so the free-place amount does not overwrite the capacity
                    // amount stored on the source group.
                    JObject metricGroup = (JObject)group.DeepClone();
                    metricGroup["_metricAmount"] = groupFreeSpace;
                    vacancies.Add(metricGroup);
                }
                // Currently enrolled children with no group are not counted against any capacity,
                // so the free-place total would be too high and is marked unknown.
                if (currentEnrollments != null && currentEnrollments.Any(home.IsUngrouped))
                    availabilityUnknown = true;
                // Null rows are passed when a figure is unknown.
                home.AddCard("Капацитет", "groups", capacityUnknown ? null : home.sources["groups"], capacity, null);
                home.AddCard("Слободни места", "groups", availabilityUnknown ? null : vacancies, availableSpaces, null);
                if (!Center)
                {
                    home.AddCard("Програми", "programs", home.sources["programs"], null, null);
                }
            }
            if (Center)
            {
                home.AddCard("Термини денес", "terms", home.todayTerms, null, null);
                home.AddCard("Пријавени деца", "children", home.BookedChildren(home.bookings), null, null);
            }
            home.AddCard("Присутни деца", "children", home.ChildrenWithStatus("present"), null, null);
            if (!Center)
            {
                home.AddCard("Отсутни деца", "children", home.ChildrenWithStatus("absent"), null, null);
                home.AddCard("Евидентирани деца", "children", home.ChildrenWithStatus(null), null, null);
            }
            // Centers report staff as the fifth count, and others report programs.
            string[] metricTypes = Center ? new string[]
            {
                "children",
                "groups",
                "enrollments",
                "guardians",
                "staff"
            } : new string[]
            {
                "children",
                "groups",
                "enrollments",
                "guardians",
                "programs"
            };
            CountsChanged?.Invoke(this, metricTypes.Select(home.CountOf).ToArray());
            // RefreshNavigation runs at every exit of HomeAsync, including the two early returns
            // above.
            home.RefreshNavigation();
        }
    }
}
