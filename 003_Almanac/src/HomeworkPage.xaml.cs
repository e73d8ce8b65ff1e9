/*
 * Code-behind for a page that lists homework assignments and lets the user create them or change
 * their status. Navigation builds a SchoolWorkspaceService for the "homework_assignments" module,
 * and LoadAsync reads one data snapshot that fills every combo box and the list. Each save returns
 * a fresh snapshot, which replaces _data and rebuilds the list. The _busy flag, set through
 * SetBusy, keeps reloads, saves and status changes from overlapping. Combo boxes hold ChoiceItem
 * wrappers, and Choice<T> unwraps the selected entity.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;

namespace Almanac;

public sealed partial class HomeworkPage : Page
{
    /// <summary>
    /// Stays null when navigation is rejected, so every load, save and status action returns
    /// without doing anything.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// Latest snapshot from ReadAsync or SaveAsync; the Bind methods and ResolveTarget read only
    /// from it.
    /// </summary>
    private root.Almanac_Structure_Data_Out? _data;
    private TranslateX.LanguageX _language;
    /// <summary>
    /// True while a service call is pending; the entry points check it so a second click during a
    /// request is ignored.
    /// </summary>
    private bool _busy;

    public HomeworkPage()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Without a SchoolModuleNavigation parameter, or when the school role may not open the module,
    /// the page stays unbound and empty.
    /// </summary>
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolModuleNavigation navigation ||
            !SchoolWorkspaceService.CanOpen(navigation.School.Role, "homework_assignments"))
        {
            return;
        }

        _service = new SchoolWorkspaceService(navigation.User, navigation.School, "homework_assignments");
        // The default deadline is one week after the picker's notion of today.
        DueDate.Date = AlmanacValues.TodayForPicker.AddDays(7);
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    /// <summary>
    /// Public so the language can be switched later; it also resets the scope to "class", so any
    /// earlier scope choice is lost.
    /// </summary>
    public void ApplyLanguage(TranslateX.LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // The layout is mirrored only for LanguageX.Arapski.
        FlowDirection = language == TranslateX.LanguageX.Arapski
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        HeadingText.Text = T("Домашни задачи");
        RefreshButton.Content = T("Освежи");
        ScopeBox.Header = T("Опфат");
        ClassBox.Header = T("Паралелка");
        GroupBox.Header = T("Група");
        StudentBox.Header = T("Ученик");
        SubjectBox.Header = T("Предмет");
        SkillBox.Header = T("Вештина");
        TitleBox.Header = T("Наслов");
        InstructionsBox.Header = T("Упатства");
        DueDate.Header = T("Рок");
        SaveButton.Content = T("Зачувај домашна задача");
        AssignedButton.Content = T("Доделена");
        SubmittedButton.Content = T("Предадена");
        CompletedButton.Content = T("Завршена");
        CancelledButton.Content = T("Откажана");
        // Each ChoiceItem holds the scope key as its Value and the translated text as its Label,
        // so comparisons use the key and not the displayed text.
        ScopeBox.ItemsSource = new[]
        {
            new ChoiceItem("class", T("Паралелка")),
            new ChoiceItem("group", T("Група")),
            new ChoiceItem("student", T("Ученик"))
        };
        ScopeBox.SelectedIndex = 0;
        ApplyScope();
    }

    private string T(string text)
    {
        return KindergartenService.Translate(text, _language);
    }

    private async void Refresh_Click(object sender, RoutedEventArgs e)
    {
        await LoadAsync();
    }

    /// <summary>
    /// Classes are sorted by grade and then section; groups and subjects by name. Each box then
    /// preselects its first entry if it has one.
    /// </summary>
    private async Task LoadAsync()
    {
        if (_service is null || _busy)
        {
            return;
        }

        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            ClassBox.ItemsSource = _data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section)
                .Select(item => new ChoiceItem(item, item.Name)).ToList();
            GroupBox.ItemsSource = _data.Student_Groups.OrderBy(item => item.Name)
                .Select(item => new ChoiceItem(item, item.Name)).ToList();
            SubjectBox.ItemsSource = _data.Subjects.OrderBy(item => item.Title)
                .Select(item => new ChoiceItem(item, item.Title)).ToList();
            if (ClassBox.Items.Count > 0) ClassBox.SelectedIndex = 0;
            if (GroupBox.Items.Count > 0) GroupBox.SelectedIndex = 0;
            if (SubjectBox.Items.Count > 0) SubjectBox.SelectedIndex = 0;
            // Students and skills depend on the class and subject selected just above, so they are
            // bound after those selections are made.
            BindStudents();
            BindSkills();
            BindHomework();
            Status.IsOpen = false;
        }
        catch (Exception ex)
        {
            // The exception is passed on before its message is shown, so the page's selection can
            // be cleared when the error calls for it.
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void ScopeBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        ApplyScope();
    }

    /// <summary>
    /// Missing or unknown selections count as "class". The class box is never disabled, because its
    /// selection also filters the students.
    /// </summary>
    private void ApplyScope()
    {
        var scope = (ScopeBox.SelectedItem as ChoiceItem)?.Value as string ?? "class";
        GroupBox.IsEnabled = scope == "group";
        StudentBox.IsEnabled = scope == "student";
    }

    private void ClassBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindStudents();
    }

    private void SubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindSkills();
    }

    /// <summary>
    /// With no class selected, every student is listed. Otherwise only students whose Class_ID
    /// matches are listed, and the first is preselected.
    /// </summary>
    private void BindStudents()
    {
        if (_data is null)
        {
            return;
        }

        var schoolClass = Choice<root.Almanac_Class>(ClassBox);
        StudentBox.ItemsSource = _data.Students
            .Where(item => schoolClass is null || item.Class_ID == schoolClass.ID)
            .OrderBy(item => item.Display_Name)
            .Select(item => new ChoiceItem(item, item.Display_Name))
            .ToList();
        if (StudentBox.Items.Count > 0) StudentBox.SelectedIndex = 0;
    }

    /// <summary>
    /// Only curriculum nodes of type "skill" are offered, filtered by the selected subject when
    /// there is one, in Sequence_No order with Title breaking ties.
    /// </summary>
    private void BindSkills()
    {
        if (_data is null)
        {
            return;
        }

        var subject = Choice<root.Almanac_Subject>(SubjectBox);
        SkillBox.ItemsSource = _data.Curriculum_Nodes
            .Where(item => item.Node_Type == "skill" && (subject is null || item.Subject_ID == subject.ID))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title)
            .Select(item => new ChoiceItem(item, item.Title))
            .ToList();
        if (SkillBox.Items.Count > 0) SkillBox.SelectedIndex = 0;
    }

    /// <summary>
    /// Rows are ordered by status rank, then due date, then title. Ranks: assigned 0, submitted 1,
    /// completed 2, cancelled 3, and any other status 9. A completed item due tomorrow therefore
    /// comes after an assigned item due next month.
    /// </summary>
    private void BindHomework()
    {
        if (_data is null)
        {
            return;
        }

        HomeworkList.ItemsSource = _data.Homework_Assignments
            .OrderBy(item => item.Status == "assigned" ? 0 : item.Status == "submitted" ? 1 : item.Status == "completed" ? 2 : item.Status == "cancelled" ? 3 : 9)
            .ThenBy(item => item.Due_Date).ThenBy(item => item.Title)
            .Select(item => new HomeworkItem(
                item,
                $"{item.Title} · {item.Due_Date} · {item.Status} · {ResolveTarget(item)}",
                ResolveTarget(item))).ToList();
    }

    /// <summary>
    /// The most specific target wins: student, then group, then class. An assignment with both
    /// Student_ID and Class_ID shows the student's name. A dangling ID yields an empty string.
    /// </summary>
    private string ResolveTarget(root.Almanac_Homework_Assignment item)
    {
        if (_data is null)
        {
            return string.Empty;
        }

        if (item.Student_ID is { } studentId)
        {
            return _data.Students.FirstOrDefault(student => student.ID == studentId)?.Display_Name ?? string.Empty;
        }

        if (item.Group_ID is { } groupId)
        {
            return _data.Student_Groups.FirstOrDefault(group => group.ID == groupId)?.Name ?? string.Empty;
        }

        if (item.Class_ID is { } classId)
        {
            return _data.Classes.FirstOrDefault(schoolClass => schoolClass.ID == classId)?.Name ?? string.Empty;
        }

        return string.Empty;
    }

    private async void Save_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy)
        {
            return;
        }

        var scope = (ScopeBox.SelectedItem as ChoiceItem)?.Value as string ?? "class";
        var classItem = Choice<root.Almanac_Class>(ClassBox);
        var group = Choice<root.Almanac_Student_Group>(GroupBox);
        var student = Choice<root.Almanac_Student>(StudentBox);
        // The title must be non-blank, and the scope's own target must be selected. Selections in
        // boxes the scope has disabled are not checked.
        if (string.IsNullOrWhiteSpace(TitleBox.Text) ||
            scope == "class" && classItem is null ||
            scope == "group" && group is null ||
            scope == "student" && student is null)
        {
            ShowStatus(T("Внеси наслов и избери цел за домашната задача."), true);
            return;
        }

        SetBusy(true);
        try
        {
            // Class_ID is sent whatever the scope, while group and student IDs are sent only for
            // their own scope. The date is written as yyyy-MM-dd in invariant culture, or null
            // when the picker is cleared.
            _data = await _service.SaveAsync(new root.Almanac_Structure_Data_In
            {
                Action = "save_homework",
                Title = TitleBox.Text.Trim(),
                Description = InstructionsBox.Text,
                Class_ID = classItem?.ID,
                Group_ID = scope == "group" ? group?.ID : null,
                Student_ID = scope == "student" ? student?.ID : null,
                Subject_ID = Choice<root.Almanac_Subject>(SubjectBox)?.ID,
                Curriculum_Node_ID = Choice<root.Almanac_Curriculum_Node>(SkillBox)?.ID,
                Due_Date = DueDate.Date?.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
            });
            BindHomework();
            ShowStatus(T("Домашната задача е зачувана."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// Copies the selected assignment into the editor fields. Target and skill boxes are left
    /// unchanged.
    /// </summary>
    private void HomeworkList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (HomeworkList.SelectedItem is not HomeworkItem item)
        {
            return;
        }

        TitleBox.Text = item.Value.Title;
        InstructionsBox.Text = item.Value.Instructions;
        DueDate.Date = AlmanacValues.PickerDate(item.Value.Due_Date);
    }

    private async void Assigned_Click(object sender, RoutedEventArgs e)
    {
        await UpdateStatusAsync("assigned");
    }

    private async void Submitted_Click(object sender, RoutedEventArgs e)
    {
        await UpdateStatusAsync("submitted");
    }

    private async void Completed_Click(object sender, RoutedEventArgs e)
    {
        await UpdateStatusAsync("completed");
    }

    private async void Cancelled_Click(object sender, RoutedEventArgs e)
    {
        await UpdateStatusAsync("cancelled");
    }

    /// <summary>
    /// Sends only the selected assignment's ID and the new status, then rebinds the list from the
    /// returned snapshot.
    /// </summary>
    private async Task UpdateStatusAsync(string status)
    {
        if (_service is null || _busy)
        {
            return;
        }

        // Checked before SetBusy, so a missing selection shows an error without locking the page.
        if (HomeworkList.SelectedItem is not HomeworkItem item)
        {
            ShowStatus(T("Избери домашна задача."), true);
            return;
        }

        SetBusy(true);
        try
        {
            _data = await _service.SaveAsync(new root.Almanac_Structure_Data_In
            {
                Action = "update_homework_status",
                ID = item.Value.ID,
                Status = status
            });
            BindHomework();
            ShowStatus(T("Статусот е ажуриран."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// Returns null when nothing is selected or when the selected Value is not of type T. Callers
    /// treat that as "no choice".
    /// </summary>
    private static T? Choice<T>(ComboBox box) where T : class
    {
        return (box.SelectedItem as ChoiceItem)?.Value as T;
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        RefreshButton.IsEnabled = SaveButton.IsEnabled = AssignedButton.IsEnabled =
            SubmittedButton.IsEnabled = CompletedButton.IsEnabled = CancelledButton.IsEnabled = !busy;
        // The editor panel stops taking input while busy, alongside the disabled buttons.
        EditorPanel.IsHitTestVisible = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// ToString returns Label, so the display text comes from Label while Value carries the entity
    /// or the scope key.
    /// </summary>
    private sealed record ChoiceItem(object? Value, string Label)
    {
        public override string ToString()
        {
            return Label;
        }
    }

    /// <summary>
    /// TargetLabel keeps the resolved target name apart from the combined display Label.
    /// </summary>
    private sealed record HomeworkItem(root.Almanac_Homework_Assignment Value, string Label, string TargetLabel);
}
