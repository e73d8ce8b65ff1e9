/*
 * Shows, saves and locks official grades for a chosen school year, period, subject, class and
 * student. Navigation creates a workspace service for the "official_grades" module, applies the
 * language and then calls RefreshAsync. RefreshAsync loads the reference data, fills the combo
 * boxes and student list, and then requests the grade list. Selection changes reload grades
 * through LoadGradesAsync. Save and lock send actions through SaveAsync and redraw from the
 * returned data with ShowGrades. _binding mutes selection handlers while code fills boxes, _busy
 * blocks overlapping refresh, save and lock, and _loadVersion discards stale grade loads.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using System;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

public sealed partial class OfficialGradesPage : Page
{
    /// <summary>
    /// Pairs a bound object with its display text. ToString returns Label so the ComboBox shows the
    /// text, while Choice&lt;T&gt; reads Value back.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label)
    {
        public override string ToString() => Label;
    }

    private SchoolWorkspaceService? _service;
    private Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    /// <summary>
    /// Set between SetBusy(true) and SetBusy(false). Refresh, save and lock return early while it
    /// is true.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// True while code assigns ItemsSource or SelectedIndex, so the selection handlers do not start
    /// a grade load for each programmatic change.
    /// </summary>
    private bool _binding;
    /// <summary>
    /// Incremented by each grade load. Only the load whose number is still current may show its
    /// results or its error.
    /// </summary>
    private int _loadVersion;

    public OfficialGradesPage() => InitializeComponent();

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // If the parameter has the wrong type or the role cannot open the module, no service is
        // created, and every later handler returns early because _service is null.
        if (e.Parameter is not SchoolModuleNavigation navigation || !SchoolWorkspaceService.CanOpen(navigation.School.Role, "official_grades")) return;
        _service = new(navigation.User, navigation.School, "official_grades");
        ApplyLanguage(navigation.Language);
        await RefreshAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Официјални оценки");
        RefreshButton.Content = T("Освежи");
        YearBox.Header = T("Учебна година");
        PeriodBox.Header = T("Период");
        ClassBox.Header = T("Паралелка");
        StudentBox.Header = T("Ученик");
        SubjectBox.Header = T("Предмет");
        GradeBox.Header = T("Оценка");
        NoteBox.Header = T("Забелешка");
        SaveButton.Content = T("Зачувај оценка");
        LockButton.Content = T("Заклучи период");
        // Replacing ItemsSource and setting SelectedIndex raise SelectionChanged, so the flag
        // keeps those changes from loading grades. Values are fixed English period keys sent to
        // the service; only the labels are translated. A language change rebuilds the list and
        // resets the period to the first entry.
        _binding = true;
        PeriodBox.ItemsSource = new[]
        {
            new ChoiceItem("Quarter 1", T("Прв квартал")), new("Quarter 2", T("Втор квартал")), new("Semester 1", T("Прво полугодие")),
            new("Quarter 3", T("Трет квартал")), new("Quarter 4", T("Четврт квартал")), new("Semester 2", T("Второ полугодие")), new("Final", T("Крајна оценка"))
        };
        if (PeriodBox.Items.Count > 0) PeriodBox.SelectedIndex = 0;
        _binding = false;
    }

    private string T(string text) => KindergartenService.Translate(text, _language);

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await RefreshAsync();
    private async Task RefreshAsync()
    {
        if (_service == null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            _binding = true;
            // Years are sorted by newest start date, so index 0 selects the most recent year.
            // Classes are sorted by grade level, then section.
            YearBox.ItemsSource = _data.Academic_Years.OrderByDescending(item => item.Start_Date).Select(item => new ChoiceItem(item, item.Name)).ToList();
            ClassBox.ItemsSource = _data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section).Select(item => new ChoiceItem(item, item.Name)).ToList();
            SubjectBox.ItemsSource = _data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
            if (YearBox.Items.Count > 0) YearBox.SelectedIndex = 0;
            if (ClassBox.Items.Count > 0) ClassBox.SelectedIndex = 0;
            if (SubjectBox.Items.Count > 0) SubjectBox.SelectedIndex = 0;
            // Runs after ClassBox has a selection, so the students are already filtered by that
            // class.
            BindStudents();
            // Cleared before loading, so all the boxes set above lead to a single grade request.
            _binding = false;
            await LoadGradesAsync();
            Status.IsOpen = false;
        }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { _binding = false; SetBusy(false); }
    }
    private void BindStudents()
    {
        if (_data == null) return;
        var schoolClass = Choice<Almanac_Class>(ClassBox);
        // With no class selected, every student is listed. With class ID 5, only students whose
        // Class_ID is 5 are listed.
        StudentBox.ItemsSource = _data.Students.Where(item => schoolClass == null || item.Class_ID == schoolClass.ID).OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
        if (StudentBox.Items.Count > 0) StudentBox.SelectedIndex = 0;
    }
    private async void ClassBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Rebinding changes the StudentBox selection. The flag stops that change from starting its
        // own load, and exactly one load follows.
        if (_binding) return; _binding = true; BindStudents(); _binding = false; await LoadGradesAsync();
    }
    private async void Filter_SelectionChanged(object sender, SelectionChangedEventArgs e) { if (!_binding) await LoadGradesAsync(); }
    private async Task LoadGradesAsync()
    {
        if (_service == null || _data == null) return;
        var year = Choice<Almanac_Academic_Year>(YearBox); var subject = Choice<Almanac_Subject>(SubjectBox); var period = Choice<string>(PeriodBox);
        // Year, subject and period are required. Class and student are optional and are sent as
        // null IDs when nothing is selected.
        if (year == null || subject == null || string.IsNullOrWhiteSpace(period)) return;
        var schoolClass = Choice<Almanac_Class>(ClassBox); var student = Choice<Almanac_Student>(StudentBox);
        // Example: load 3 is pending when a filter change starts load 4. When load 3 returns, 3 !=
        // 4, so its result is dropped.
        var version = ++_loadVersion;
        try
        {
            var result = await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "read_official_grades", Academic_Year_ID = year.ID, Period_Name = period, Subject_ID = subject.ID, Class_ID = schoolClass?.ID, Student_ID = student?.ID });
            if (version != _loadVersion) return; ShowGrades(result);
        }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); if (version == _loadVersion) ShowStatus(ex.Message, true); }
    }
    private void ShowGrades(Almanac_Structure_Data_Out result)
    {
        // Null texts become empty strings. The grade is formatted with the current culture through
        // interpolation.
        GradesList.ItemsSource = result.Official_Grades.OrderBy(item => item.Student_Name).ThenBy(item => item.Subject_Title).Select(item => new TableRow(
            [item.Student_Name ?? "", item.Subject_Title ?? "", $"{item.Grade_Value}", item.Note ?? ""]
        )).ToList();
        var locked = result.Grade_Period_Locks.Where(item => item.Locked).ToList();
        // A lock with Class_ID 0 is shown with the whole-subject label. Otherwise the class name
        // is used, or the invariant-formatted ID if the name is blank. For example, locks on class
        // 0 and class 7 (no name) read as the locked text followed by the whole-subject label and
        // "7".
        LockStatusText.Text = locked.Count == 0 ? T("Периодот е отворен за внес.") : T("Периодот е заклучен.") + " " + string.Join(", ", locked.Select(item => item.Class_ID != 0 ? (string.IsNullOrWhiteSpace(item.Class_Name) ? item.Class_ID.ToString(System.Globalization.CultureInfo.InvariantCulture) : item.Class_Name) : T("цел предмет")));
    }

    private async void Save_Click(object sender, RoutedEventArgs e)
    {
        if (_service == null || _busy) return;
        var year = Choice<Almanac_Academic_Year>(YearBox); var subject = Choice<Almanac_Subject>(SubjectBox); var student = Choice<Almanac_Student>(StudentBox); var schoolClass = Choice<Almanac_Class>(ClassBox); var period = Choice<string>(PeriodBox);
        if (year == null || subject == null || student == null || string.IsNullOrWhiteSpace(period)) { ShowStatus(T("Избери учебна година, период, ученик и предмет."), true); return; }
        // The request is sent only when the text parses through AlmanacValues.TryInputDecimal.
        if (!AlmanacValues.TryInputDecimal(GradeBox.Text, out var grade)) { ShowStatus(T("Внеси валидна оценка."), true); return; }
        SetBusy(true);
        // When no class is selected, the student's own Class_ID is sent. The returned data
        // replaces the grid before the success message appears.
        try { ShowGrades(await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "save_official_grade", Academic_Year_ID = year.ID, Period_Name = period, Student_ID = student.ID, Subject_ID = subject.ID, Class_ID = schoolClass?.ID ?? student.Class_ID, Grade_Value = grade, Note = NoteBox.Text })); ShowStatus(T("Оценката е зачувана."), false); }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }
    private async void Lock_Click(object sender, RoutedEventArgs e)
    {
        if (_service == null || _busy) return;
        var year = Choice<Almanac_Academic_Year>(YearBox); var subject = Choice<Almanac_Subject>(SubjectBox); var period = Choice<string>(PeriodBox);
        if (year == null || subject == null || string.IsNullOrWhiteSpace(period)) { ShowStatus(T("Избери учебна година, период и предмет."), true); return; }
        SetBusy(true);
        // Class_ID is null when no class is selected. The returned locks and grades are redrawn
        // immediately.
        try { ShowGrades(await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "lock_grade_period", Academic_Year_ID = year.ID, Period_Name = period, Subject_ID = subject.ID, Class_ID = Choice<Almanac_Class>(ClassBox)?.ID })); ShowStatus(T("Периодот е заклучен."), false); }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }
    /// <summary>
    /// Returns null when nothing is selected or when the item's Value is not a T.
    /// </summary>
    private static T? Choice<T>(ComboBox box) where T : class => (box.SelectedItem as ChoiceItem)?.Value as T;
    private void SetBusy(bool busy)
    {
        _busy = busy;
        SaveButton.IsEnabled = LockButton.IsEnabled = RefreshButton.IsEnabled = !busy;
        // Disables hit testing on the editor so inputs cannot change while a request is running.
        EditorPanel.IsHitTestVisible = !busy;
        LoadingRing.IsActive = busy; LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }
    private void ShowStatus(string message, bool error)
    {
        // Both exception texts and fixed messages go through the language translation. The error
        // flag chooses Error or Success severity.
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language); Status.IsOpen = true;
    }
}
