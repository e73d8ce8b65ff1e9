/*
 * Shows a teacher's cabinet: for a chosen teacher it lists that teacher's class-subject
 * assignments, a one-line-per-class work plan, summary counts and the students of the classes
 * taught. Navigation supplies the user, school and language, and the code checks role access
 * before creating the workspace service. LoadAsync reads one data snapshot into _data and fills
 * the teacher picker. BindTeacherData then derives everything else from _data and the selected
 * teacher. Language changes, teacher selection and reloads all call BindTeacherData, which does
 * nothing until the first load has set _data. Picking an assignment narrows the student list to
 * that class.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;

namespace Almanac;

public sealed partial class TeacherCabinetPage : Page
{
    private SchoolWorkspaceService _service = null!;
    private Almanac_Structure_Data_Out _data = null!;
    private User _user = null!;
    private LanguageX _language;

    public TeacherCabinetPage() { InitializeComponent(); }
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // An unexpected parameter or a role without access returns early with _service still null,
        // so LoadAsync also returns and the page stays empty.
        if (e.Parameter is not SchoolModuleNavigation context || !SchoolWorkspaceService.CanOpen(context.School.Role, "teacher_cabinet")) return;
        _user = context.User;
        _service = new SchoolWorkspaceService(context.User, context.School, "teacher_cabinet");
        ApplyLanguage(context.Language);
        await LoadAsync();
    }
    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        // _language must be set before the T calls below, because T reads it.
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Наставнички кабинет");
        RefreshButton.Content = T("Освежи");
        TeacherBox.Header = T("Наставник");
        PlanHeading.Text = T("Работен план");
        AssignmentsHeading.Text = T("Доделени предмети");
        StudentsHeading.Text = T("Ученици");
        // Rebinding re-translates the counts line and the work-plan text; the heading set by an
        // assignment pick is reset above.
        BindTeacherData();
    }
    private string T(string text) => KindergartenService.Translate(text, _language);
    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();
    private async Task LoadAsync()
    {
        if (_service == null) return;
        // Disabling Refresh during the read stops overlapping loads; the finally block turns it
        // back on even when the read fails.
        RefreshButton.IsEnabled = false;
        try
        {
            _data = await _service.ReadAsync();
            // In restricted mode every staff entry is offered without the teacher filter, sorted
            // by display name.
            var teachers = _data.Staff.Where(item => _service.IsRestricted || StaffPositions.IsTeacher(item)).OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item)).ToList();
            TeacherBox.ItemsSource = teachers;
            // Builds "Name Surname" null-safely, then matches it case-insensitively against
            // Display_Name; with no match it falls back to the first teacher, or null when the
            // list is empty.
            var currentName = ((_user?.Name + " " + _user?.Surname).Trim());
            TeacherBox.SelectedItem = _service.IsRestricted
                ? teachers.FirstOrDefault()
                : teachers.FirstOrDefault(item => string.Equals(item.Value.Display_Name, currentName, StringComparison.OrdinalIgnoreCase)) ?? teachers.FirstOrDefault();
            BindTeacherData(); Status.IsOpen = false;
        }
        catch (Exception exception) { EditConflictPresentation.ClearSelection(this, exception); Status.Severity = InfoBarSeverity.Error; Status.Message = PortalErrorLocalization.Message(exception, _language); Status.IsOpen = true; }
        finally { RefreshButton.IsEnabled = true; }
    }
    private void TeacherBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindTeacherData();
    private void BindTeacherData()
    {
        if (_data == null) return;
        var teacher = (TeacherBox.SelectedItem as ChoiceItem)?.Value;
        // With restricted mode or no selected teacher, every class subject counts as an
        // assignment.
        var assignments = _data.Class_Subjects.Where(item => _service?.IsRestricted == true || teacher == null || item.Teacher_Staff_ID == teacher.ID).ToList();
        var rows = assignments.Select(item =>
        {
            // A Class_ID with no matching class shows its ID as text instead of a name.
            var className = _data.Classes.FirstOrDefault(schoolClass => schoolClass.ID == item.Class_ID)?.Name ?? item.Class_ID.ToString();
            return new AssignmentItem(item, className);
        }).ToList();
        AssignmentsList.ItemsSource = rows;
        var classIds = assignments.Select(item => item.Class_ID).Distinct().ToHashSet();
        var subjects = assignments.Select(item => item.Subject_ID).Distinct().Count();
        var students = _data.Students.Where(item => item.Class_ID.HasValue && classIds.Contains(item.Class_ID.Value)).OrderBy(item => item.Class_Name).ThenBy(item => item.Display_Name).ToList();
        // Missing weekly hours count as 0; with "0.##", totals of 20 and 4.5 print as "20" and
        // "4.5", using the language's culture for the decimal separator.
        CountsText.Text = string.Create(AlmanacValues.Culture(_language), $"{T("Паралелки")}: {classIds.Count} · {T("Предмети")}: {subjects} · {T("Ученици")}: {students.Count} · {T("Часови")}: {assignments.Sum(item => item.Weekly_Hours ?? 0):0.##}");
        // Rows are grouped by class name and sorted, and each line reads "class: subject,
        // subject".
        WorkPlanText.Text = rows.Count == 0
            ? T("Нема доделени предмети за избраниот наставник.")
            : string.Join(Environment.NewLine, rows.GroupBy(item => item.ClassName).OrderBy(group => group.Key).Select(group => group.Key + ": " + string.Join(", ", group.Select(item => item.Value.Subject_Title))));
        StudentsList.ItemsSource = students.Select(item => new TableRow(item.Class_Name ?? "", item.Display_Name ?? "")).ToList();
    }

    private void AssignmentsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_data == null || AssignmentsList.SelectedItem is not AssignmentItem selected) return;
        // This heading and the narrowed list last until the next BindTeacherData or ApplyLanguage
        // call resets them.
        StudentsHeading.Text = T("Ученици") + " — " + selected.ClassName;
        StudentsList.ItemsSource = _data.Students
            .Where(item => item.Class_ID == selected.Value.Class_ID)
            .OrderBy(item => item.Display_Name)
            .Select(item => new TableRow(item.Class_Name, item.Display_Name))
            .ToList();
    }

    private sealed record ChoiceItem(Almanac_Staff Value)
    {
        /// <summary>
        /// The display name is the text shown for each teacher in the picker.
        /// </summary>
        public override string ToString() => Value.Display_Name;
    }

    private sealed record AssignmentItem(Almanac_Class_Subject Value, string ClassName)
    {
        /// <summary>
        /// Reads as class, subject and weekly hours; a missing hours value leaves that slot empty
        /// before "ч.".
        /// </summary>
        public override string ToString() => $"{ClassName} · {Value.Subject_Title} · {Value.Weekly_Hours} ч.";
    }
}
