/*
 * Holds the helper types behind a workspace page's center calendar and its identity-link form.
 * CenterCalendarScope handlers react to reload, view, display and date changes.
 * LoadReservationsAsync fetches reservations page by page for one day or a whole week and commits
 * them into resourceBindings. The small classes that follow each carry a term, a scope, a booking
 * or a selected value into click handlers, predicates and dialog calls. CenterIdentityLinkForm
 * rebuilds its record and user choices whenever the kind changes, and it routes search, link and
 * paging through page.Run using delegates it creates once and stores in fields.
 */
#nullable enable

using System.Linq;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage : global::Microsoft.UI.Xaml.Controls.Page, global::Microsoft.UI.Xaml.Markup.IComponentConnector
    {

        private sealed partial class CenterCalendarScope
        {
            /// <summary>
            /// A click that arrives while the page is busy is dropped, not queued. Otherwise the
            /// reload goes through page.Run.
            /// </summary>
            internal async void OnReloadClick(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs args)
            {
                if (page._busy)
                {
                    return;
                }

                await page.Run(ReloadAsync, true).ConfigureAwait(true);
            }

            /// <summary>
            /// The refresh runs only if the page survived the load. Its task is discarded, and the
            /// null-forgiving operator assumes refresh was assigned before any handler fires.
            /// </summary>
            internal async global::System.Threading.Tasks.Task ReloadAsync()
            {
                await LoadReservationsAsync().ConfigureAwait(true);
                if (!page._disposed)
                {
                    _ = refresh!();
                }
            }

            /// <summary>
            /// A change made while busy does not refresh the view. It only shows up when some later
            /// refresh happens.
            /// </summary>
            internal void OnViewOptionChanged(object a, global::Microsoft.UI.Xaml.RoutedEventArgs b)
            {
                if (!page._busy)
                {
                    _ = refresh!();
                }
            }

            internal void OnDisplayOptionChanged(object a, global::Microsoft.UI.Xaml.RoutedEventArgs b)
            {
                if (!page._busy)
                {
                    _ = refresh!();
                }
            }

            internal async void OnDateChanged(object sender, object args)
            {
                // This is built before the guards so it can carry the picked date into ApplyAsync,
                // which page.Run then invokes.
                CalendarDateSelection selection = new CalendarDateSelection
                {
                    scope = this
                };
                // The change is ignored while suppressDate is set or while the page is busy.
                if (suppressDate || page._busy)
                {
                    return;
                }

                global::System.DateTimeOffset? picked = date.Date;
                // A cleared picker gives no date, and then nothing happens.
                if (!picked.HasValue)
                {
                    return;
                }

                selection.value = picked.GetValueOrDefault();
                await page.Run(selection.ApplyAsync, true).ConfigureAwait(true);
            }

            internal async global::System.Threading.Tasks.Task GoBackAsync()
            {
                await page.TryGoBackAsync().ConfigureAwait(true);
            }

            internal async global::System.Threading.Tasks.Task LoadReservationsAsync()
            {
                // Both collections are cleared before the support check, so an unsupported
                // resource leaves the view empty.
                resourceBindings.Clear();
                result.Children.Clear();
                SetBusy(true);
                try
                {
                    if (!resourceSupported)
                    {
                        return;
                    }

                    // This check runs before any reservation request is sent.
                    await page.RequireCenterAdminAsync().ConfigureAwait(true);
                    // In week mode the range starts at StartOfWeek of _calendarDate and covers 7
                    // days (offsets 0 to 6). Otherwise it is the single selected day.
                    global::System.DateOnly start = week.IsChecked == true ? CenterCalendarRules.StartOfWeek(page._calendarDate) : page._calendarDate;
                    int days = week.IsChecked == true ? 7 : 1;
                    global::System.Collections.Generic.List<global::Newtonsoft.Json.Linq.JObject> loaded = new global::System.Collections.Generic.List<global::Newtonsoft.Json.Linq.JObject>();
                    for (int day = 0; day < days; day++)
                    {
                        // Each day is sent as invariant yyyy-MM-dd text, so the current culture
                        // cannot change the format.
                        string dateText = start.AddDays(day).ToString("yyyy-MM-dd", global::System.Globalization.CultureInfo.InvariantCulture);
                        bool complete = false;
                        // Pages are requested until hasMore is false, with a cap of 400 pages per
                        // day. If a day hits the cap without reaching its last page, it is marked
                        // incomplete.
                        for (int pageIndex = 0; pageIndex < 400; pageIndex++)
                        {
                            global::Newtonsoft.Json.Linq.JObject response = await resourceService.ReservationsAsync(dateText, pageIndex, 0L).ConfigureAwait(true);
                            // If the page was disposed, the method returns without storing
                            // anything. The finally block still clears busy.
                            if (page._disposed)
                            {
                                return;
                            }

                            // Only JObject entries in items are kept. Any other token types are
                            // skipped by OfType.
                            loaded.AddRange(((global::Newtonsoft.Json.Linq.JArray)response["items"]!).OfType<global::Newtonsoft.Json.Linq.JObject>());
                            if (!response.Value<bool>("hasMore"))
                            {
                                complete = true;
                                break;
                            }
                        }

                        // One incomplete day aborts the whole load. Because loaded is committed
                        // only at the end, resourceBindings stays empty.
                        if (!complete)
                        {
                            throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                        }
                    }

                    // All days are committed at once, and loadedAt records the business time of
                    // the load.
                    resourceBindings.AddRange(loaded);
                    loadedAt = AlmanacValues.BusinessNow;
                }
                finally
                {
                    // SetBusy(false) runs on every exit path, including the disposed return and the
                    // contract exception, to pair with SetBusy(true) above.
                    SetBusy(false);
                }
            }
        }

        /// <summary>
        /// Adapts a Task-returning function into a click handler. The function is awaited on the UI
        /// context.
        /// </summary>
        private sealed class ClickAction
        {
            public global::System.Func<global::System.Threading.Tasks.Task> action;

            internal async void OnClick(object a, global::Microsoft.UI.Xaml.RoutedEventArgs b)
            {
                await action().ConfigureAwait(true);
            }
        }

        private sealed class SelectedTagMatch
        {
            public string selected;

            /// <summary>
            /// Used as a predicate to find the ComboBoxItem whose Tag text equals selected.
            /// </summary>
            internal bool Matches(global::Microsoft.UI.Xaml.Controls.ComboBoxItem i)
            {
                return (string)i.Tag == selected;
            }
        }

        private sealed class TermReservationFilter
        {
            public global::Newtonsoft.Json.Linq.JObject term;

            public CenterCalendarScope scope;

            /// <summary>
            /// Matches reservations that belong to this term. It compares each row's term_id, read
            /// through page.F, with the term's id text.
            /// </summary>
            internal bool Matches(global::Newtonsoft.Json.Linq.JObject b)
            {
                return scope.page.F(b, "term_id") == term["id"]!.ToString();
            }
        }

        private sealed class TermActions
        {
            public global::Newtonsoft.Json.Linq.JObject term;

            public CenterCalendarScope scope;

            /// <summary>
            /// After the resource dialog for the term's date closes, the whole center calendar is
            /// rebuilt through page.Run so the change shows up.
            /// </summary>
            internal async global::System.Threading.Tasks.Task OpenResourcesAsync()
            {
                await scope.page.OpenCenterResourceDialogAsync(scope.page.F(term, "date")).ConfigureAwait(true);
                await scope.page.Run(scope.page.CenterCalendarAsync, true).ConfigureAwait(true);
            }

            internal global::System.Threading.Tasks.Task OpenSessionAsync()
            {
                return scope.page.OpenCenterSessionAsync(term);
            }

            internal global::System.Threading.Tasks.Task OpenScheduleAsync()
            {
                // The scope's visibleTerms are passed along, so the schedule works with the terms
                // currently shown.
                return scope.page.OpenCenterScheduleAsync(term, scope.visibleTerms);
            }
        }

        private sealed class TermDetails
        {
            public global::Newtonsoft.Json.Linq.JObject program;

            public global::Newtonsoft.Json.Linq.JObject[] reservations;

            public TermActions actions;

            /// <summary>
            /// Opens the term details with the program, the reservations, the scope's tables and
            /// its FindRow lookup.
            /// </summary>
            internal global::System.Threading.Tasks.Task ShowAsync()
            {
                return actions.scope.page.CenterTermDetailsAsync(actions.term, program, reservations, actions.scope.tables, actions.scope.FindRow);
            }
        }

        private sealed class CalendarDateSelection
        {
            public global::System.DateTimeOffset value;

            public CenterCalendarScope scope;

            internal async global::System.Threading.Tasks.Task ApplyAsync()
            {
                // The date is stored first because LoadReservationsAsync reads _calendarDate.
                // DateTime drops the offset and keeps the clock date as picked.
                scope.page._calendarDate = global::System.DateOnly.FromDateTime(value.DateTime);
                await scope.LoadReservationsAsync().ConfigureAwait(true);
                if (!scope.page._disposed)
                {
                    _ = scope.refresh!();
                }
            }
        }

        private sealed class EnrollmentLookup
        {
            public NativeWorkspacePage page;

            public global::System.Func<string, global::Newtonsoft.Json.Linq.JObject, string, global::Newtonsoft.Json.Linq.JObject> reference;

            public global::System.Func<global::Newtonsoft.Json.Linq.JObject, string> childTitleSelector;

            /// <summary>
            /// Resolves a title in two hops through reference. The row's enrollment_id leads to an
            /// ec_enrollments row, and that row's child_id leads to an ec_children row, whose title
            /// is returned.
            /// </summary>
            internal string ChildTitle(global::Newtonsoft.Json.Linq.JObject b)
            {
                return page.F(this.reference("ec_children", this.reference("ec_enrollments", b, "enrollment_id"), "child_id"), "title");
            }
        }

        private sealed class BookingLookupMatch
        {
            public global::Newtonsoft.Json.Linq.JObject booking;

            public EnrollmentLookup lookup;

            /// <summary>
            /// Matches rows that are not archived and whose booking_id equals the booking's id.
            /// Archived rows never match.
            /// </summary>
            internal bool Matches(global::Newtonsoft.Json.Linq.JObject a)
            {
                return a.Value<string>("state") != "archived" && lookup.page.F(a, "booking_id") == booking["id"]!.ToString();
            }
        }

        private sealed partial class CenterIdentityLinkForm
        {
            public NativeWorkspacePage page;

            public global::Microsoft.UI.Xaml.Controls.TextBox search;

            public NativeForm form;

            public global::Newtonsoft.Json.Linq.JObject data;

            public CenterIdentityService service;

            /// <summary>
            /// These four delegates are created on first use and then reused, so page.Run receives
            /// the same instance each time.
            /// </summary>
            public global::System.Func<global::System.Threading.Tasks.Task> searchAction;

            public global::System.Func<global::System.Threading.Tasks.Task> linkAction;

            public global::System.Func<global::System.Threading.Tasks.Task> previousPageAction;

            public global::System.Func<global::System.Threading.Tasks.Task> nextPageAction;

            internal global::System.Threading.Tasks.Task RunSearchAsync()
            {
                return page.Run(searchAction ?? (searchAction = () => page.SearchCenterIdentitiesAsync(search)), true);
            }

            /// <summary>
            /// Rebuilds the record picker for the kind currently selected. The old control is
            /// removed from both Inputs and Children before a new one is created.
            /// </summary>
            internal void RefreshRecordChoices()
            {
                string selectedKind = form.Value("kind");
                Microsoft.UI.Xaml.Controls.Control c;
                if (form.Inputs.Remove("recordId", out c))
                {
                    form.Children.Remove(c);
                }

                // People of the selected kind are offered unless an active link of that kind
                // already uses their id. For example, person 5 with an active kind-matching link
                // to recordId 5 is hidden, while an inactive link leaves them listed.
                global::Microsoft.UI.Xaml.Controls.ComboBox comboBox = form.Reference("recordId", "Центарски запис", page._service.SelectionScope, CenterIdentityContract.Module(selectedKind), ((global::Newtonsoft.Json.Linq.JArray)data["people"]).OfType<global::Newtonsoft.Json.Linq.JObject>().Where((global::Newtonsoft.Json.Linq.JObject p) => p.Value<string>("kind") == selectedKind && !((global::Newtonsoft.Json.Linq.JArray)data["links"]).OfType<global::Newtonsoft.Json.Linq.JObject>().Any((global::Newtonsoft.Json.Linq.JObject l) => l.Value<string>("kind") == selectedKind && l.Value<long>("recordId") == p.Value<long>("id") && l.Value<bool>("active"))), "", true, false);
                form.Children.Remove(comboBox);
                // The new combo box is moved to child index 1, wherever Reference placed it.
                form.Children.Insert(1, comboBox);
                // Users are narrowed to the role that CenterIdentityContract maps from the
                // selected kind, and shown as (id, name) pairs.
                form.SetChoices("userId", from u in ((global::Newtonsoft.Json.Linq.JArray)data["users"]).OfType<global::Newtonsoft.Json.Linq.JObject>()
                                          where u.Value<int>("role") == CenterIdentityContract.Role(selectedKind)
                                          select (u["id"]!.ToString(), u.Value<string>("name")), "");
            }

            internal void OnKindChanged(object a, global::Microsoft.UI.Xaml.Controls.SelectionChangedEventArgs b)
            {
                // The choices are rebuilt before the form is marked dirty, so the record and user
                // lists match the new kind.
                RefreshRecordChoices();
                page._dirty = true;
            }

            internal void OnTextChanged(object a, global::Microsoft.UI.Xaml.Controls.TextChangedEventArgs b)
            {
                page._dirty = true;
            }

            internal global::System.Threading.Tasks.Task RunLinkAsync()
            {
                return page.Run(linkAction ?? (linkAction = LinkAsync), true);
            }

            internal async global::System.Threading.Tasks.Task LinkAsync()
            {
                // Values are captured before the form is frozen. recordId and userId are parsed
                // with the invariant culture, and a parse failure lands in the catch below.
                global::Newtonsoft.Json.Linq.JObject values = form.Values();
                NativeWorkspacePage.FreezeCenterIdentityForm(form);
                try
                {
                    await service.LinkAsync(values.Value<string>("kind"), long.Parse(values.Value<string>("recordId"), global::System.Globalization.CultureInfo.InvariantCulture), int.Parse(values.Value<string>("userId"), global::System.Globalization.CultureInfo.InvariantCulture), values.Value<string>("reason")).ConfigureAwait(true);
                    page._dirty = false;
                    await page.CenterIdentitiesAsync().ConfigureAwait(true);
                    page.IdentitySaved();
                }
                catch
                {
                    // On any failure, the service is invalidated, the records are cleared and
                    // dirty is reset. The exception is then rethrown so page.Run sees it.
                    service.Invalidate();
                    page._records.Children.Clear();
                    page._dirty = false;
                    throw;
                }
            }

            internal global::System.Threading.Tasks.Task RunPreviousPageAsync()
            {
                // Moves the identity list one page back (-1). The next-page variant below moves it
                // forward (+1).
                return page.Run(previousPageAction ?? (previousPageAction = () => page.ChangeCenterIdentityPageAsync(-1)), true);
            }

            internal global::System.Threading.Tasks.Task RunNextPageAsync()
            {
                return page.Run(nextPageAction ?? (nextPageAction = () => page.ChangeCenterIdentityPageAsync(1)), true);
            }
        }
    }
}
