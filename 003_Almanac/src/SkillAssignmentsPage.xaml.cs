/*
 * Runs a page where staff assign curriculum skills as practice goals to a whole class, a student
 * group or one student, and manage those groups. LoadAsync fetches a snapshot into _data and fills
 * the pickers. The subject, area, topic and skill boxes cascade, each rebinding the next when its
 * selection changes. Saves go through SaveAsync, which replaces _data with the service's reply and
 * refreshes the goal list. A shared _busy flag stops a load or save from starting while another
 * runs and drives which controls are enabled.
 */
using Almanac;
using root;
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;

namespace Almanac;

public sealed partial class SkillAssignmentsPage : Page
{
    /// <summary>
    /// Stays null when navigation is rejected, so LoadAsync and SaveAsync then do nothing.
    /// </summary>
    SchoolWorkspaceService? _service;
    /// <summary>
    /// Latest snapshot from the service; every Bind method returns early while it is null.
    /// </summary>
    Almanac_Structure_Data_Out? _data;
    LanguageX _language;
    /// <summary>
    /// Set by SetBusy; makes a second load or save return silently while one is in flight.
    /// </summary>
    bool _busy;

    public SkillAssignmentsPage() => InitializeComponent();

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // A wrong parameter type or a role without access to the module leaves the page empty and
        // inert.
        if (e.Parameter is not SchoolModuleNavigation navigation || !SchoolWorkspaceService.CanOpen(navigation.School.Role, "skill_assignments")) return;
        _service = new(navigation.User, navigation.School, "skill_assignments");
        // Defaults for a new goal are a target of 80 and a due date two weeks from today.
        TargetScoreBox.Text = "80";
        DueDate.Date = AlmanacValues.TodayForPicker.AddDays(14);
        // Runs before the load, so its BindGoals call is a no-op on the first visit.
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // Only Arabic switches the page to right-to-left layout.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Задачи по вештини");
        RefreshButton.Content = T("Освежи");
        ScopeBox.Header = T("Опфат");
        ClassBox.Header = T("Паралелка");
        GroupBox.Header = T("Група");
        StudentBox.Header = T("Ученик");
        GroupNameBox.Header = T("Назив на група");
        SaveGroupButton.Content = T("Зачувај група");
        AddToGroupButton.Content = T("Додај ученик во група");
        SubjectBox.Header = T("Предмет");
        AreaBox.Header = T("Област");
        TopicBox.Header = T("Тема");
        SkillBox.Header = T("Вештина");
        TargetScoreBox.Header = T("Цел SmartScore");
        DueDate.Header = T("Рок");
        NoteBox.Header = T("Забелешка");
        SaveGoalButton.Content = T("Зачувај задача");
        GoalsHeading.Text = T("Активни задачи");
        // Rebuilding the scope items resets the scope to class on every language change.
        ScopeBox.ItemsSource = new ChoiceItem[] { new("class", T("Паралелка")), new("group", T("Група")), new("student", T("Ученик")) };
        ScopeBox.SelectedIndex = 0;
        ApplyScope();
        BindGoals();
    }

    string T(string text) => KindergartenService.Translate(text, _language);
    /// <summary>
    /// Yields null when nothing is selected or the selected value is not a T, so callers only need
    /// a null check.
    /// </summary>
    static T? Selected<T>(ComboBox box) where T : class => (box.SelectedItem as ChoiceItem)?.Value as T;

    async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    async Task LoadAsync()
    {
        if (_service == null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            // Classes sort by grade level and then by section; each item keeps the entity itself
            // as its value.
            ClassBox.ItemsSource = _data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section).Select(item => new ChoiceItem(item, item.Name)).ToList();
            GroupBox.ItemsSource = _data.Student_Groups.OrderBy(item => item.Name).Select(item => new ChoiceItem(item, item.Name)).ToList();
            SubjectBox.ItemsSource = _data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
            // Setting these indexes can already fire the SelectionChanged handlers; the explicit
            // Bind calls below still leave every dependent box consistent.
            if (ClassBox.Items.Count > 0) ClassBox.SelectedIndex = 0;
            if (GroupBox.Items.Count > 0) GroupBox.SelectedIndex = 0;
            if (SubjectBox.Items.Count > 0) SubjectBox.SelectedIndex = 0;
            BindStudents();
            // BindAreas cascades into BindTopics and BindSkills, so the whole curriculum chain is
            // refreshed.
            BindAreas();
            BindGoals();
            ApplyScope();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }

    void ScopeBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => ApplyScope();
    void ClassBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindStudents();
    void SubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindAreas();
    void AreaBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindTopics();
    void TopicBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindSkills();

    void ApplyScope()
    {
        // With no scope selected the page treats it as class scope. Class enables neither box,
        // group enables both, and student enables only the student box.
        var scope = (ScopeBox.SelectedItem as ChoiceItem)?.Value as string ?? "class";
        GroupBox.IsEnabled = scope == "group";
        StudentBox.IsEnabled = scope is "group" or "student";
        // Depends on _busy, which is why SetBusy calls this method again.
        AddToGroupButton.IsEnabled = scope == "group" && !_busy;
    }

    void BindStudents()
    {
        if (_data == null) return;
        var schoolClass = Selected<Almanac_Class>(ClassBox);
        // With no class selected, students from every class are listed.
        var students = _data.Students.Where(item => schoolClass == null || item.Class_ID == schoolClass.ID)
            .OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
        StudentBox.ItemsSource = students;
        StudentBox.SelectedItem = students.FirstOrDefault();
    }

    void BindAreas()
    {
        if (_data == null) return;
        var subject = Selected<Almanac_Subject>(SubjectBox);
        // Unlike students, no subject means an empty list; the node type matches
        // case-insensitively and items sort by sequence number, then title.
        var areas = _data.Curriculum_Nodes.Where(item => subject != null && item.Subject_ID == subject.ID && string.Equals(item.Node_Type, "area", StringComparison.OrdinalIgnoreCase))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
        AreaBox.ItemsSource = areas;
        AreaBox.SelectedItem = areas.FirstOrDefault();
        // Clearing or changing areas must cascade so topics and skills never point at a stale
        // parent.
        BindTopics();
    }

    void BindTopics()
    {
        if (_data == null) return;
        var area = Selected<Almanac_Curriculum_Node>(AreaBox);
        // Topics are nodes of type topic whose parent is the selected area.
        var topics = _data.Curriculum_Nodes.Where(item => area != null && item.Parent_ID == area.ID && string.Equals(item.Node_Type, "topic", StringComparison.OrdinalIgnoreCase))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
        TopicBox.ItemsSource = topics;
        TopicBox.SelectedItem = topics.FirstOrDefault();
        BindSkills();
    }

    void BindSkills()
    {
        if (_data == null) return;
        var topic = Selected<Almanac_Curriculum_Node>(TopicBox);
        // Skills are nodes of type skill whose parent is the selected topic.
        var skills = _data.Curriculum_Nodes.Where(item => topic != null && item.Parent_ID == topic.ID && string.Equals(item.Node_Type, "skill", StringComparison.OrdinalIgnoreCase))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
        SkillBox.ItemsSource = skills;
        SkillBox.SelectedItem = skills.FirstOrDefault();
    }

    void BindGoals()
    {
        if (_data == null) return;
        GoalsList.ItemsSource = _data.Practice_Goals.Select(goal =>
        {
            var subject = _data.Subjects.FirstOrDefault(item => item.ID == goal.Subject_ID)?.Title;
            var skill = _data.Curriculum_Nodes.FirstOrDefault(item => item.ID == goal.Curriculum_Node_ID)?.Title;
            // The scope label checks the group first, then the student, and falls back to class
            // when neither ID is set.
            var scope = goal.Group_ID != null ? T("Група") : goal.Student_ID != null ? T("Ученик") : T("Паралелка");
            var className = _data.Classes.FirstOrDefault(item => item.ID == goal.Class_ID)?.Name;
            var groupName = _data.Student_Groups.FirstOrDefault(item => item.ID == goal.Group_ID)?.Name;
            var studentName = _data.Students.FirstOrDefault(item => item.ID == goal.Student_ID)?.Display_Name;
            return new TableRow(skill ?? "", scope + ": " + (studentName ?? groupName ?? className),
                $"{goal.Target_Score}", goal.Due_Date ?? "", goal.Status ?? "", subject ?? "");
        }).OrderBy(item => item.Cells[0]).ToList();
        GoalsHeading.Text = T("Активни задачи") + " · " + _data.Practice_Goals.Count;
    }

    async void SaveGroup_Click(object sender, RoutedEventArgs e)
    {
        // A blank or whitespace-only name is rejected before any request; the stored name is
        // trimmed.
        if (string.IsNullOrWhiteSpace(GroupNameBox.Text)) { ShowStatus(T("Внеси назив на група."), true); return; }
        await SaveAsync(new Almanac_Structure_Data_In { Action = "save_student_group", Name = GroupNameBox.Text.Trim(),
            Class_ID = Selected<Almanac_Class>(ClassBox)?.ID, Note = NoteBox.Text }, T("Групата е зачувана."), () =>
            {
                if (_data == null) return;
                var groups = _data.Student_Groups.OrderBy(item => item.Name).Select(item => new ChoiceItem(item, item.Name)).ToList();
                GroupBox.ItemsSource = groups;
                // The new group is taken to be the one with the highest ID: with IDs 3, 7 and 5
                // the box selects 7. DefaultIfEmpty(0) keeps Max from throwing when no groups
                // exist.
                var latestId = _data.Student_Groups.Select(item => item.ID).DefaultIfEmpty(0).Max();
                GroupBox.SelectedItem = groups.FirstOrDefault(item => ((Almanac_Student_Group)item.Value).ID == latestId);
            });
    }

    async void AddToGroup_Click(object sender, RoutedEventArgs e)
    {
        var group = Selected<Almanac_Student_Group>(GroupBox);
        var student = Selected<Almanac_Student>(StudentBox);
        // Both a group and a student must be picked, whatever the scope.
        if (group == null || student == null) { ShowStatus(T("Избери група и ученик."), true); return; }
        await SaveAsync(new Almanac_Structure_Data_In { Action = "add_student_to_group", Group_ID = group.ID, Student_ID = student.ID }, T("Ученикот е додаден во групата."));
    }

    async void SaveGoal_Click(object sender, RoutedEventArgs e)
    {
        var scope = (ScopeBox.SelectedItem as ChoiceItem)?.Value as string ?? "class";
        var schoolClass = Selected<Almanac_Class>(ClassBox); var group = Selected<Almanac_Student_Group>(GroupBox);
        var student = Selected<Almanac_Student>(StudentBox); var subject = Selected<Almanac_Subject>(SubjectBox);
        var skill = Selected<Almanac_Curriculum_Node>(SkillBox);
        // A class, subject and skill are required in every scope; a group or student is also
        // needed for those scopes.
        if (schoolClass == null || subject == null || skill == null || (scope == "group" && group == null) || (scope == "student" && student == null))
        { ShowStatus(T("Избери ниво, паралелка, предмет и вештина."), true); return; }
        // Parsing uses the invariant culture and integer style, so text such as "80.5" or "abc" is
        // rejected.
        if (!int.TryParse(TargetScoreBox.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var target))
        { ShowStatus(T("Внеси валиден целен SmartScore."), true); return; }
        await SaveAsync(new Almanac_Structure_Data_In { Action = "save_goal", Class_ID = schoolClass.ID,
            Group_ID = scope == "group" ? group?.ID : null, Student_ID = scope == "student" ? student!.ID : null,
            Subject_ID = subject.ID, Curriculum_Node_ID = skill.ID, Target_Score = Math.Clamp(target, 1, 100),
            Due_Date = DueDate.Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Note = NoteBox.Text }, T("Задачата е зачувана."));
    }

    /// <summary>
    /// Shared by all save buttons. afterSave runs on the new snapshot before the goal list is
    /// rebound. The class, student and curriculum boxes are left as they were.
    /// </summary>
    async Task SaveAsync(Almanac_Structure_Data_In request, string success, Action? afterSave = null)
    {
        if (_service == null || _busy) return;
        SetBusy(true);
        try { _data = await _service.SaveAsync(request); afterSave?.Invoke(); BindGoals(); ShowStatus(success, false); }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// _busy is set before ApplyScope runs so the add-to-group button follows the busy state too.
    /// </summary>
    void SetBusy(bool busy) { _busy = busy; RefreshButton.IsEnabled = SaveGroupButton.IsEnabled = SaveGoalButton.IsEnabled = !busy;
        ApplyScope(); LoadingRing.IsActive = busy; LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed; }

    void ShowStatus(string message, bool error)
    {
        // The message is translated before it is shown, so both the fixed texts and the exception
        // messages pass through the translator.
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// ToString returns Label, so the combo boxes show the label while Value keeps the entity or
    /// the scope key.
    /// </summary>
    sealed record ChoiceItem(object Value, string Label) { public override string ToString() => Label; }
}
