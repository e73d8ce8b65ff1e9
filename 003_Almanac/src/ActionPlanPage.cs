/*
 * Builds and saves a per-student action plan from school data. Navigation creates the workspace
 * service only when the parameter is a SchoolModuleNavigation whose role may open this module, and
 * then loads students, subjects and saved plans. Generate asks the service for the student's
 * screener sessions and real-time diagnostic events. From them it derives a risk band, up to five
 * priorities and three actions, and keeps these in fields. Save sends those same fields as JSON
 * for the student the plan was generated for. The _busy flag, set through SetBusy, keeps the three
 * async handlers from overlapping.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using System.Text.Json;
using root;
using TranslateX;

namespace Almanac
{
    public sealed partial class ActionPlanPage : Page
    {
        /// <summary>
        /// Stays null when navigation is rejected, which makes every later load, generate and save
        /// return at once.
        /// </summary>
        private SchoolWorkspaceService? _service;
        /// <summary>
        /// Set by LoadAsync; generation resolves curriculum node titles from here, not from the
        /// generation result.
        /// </summary>
        private Almanac_Structure_Data_Out? _data;
        private LanguageX _language;
        /// <summary>
        /// True while a service call runs; each handler checks it before starting, and SetBusy also
        /// disables the buttons.
        /// </summary>
        private bool _busy;
        /// <summary>
        /// Filled only by ApplyPlanSource and serialized as they stand by Save_Click.
        /// </summary>
        private List<Priority> _priorities = [];
        private List<PlanAction> _actions = [];
        /// <summary>
        /// Holds either the latest screener's band as stored or a fallback of "moderate" or "low".
        /// </summary>
        private string _riskBand = "low";
        /// <summary>
        /// Student the current plan was generated for; Save compares its ID with the current
        /// selection.
        /// </summary>
        private Almanac_Student? _planStudent;

        public ActionPlanPage() => InitializeComponent();

        protected override async void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);
            // Any other parameter, or a role that CanOpen rejects for this module, leaves the page
            // empty without showing an error.
            if (e.Parameter is not SchoolModuleNavigation navigation || !SchoolWorkspaceService.CanOpen(navigation.School.Role, "action_plan"))
                return;
            _service = new SchoolWorkspaceService(navigation.User, navigation.School, "action_plan");
            ApplyLanguage(navigation.Language);
            await LoadAsync();
        }

        public void ApplyLanguage(LanguageX language)
        {
            PagePresentation.Apply(this, language);
            _language = language;
            FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
            HeadingText.Text = T("Акциски план");
            RefreshButton.Content = T("Освежи");
            StudentBox.Header = T("Ученик");
            SubjectBox.Header = T("Предмет");
            GenerateButton.Content = T("Генерирај план");
            SaveButton.Content = T("Зачувај план");
            SummaryHeading.Text = T("Преглед");
            TitleBox.Header = T("Наслов");
            PrioritiesHeading.Text = T("Приоритети");
            ActionsHeading.Text = T("Активности");
            SavedHeading.Text = T("Зачувани планови");
        }

        private string T(string text) => KindergartenService.Translate(text, _language);
        /// <summary>
        /// Yields null when nothing is selected or the wrapped value is not a T.
        /// </summary>
        private static T? Selected<T>(ComboBox box) where T : class => (box.SelectedItem as ChoiceItem)?.Value as T;
        private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

        private async Task LoadAsync()
        {
            if (_service is null || _busy)
                return;
            SetBusy(true);
            try
            {
                _data = await _service.ReadAsync();
                // Items wrap the model objects so Selected can return them later; the first item
                // of each list is preselected, or null when the list is empty.
                var students = _data.Students.OrderBy(static item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
                var subjects = _data.Subjects.OrderBy(static item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
                StudentBox.ItemsSource = students;
                SubjectBox.ItemsSource = subjects;
                StudentBox.SelectedItem = students.FirstOrDefault();
                SubjectBox.SelectedItem = subjects.FirstOrDefault();
                // Rows are sorted on Created_At as text, descending; missing values become empty
                // cells.
                SavedPlansList.ItemsSource = _data.Action_Plans.OrderByDescending(static item => item.Created_At).Select(item => new TableRow(item.Created_At ?? "", item.Plan_Title ?? "", RiskLabel(item.Risk_Band) ?? "")).ToList();
                ShowStatus(T("Податоците се освежени."), false);
            }
            catch (Exception exception)
            {
                EditConflictPresentation.ClearSelection(this, exception);
                ShowStatus(exception.Message, true);
            }
            finally
            {
                SetBusy(false);
            }
        }

        private async void Generate_Click(object sender, RoutedEventArgs e)
        {
            // Selection is read before the busy check; the subject may be null and is then sent as
            // a null Subject_ID.
            var student = Selected<Almanac_Student>(StudentBox);
            var subject = Selected<Almanac_Subject>(SubjectBox);
            if (_service is null || _busy)
                return;
            if (student is null)
            {
                ShowStatus(T("Избери ученик."), true);
                return;
            }
            SetBusy(true);
            try
            {
                // The read goes through SaveAsync with the "read_action_plan" action; its result
                // carries the screener sessions, diagnostic events and saved plans.
                var result = await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "read_action_plan", Student_ID = student.ID, Subject_ID = subject?.ID });
                ApplyPlanSource(result);
                // Set after ApplyPlanSource succeeds, so Save accepts this student only once a
                // plan exists for them.
                _planStudent = student;
                ShowStatus(T("Акцискиот план е генериран."), false);
            }
            catch (Exception exception)
            {
                EditConflictPresentation.ClearSelection(this, exception);
                ShowStatus(exception.Message, true);
            }
            finally
            {
                SetBusy(false);
            }
        }

        private void ApplyPlanSource(Almanac_Structure_Data_Out result)
        {
            if (_data is null)
                return;
            SavedPlansList.ItemsSource = result.Action_Plans.OrderByDescending(static item => item.Created_At).Select(item => new TableRow(item.Created_At ?? "", item.Plan_Title ?? "", RiskLabel(item.Risk_Band) ?? "")).ToList();
            // The latest screener is the one with the highest ID.
            var latestScreener = result.Screener_Sessions.OrderByDescending(static item => item.ID).FirstOrDefault();
            var incorrect = result.Realtime_Diagnostic_Events.Where(static item => !item.Correct).ToList();
            // Without a screener the band follows the count of incorrect events: 4 gives "low" and
            // 5 gives "moderate", so "high" can only come from a screener.
            _riskBand = latestScreener?.Risk_Band ?? (incorrect.Count >= 5 ? "moderate" : "low");
            RiskText.Text = RiskLabel(_riskBand);
            SummaryText.Text = string.Create(AlmanacValues.Culture(_language), $"{T("Последен screener")}: {(latestScreener is null ? T("Нема податоци") : $"{latestScreener.Score_Percent:0.##}%")}\n{T("Неточни real-time одговори")}: {incorrect.Count}");
            // Groups incorrect events by curriculum node, most frequent first, and keeps five;
            // OrderByDescending is stable, so with counts 3, 3 and 1 the two 3s keep their order
            // of first appearance. A node missing from _data is titled by its ID as text.
            _priorities = [.. incorrect
                .GroupBy(static item => item.Curriculum_Node_ID)
                .OrderByDescending(static group => group.Count())
                .Take(5)
                .Select(group =>
                {
                    var node = _data.Curriculum_Nodes.FirstOrDefault(node => node.ID == group.Key);
                    return new Priority(node?.Title ?? group.Key.ToString(), $"{T("Неточни одговори")}: {group.Count()}");
                })];
            // The placeholder keeps the priority list non-empty after every generation, so the
            // Save check can pass.
            if (_priorities.Count == 0)
                _priorities.Add(new Priority(T("Основна проверка"), T("Нема доволно податоци за слабости.")));
            // Compares the band exactly as stored, unlike RiskLabel which lowercases; anything
            // other than "high" or "moderate" gets the least frequent schedule.
            var frequency = _riskBand == "high" ? T("Секој ден") : _riskBand == "moderate" ? T("3 пати неделно") : T("1-2 пати неделно");
            _actions =
            [
                new PlanAction(T("Кратка адаптивна практика на првиот приоритет"), frequency, "SmartScore 80"),
                new PlanAction(T("Повторна real-time дијагностика"), T("На крај на недела"), T("Помалку неточни одговори")),
                new PlanAction(T("Нова screener проверка"), T("По 2 недели"), T("Низок ризик"))
            ];
            PrioritiesList.ItemsSource = _priorities.Select(static item => new TableRow(item.Title ?? "", item.Reason ?? "")).ToList();
            ActionsList.ItemsSource = _actions.Select(static item => new TableRow(item.Title ?? "", item.Frequency ?? "", item.Target ?? "")).ToList();
            // The default title is set only when the box is blank, so a typed title survives
            // regeneration.
            if (string.IsNullOrWhiteSpace(TitleBox.Text))
                TitleBox.Text = T("Персонализиран акциски план");
        }

        private async void Save_Click(object sender, RoutedEventArgs e)
        {
            var student = Selected<Almanac_Student>(StudentBox);
            var subject = Selected<Almanac_Subject>(SubjectBox);
            if (_service is null || _busy)
                return;
            // Save needs a generated plan. Both lists start empty and are filled only by
            // generation, and the priority list never stays empty after a generation. The plan
            // must have been generated for the student that is selected now.
            if (student is null || student.ID != _planStudent?.ID || _priorities.Count == 0 || _actions.Count == 0)
            {
                ShowStatus(T("Прво генерирај акциски план."), true);
                return;
            }
            SetBusy(true);
            try
            {
                var result = await _service.SaveAsync(new Almanac_Structure_Data_In
                {
                    Action = "save_action_plan",
                    Student_ID = student.ID,
                    Subject_ID = subject?.ID,
                    Title = string.IsNullOrWhiteSpace(TitleBox.Text) ? T("Персонализиран акциски план") : TitleBox.Text.Trim(),
                    Risk_Band = _riskBand,
                    Priority_JSON = JsonSerializer.Serialize(_priorities),
                    Actions_JSON = JsonSerializer.Serialize(_actions)
                });
                // The saved list is rebuilt from the save result so the new plan appears without a
                // reload.
                SavedPlansList.ItemsSource = result.Action_Plans.OrderByDescending(static item => item.Created_At).Select(item => new TableRow(item.Created_At ?? "", item.Plan_Title ?? "", RiskLabel(item.Risk_Band) ?? "")).ToList();
                ShowStatus(T("Акцискиот план е зачуван."), false);
            }
            catch (Exception exception)
            {
                EditConflictPresentation.ClearSelection(this, exception);
                ShowStatus(exception.Message, true);
            }
            finally
            {
                SetBusy(false);
            }
        }

        /// <summary>
        /// Matching is case-insensitive; a null or unknown band falls to the discard arm and shows
        /// a dash, so the result is never null.
        /// </summary>
        private string? RiskLabel(string? band) => band?.ToLowerInvariant() switch
        {
            "high" => T("Висок ризик"),
            "moderate" => T("Среден ризик"),
            "low" => T("Низок ризик"),
            _ => "—"
        };

        private void SetBusy(bool busy)
        {
            _busy = busy;
            // All three buttons are disabled together with _busy, so no second request can start
            // from the UI while one runs.
            RefreshButton.IsEnabled = GenerateButton.IsEnabled = SaveButton.IsEnabled = !busy;
            LoadingRing.IsActive = busy;
            LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
        }

        private void ShowStatus(string message, bool error)
        {
            // The message may be exception text; it passes through Translate before being shown.
            message = KindergartenService.Translate(message, _language);
            Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Informational;
            Status.Message = KindergartenService.Translate(message, _language);
            Status.IsOpen = true;
        }

        private sealed record ChoiceItem(object Value, string Label)
        {
            /// <summary>
            /// The ComboBox displays Label through ToString, while Value keeps the model object for
            /// Selected.
            /// </summary>
            public override string ToString() => Label;
        }

        private sealed record Priority(string Title, string Reason);
        private sealed record PlanAction(string Title, string Frequency, string Target);
    }
}
