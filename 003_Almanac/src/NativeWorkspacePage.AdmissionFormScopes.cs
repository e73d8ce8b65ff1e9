/*
 * Nested helper classes hold the controls and state behind the admission form and its dialogs, and
 * wire their event handlers. GuardianDraft filters the group and program choices by the form's
 * year, labels each group with its age range, and checks the child's age at the start date against
 * the selected group. PortalSearch looks up children on the portal and copies a chosen child into
 * the form. TemplateSelection and AnnexTermsEditor react to template and field changes, and the
 * annex terms keep regenerating until the user types in them. GuardianRightsHistory and
 * RecordHistory add history entries page by page from button clicks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    private sealed class GuardianDraft
    {
        /// <summary>
        /// The picker's date, when set, wins over FixedBirth when the age is computed.
        /// </summary>
        public CalendarDatePicker? BirthDate;
        public DateTimeOffset? FixedBirth;
        public CalendarDatePicker? StartDate;
        public Dictionary<string, (int Min, int Max)>? GroupAges;
        public TextBlock? AgeStatus;
        public Control? ExceptionReason;
        public SolidColorBrush? MatchBrush;
        public SolidColorBrush? WarningBrush;
        public ComboBox? GroupBox;
        /// <summary>
        /// Set while Update runs, so a handler that reaches Update during that time returns at once
        /// instead of recursing.
        /// </summary>
        public bool Refreshing;
        public TextBlock? Curriculum;
        public AdmissionEditor? Scope;

        public int? Age(DateTime date)
        {
            // Only the date part is kept, so the time of day never shifts the age.
            var birth = (BirthDate?.Date ?? FixedBirth)?.Date;
            // No birth date, or a birth date after the reference date, gives no age rather than a
            // negative one.
            if (birth is null || birth.Value > date)
                return null;

            var years = date.Year - birth.Value.Year;
            // Whole years completed. For birth 2019-09-15 and date 2025-09-01, years is 6, but the
            // sixth birthday is after the date, so the age is 5.
            return years - (date < birth.Value.AddYears(years) ? 1 : 0);
        }

        public void SetTodayStart()
        {
            var year = Scope!.form.Value("year");
            // With no year chosen there is no end date to derive, so the start date is left alone
            // as well.
            if (year.Length == 0)
                return;

            StartDate!.Date = AlmanacValues.TodayForPicker;
            Scope.form.Set("end_date", Scope.EndDate(year));
        }

        public string GroupLabel(JObject group)
        {
            var name = group.Value<string>("name") ?? "";
            // A group without a known age range is shown by its name alone.
            if (!GroupAges!.TryGetValue(group["id"]!.ToString(), out var ages))
                return name;

            var unit = Scope!.page._language switch
            {
                LanguageX.Albanski => "vjeç",
                LanguageX.Angliski => "years",
                LanguageX.Romanski => "ani",
                _ => "години"
            };
            // For example, "Name · 3–5 years" when the language is English.
            return $"{name} · {ages.Min}–{ages.Max} {unit}";
        }

        public void RefreshAge()
        {
            // The age is taken at the chosen start date, or today if the start date is empty.
            var age = Age(StartDate!.Date?.Date ?? AlmanacValues.TodayDateTime);
            AgeStatus!.Visibility = Visibility.Collapsed;
            ExceptionReason!.Visibility = Visibility.Collapsed;
            // The status line appears only when an age exists and the selected group has a range.
            // Otherwise both it and the exception reason stay hidden.
            if (age is int value && GroupAges!.TryGetValue(Scope!.form.Value("group_id"), out var range))
            {
                var below = value < range.Min;
                // The difference is the distance outside the range. For range 3–5, age 2 gives 1
                // below, age 7 gives 2 above, and age 4 gives max(0, -1) = 0, which counts as a
                // match.
                var difference = below ? range.Min - value : Math.Max(0, value - range.Max);
                AgeStatus.Visibility = Visibility.Visible;
                AgeStatus.Foreground = difference == 0 ? MatchBrush : WarningBrush;
                if (difference == 0)
                    AgeStatus.Text = Scope.page.T("Може");
                else
                {
                    // The exception reason field appears only when the age is outside the range.
                    ExceptionReason.Visibility = Visibility.Visible;
                    var unit = Scope.page.T(difference == 1 ? "година" : "години");
                    AgeStatus.Text = string.Format(Scope.page.T(below ? "{0} {1} под минимумот" : "{0} {1} над максимумот"), difference, unit);
                }
            }

            foreach (var item in GroupBox!.Items.OfType<ComboBoxItem>())
            {
                // Any group whose range excludes the age is tinted. ClearValue restores the
                // default colour on items that an earlier refresh tinted.
                if (age is int present && GroupAges!.TryGetValue(item.Tag?.ToString() ?? "", out var ages) && (present < ages.Min || present > ages.Max))
                    item.Foreground = WarningBrush;
                else
                    item.ClearValue(Control.ForegroundProperty);
            }
        }

        public void Update()
        {
            if (Refreshing)
                return;
            Refreshing = true;
            try
            {
                // The current selections are read before the choice lists are replaced, so they
                // can be passed back as the preferred values.
                var selected = Scope!.form.Value("group_id");
                var program = Scope.form.Value("program_id");
                var year = Scope.form.Value("year");
                // Only choices for the form's year are kept. Groups come from the ec_groups
                // module, and programs come from ec_programs linked through groupId.
                var visible = Scope.choices.OfType<JObject>().Where(c => c.Value<string>("year") == year);
                Scope.form.SetChoices("group_id", visible.Where(c => c.Value<string>("module") == "ec_groups").Select(c => (c["id"]!.ToString(), GroupLabel(c))), selected);

                // group_id is read again after SetChoices, so the schedule and the subjects follow
                // whatever the form now holds.
                var groupId = Scope.form.Value("group_id");
                Scope.schedule?.SetGroup(year, groupId);
                var subjects = visible
                    .Where(c => c.Value<string>("module") == "ec_programs" && c["groupId"]?.ToString() == groupId)
                    .Select(c => (c["id"]!.ToString(), c.Value<string>("name") ?? ""))
                    .ToArray();
                // Forms with the legacy subject field get a program dropdown. The others get a
                // read-only subject list, hidden when no group is selected.
                if (Scope.hasLegacySubject)
                    Scope.form.SetChoices("program_id", subjects, program);
                else if (groupId.Length == 0)
                    Curriculum!.Visibility = Visibility.Collapsed;
                else
                {
                    Curriculum!.Text = subjects.Length == 0
                        ? Scope.page.T("Нема додадени предмети.")
                        : Scope.page.T("Предмети на групата") + " · " + string.Join(", ", subjects.Select(subject => subject.Item2));
                    Curriculum.Visibility = Visibility.Visible;
                }
                RefreshAge();
            }
            finally
            {
                // The flag is cleared even if an update throws, so later changes still refresh the
                // form.
                Refreshing = false;
            }
        }

        public (string, string) GroupChoice(JObject c)
        {
            return (c["id"]!.ToString(), GroupLabel(c));
        }

        public void YearChanged(object sender, SelectionChangedEventArgs e)
        {
            // A new year resets the start date to today and recomputes the end date before the
            // choices are rebuilt.
            SetTodayStart();
            Update();
        }

        public void GroupChanged(object sender, SelectionChangedEventArgs e)
        {
            Update();
        }

        public void BirthDateChanged(CalendarDatePicker sender, CalendarDatePickerDateChangedEventArgs e)
        {
            RefreshAge();
        }

        public void StartDateChanged(CalendarDatePicker sender, CalendarDatePickerDateChangedEventArgs e)
        {
            RefreshAge();
        }
    }

    private sealed class PortalSearch
    {
        public TextBox? Search;
        public StackPanel? Results;
        public GuardianDraft? Draft;

        public async Task Run()
        {
            // Fewer than 3 non-space characters stops the search before any request, with a
            // localized message.
            if (Search!.Text.Trim().Length < 3)
                throw new InvalidOperationException(Draft!.Scope!.page.T("Внесете најмалку 3 знаци."));
            var response = await Draft!.Scope!.page._service.PortalAsync("admission_search", new JObject { ["search"] = Search.Text.Trim() });
            // Old results are removed only after the response arrives.
            Results!.Children.Clear();
            foreach (var child in Items(response, "items").OfType<JObject>())
            {
                Draft.Scope.page.ActionButton(Results, child.Value<string>("firstName") + " " + child.Value<string>("lastName") + " · " + child.Value<string>("birthDate"), () =>
                {
                    // Each form field is paired with its property in the search result. A missing
                    // property writes an empty string.
                    foreach (var (field, name) in new[] { ("child_id", "id"), ("first_name", "firstName"), ("last_name", "lastName"), ("birth_date", "birthDate") })
                        Draft!.Scope!.form.Set(field, child[name]?.ToString() ?? "");
                    // Taking two is enough to tell exactly one guardian apart from several. Only a
                    // single guardian is applied, and otherwise null is passed.
                    var guardians = Items(child, "guardians").OfType<JObject>().Take(2).ToArray();
                    Draft!.Scope!.ApplyGuardian(guardians.Length == 1 ? guardians[0] : null);
                    Results!.Children.Clear();
                    return Task.CompletedTask;
                });
            }
        }
    }

    private sealed class TemplateSelection
    {
        public JObject? Snapshot;
        public ComboBox? Template;
        public AdmissionEditor? Scope;

        public bool IsSnapshot(JObject template)
        {
            // Templates are compared by numeric id. Snapshot must be set before this is called.
            return template.Value<long>("id") == Snapshot!.Value<long>("id");
        }

        public async void TemplateChanged(object sender, SelectionChangedEventArgs e)
        {
            // The form's shared IsWorking flag drops template changes while another operation is
            // in progress, including one made while a template is being applied.
            if (Scope!.form.IsWorking)
                return;
            Scope.form.IsWorking = true;
            Template!.IsEnabled = false;
            try
            {
                // The event handler is async void, so every exception is caught and reported here.
                // Otherwise it would escape to the dispatcher.
                await Scope.ApplyTemplateAsync();
            }
            catch (Exception ex)
            {
                Scope.page.Error(ex);
            }
            finally
            {
                Template.IsEnabled = true;
                Scope.form.IsWorking = false;
            }
        }
    }

    private sealed class AnnexTermsEditor
    {
        public bool Generating;
        public bool Edited;
        /// <summary>
        /// The text last written by Regenerate. TermsEdited compares against it.
        /// </summary>
        private string? Generated;
        public TextBox? Terms;
        public AdmissionEditor? Scope;

        public void TermsEdited(object sender, TextChangedEventArgs e)
        {
            // Text written by Regenerate sets Generating first and is remembered, so only typing
            // by the user counts as an edit.
            if (!Generating && Terms!.Text != Generated)
                Edited = true;
        }

        public void Regenerate()
        {
            // TypeSwitch runs on every change, even after the user has edited the terms and
            // regeneration is skipped.
            Scope!.TypeSwitch();
            if (Edited)
                return;
            Generating = true;
            try
            {
                Terms!.Text = AnnexTerms(Scope.form);
                Generated = Terms.Text;
            }
            finally
            {
                Generating = false;
            }
        }

        public void TemplateChanged(object sender, SelectionChangedEventArgs e)
        {
            // Picking a template discards the user's edits so the terms are rebuilt from the new
            // template.
            Edited = false;
            Regenerate();
        }

        public void TextChanged(object sender, TextChangedEventArgs e)
        {
            Regenerate();
        }

        public void DateChanged(CalendarDatePicker sender, CalendarDatePickerDateChangedEventArgs e)
        {
            Regenerate();
        }

        public void SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            Regenerate();
        }
    }

    private sealed class GuardianRightsHistory
    {
        public Button? More;
        public NativeWorkspacePage? Owner;
        public JObject? Row;
        /// <summary>
        /// The index of the next page to request. It advances only after a successful load, so
        /// after an error the same page is retried.
        /// </summary>
        public int Page;
        public StackPanel? Entries;
        public InfoBar? Error;

        public async Task LoadAsync()
        {
            More!.IsEnabled = false;
            try
            {
                var response = await Owner!._guardianRights.HistoryAsync(Row!, Page);
                foreach (var item in ((JArray)response["items"]!).OfType<JObject>())
                {
                    // Each entry shows the policy as it stood after the change.
                    var policy = (JObject)item["policy"]!["after"]!;
                    Entries!.Children.Add(Owner.Text(
                        item["date"]?.ToString() + " · #" + item["actorId"]?.ToString() + " · "
                        + Owner.T(item.Value<string>("action") == "revoke" ? "Повлечи овластување" : "Постави права") + "\n"
                        + Owner.RightsSummary(policy) + "\n"
                        + policy["validFrom"]?.ToString() + " — " + policy["validTo"]?.ToString() + "\n"
                        + policy["basis"]?.ToString(), 15));
                }
                // The "no records" placeholder is added only on the first page, when nothing has
                // been loaded.
                if (Page == 0 && Entries!.Children.Count == 0)
                    Entries.Children.Add(Owner.Text(Owner.T("Нема записи."), 15));
                Page++;
                // The button stays visible only while the server reports more pages.
                More.Visibility = response.Value<bool>("hasMore") ? Visibility.Visible : Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                // Failures are shown in the info bar as a localized portal message instead of
                // being thrown.
                Error!.Message = PortalErrorLocalization.Message(ex, Owner!._language);
                Error.IsOpen = true;
                Error.Severity = InfoBarSeverity.Error;
            }
            finally
            {
                // The button is re-enabled after both success and failure, so the user can load
                // more or retry.
                More.IsEnabled = true;
            }
        }

        public async void MoreClicked(object sender, RoutedEventArgs e)
        {
            await LoadAsync();
        }
    }

    private sealed class GuardianPicker
    {
        public NativeWorkspacePage? Owner;
        public string? ChildId;
        public ContentDialog? Dialog;
        public ComboBox? Picker;

        public bool Matches(JObject guardian)
        {
            // A guardian qualifies only if it belongs to this child and has both a non-blank full
            // name and a phone number.
            return Owner!.F(guardian, "child_id") == ChildId
                && !string.IsNullOrWhiteSpace(Owner.F(guardian, "full_name"))
                && !string.IsNullOrWhiteSpace(Owner.F(guardian, "phone"));
        }

        public void SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The dialog can be confirmed only while an entry is selected. A selected index of -1
            // disables it.
            Dialog!.IsPrimaryButtonEnabled = Picker!.SelectedIndex >= 0;
        }
    }

    private sealed partial class RecordHistory
    {
        public Button? Next;
        public NativeWorkspacePage? Owner;
        public string? Kind;
        public long Id;
        public int Page;
        public StackPanel? Entries;
        public InfoBar? Error;

        /// <summary>
        /// The handler is async void because click events cannot return a task, and it does not
        /// block the UI thread while the load runs.
        /// </summary>
        public async void NextClicked(object sender, RoutedEventArgs e)
        {
            await LoadAsync();
        }
    }
}
