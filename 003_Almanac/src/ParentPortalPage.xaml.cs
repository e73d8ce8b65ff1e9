/*
 * A WinUI page where administrators look up a guardian's linked students and see grades, practice
 * scores, open homework, messages and absence excuses. They can also send messages, submit excuses
 * and approve or reject them. OnNavigatedTo checks the role, builds the service, applies the
 * language and calls LoadAsync, which fills the guardian list. That cascades through BindStudents
 * into BindStudent. Every write goes through SaveAsync, which replaces _data with the structure
 * the service returns and rebinds the current student. The _busy flag, set only by SetBusy, stops
 * loads and saves from overlapping and disables the action buttons while one runs.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;

namespace Almanac;

public sealed partial class ParentPortalPage : Page
{
    /// <summary>
    /// Created only in OnNavigatedTo for administrators; while it is null, loading and every click
    /// handler return early.
    /// </summary>
    private SchoolStructureService? _service;
    /// <summary>
    /// Latest full structure from the service, replaced by each read and each save; all binding
    /// methods read only from it.
    /// </summary>
    private root.Almanac_Structure_Data_Out? _data;
    private TranslateX.LanguageX _language;
    /// <summary>
    /// True between SetBusy(true) and SetBusy(false); LoadAsync and the click handlers return while
    /// it is set, so a second click cannot start a parallel request.
    /// </summary>
    private bool _busy;

    public ParentPortalPage()
    {
        InitializeComponent();
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // With no SchoolModuleNavigation parameter, or a role that cannot open the parent portal,
        // the page stays empty: no service is built, so later clicks do nothing.
        if (e.Parameter is not SchoolModuleNavigation navigation
            || !SchoolModuleAccess.CanOpenParentPortal(navigation.School.Role))
        {
            return;
        }
        // Roles allowed into the portal but not administrators go to the restricted page, with a
        // copy of the navigation record whose Section is changed.
        if (!SchoolModuleAccess.IsAdministrator(navigation.School.Role))
        {
            Frame.Navigate(
                typeof(RestrictedSchoolPortalPage),
                navigation with { Section = "parent_portal" });
            return;
        }
        _service = new SchoolStructureService(navigation.User, navigation.School);
        AbsenceDate.Date = AlmanacValues.TodayForPicker;
        // ApplyLanguage calls BindStudent, but _data is still null at this point so it returns at
        // once; LoadAsync binds the data afterwards.
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    /// <summary>
    /// Can run again when the language changes; it relabels every control and rebinds the current
    /// student so translated labels and the culture-formatted average are rebuilt.
    /// </summary>
    public void ApplyLanguage(TranslateX.LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // Only Arapski switches the page to right-to-left layout.
        FlowDirection = language == TranslateX.LanguageX.Arapski
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        HeadingText.Text = T("Родителски портал");
        RefreshButton.Content = T("Освежи");
        GuardianBox.Header = T("Родител");
        StudentBox.Header = T("Ученик");
        GradesHeading.Text = T("Извештај за напредок");
        MessagesHeading.Text = T("Пораки со училиштето");
        ExcusesHeading.Text = T("Оправдувања за отсуство");
        MessageTitleBox.Header = T("Наслов");
        MessageBox.Header = T("Порака");
        SendMessageButton.Content = T("Испрати порака");
        AbsenceDate.Header = T("Датум");
        ReasonBox.Header = T("Причина");
        SubmitExcuseButton.Content = T("Поднеси оправдување");
        ApproveButton.Content = T("Одобри");
        RejectButton.Content = T("Одбиј");
        BindStudent();
    }

    private string T(string value)
    {
        return KindergartenService.Translate(value, _language);
    }

    private async void Refresh_Click(object sender, RoutedEventArgs e)
    {
        await LoadAsync();
    }

    private async Task LoadAsync()
    {
        if (_service is null || _busy)
        {
            return;
        }
        // The selected guardian is read before the reload because the list is rebuilt with new
        // ChoiceItem objects and the selection must be restored by ID.
        var guardianId = Guardian()?.ID;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            var guardians = _data.Guardians
                .OrderBy(item => item.Display_Name)
                .Select(item => new ChoiceItem(item, item.Display_Name))
                .ToList();
            GuardianBox.ItemsSource = guardians;
            // Falls back to the alphabetically first guardian, or null when there are none;
            // BindStudents is then called explicitly so students refresh even if the selection
            // event does not fire.
            GuardianBox.SelectedItem = guardians
                .FirstOrDefault(item => ((root.Almanac_Guardian)item.Value!).ID == guardianId)
                ?? guardians.FirstOrDefault();
            BindStudents();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception exception)
        {
            // The exception goes to EditConflictPresentation.ClearSelection before its message is
            // shown.
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private root.Almanac_Guardian? Guardian()
    {
        return (GuardianBox.SelectedItem as ChoiceItem)?.Value as root.Almanac_Guardian;
    }

    private root.Almanac_Student? Student()
    {
        return (StudentBox.SelectedItem as ChoiceItem)?.Value as root.Almanac_Student;
    }

    private void GuardianBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindStudents();
    }

    private void StudentBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindStudent();
    }

    /// <summary>
    /// Rebuilds the student list from Student_Guardians links to the selected guardian and always
    /// resets the selection to the first student, so a previously chosen student is not kept.
    /// </summary>
    private void BindStudents()
    {
        if (_data is null)
        {
            return;
        }
        var guardian = Guardian();
        var linkedIds = _data.Student_Guardians
            .Where(item => item.Guardian_ID == guardian?.ID)
            .Select(item => item.Student_ID)
            .ToHashSet();
        var students = _data.Students
            .Where(item => linkedIds.Contains(item.ID))
            .OrderBy(item => item.Display_Name)
            .Select(item => new ChoiceItem(item, item.Display_Name))
            .ToList();
        StudentBox.ItemsSource = students;
        StudentBox.SelectedItem = students.FirstOrDefault();
        BindStudent();
    }

    /// <summary>
    /// Fills the three summary texts and three lists for the selected student; with no student
    /// everything is cleared.
    /// </summary>
    private void BindStudent()
    {
        if (_data is null)
        {
            return;
        }
        var guardian = Guardian();
        var student = Student();
        if (student is null)
        {
            GradesList.ItemsSource = null;
            MessagesList.ItemsSource = null;
            ExcusesList.ItemsSource = null;
            ScoreText.Text = GradeText.Text = TaskText.Text = string.Empty;
            return;
        }
        var grades = _data.Official_Grades
            .Where(item => item.Student_ID == student.ID)
            .OrderByDescending(item => item.Created_At)
            .ToList();
        var states = _data.Practice_States
            .Where(item => item.Student_ID == student.ID)
            .ToList();
        // Counts homework not marked "completed" (case-insensitive) that targets the student
        // directly or the student's class, e.g. one direct pending task plus one completed class
        // task gives 1.
        var pendingTasks = _data.Homework_Assignments.Count(item =>
            (item.Student_ID == student.ID
                || item.Class_ID.HasValue && item.Class_ID == student.Class_ID)
            && !string.Equals(item.Status, "completed", StringComparison.OrdinalIgnoreCase));
        // The average Smart_Score is truncated by the int cast: scores 70 and 75 average 72.5 and
        // show 72; no states show 0.
        ScoreText.Text = $"SmartScore: {(states.Count == 0 ? 0 : (int)states.Average(item => item.Smart_Score))}";
        TaskText.Text = $"{T("Активни задачи")}: {pendingTasks}";
        // Grades 4 and 5 show "4.50", with the decimal separator taken from the culture for
        // _language; no grades show a dash.
        GradeText.Text = T("Просечна оценка") + ": " + (grades.Count == 0
            ? "—"
            : grades.Average(item => item.Grade_Value).ToString("0.00", AlmanacValues.Culture(_language)));
        GradesList.ItemsSource = grades
            .Select(item => new TableRow(new[] { item.Subject_Title ?? "", item.Period_Name ?? "", item.Grade_Value.ToString() }))
            .ToList();
        // Messages match by student or by the selected guardian, so a guardian's messages about
        // other students also appear here.
        MessagesList.ItemsSource = _data.Parent_Messages
            .Where(item => item.Student_ID == student.ID || guardian is not null && item.Guardian_ID == guardian.ID)
            .OrderByDescending(item => item.Created_At)
            .Select(item => new TableRow(new[] { item.Created_At ?? "", item.Title ?? "", item.Message_Text ?? "" }))
            .ToList();
        ExcusesList.ItemsSource = _data.Absence_Excuses
            .Where(item => item.Student_ID == student.ID)
            .OrderByDescending(item => item.Absence_Date)
            .Select(item => new ExcuseItem(item, $"{item.Absence_Date} · {item.Reason} · {item.Status}"))
            .ToList();
    }

    private async void SendMessage_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy)
        {
            return;
        }
        var guardian = Guardian();
        var student = Student();
        // Both a guardian and a student must be chosen, and title and text must be non-blank; the
        // stored values are trimmed.
        if (guardian is null || student is null
            || string.IsNullOrWhiteSpace(MessageTitleBox.Text)
            || string.IsNullOrWhiteSpace(MessageBox.Text))
        {
            ShowStatus(T("Избери родител и ученик и внеси порака."), true);
            return;
        }
        await SaveAsync(
            new root.Almanac_Structure_Data_In
            {
                Action = "save_parent_message",
                Guardian_ID = guardian.ID,
                Student_ID = student.ID,
                Sender_Type = "parent",
                Title = MessageTitleBox.Text.Trim(),
                Description = MessageBox.Text.Trim()
            },
            T("Пораката е испратена."),
            () => MessageTitleBox.Text = MessageBox.Text = string.Empty);
    }

    private async void SubmitExcuse_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy)
        {
            return;
        }
        var guardian = Guardian();
        var student = Student();
        // Only the student and the reason are required; with no guardian selected, Guardian_ID is
        // sent as null.
        if (student is null || string.IsNullOrWhiteSpace(ReasonBox.Text))
        {
            ShowStatus(T("Избери ученик и внеси причина."), true);
            return;
        }
        await SaveAsync(
            new root.Almanac_Structure_Data_In
            {
                Action = "save_absence_excuse",
                Guardian_ID = guardian?.ID,
                Student_ID = student.ID,
                Start_Date = (AbsenceDate.Date ?? AlmanacValues.TodayForPicker).ToString(
                    "yyyy-MM-dd",
                    System.Globalization.CultureInfo.InvariantCulture),
                Description = ReasonBox.Text.Trim()
            },
            T("Оправдувањето е поднесено."),
            () => ReasonBox.Text = string.Empty);
    }

    private async void Approve_Click(object sender, RoutedEventArgs e)
    {
        await UpdateExcuseAsync("approved");
    }

    private async void Reject_Click(object sender, RoutedEventArgs e)
    {
        await UpdateExcuseAsync("rejected");
    }

    /// <summary>
    /// Sends only the selected excuse's ID and the new status; nothing happens without a selected
    /// ExcuseItem.
    /// </summary>
    private async Task UpdateExcuseAsync(string status)
    {
        if (_service is null || _busy)
        {
            return;
        }
        if (ExcusesList.SelectedItem is not ExcuseItem excuse)
        {
            ShowStatus(T("Избери оправдување."), true);
            return;
        }
        await SaveAsync(
            new root.Almanac_Structure_Data_In
            {
                Action = "update_excuse_status",
                ID = excuse.Value.ID,
                Status = status
            },
            T("Статусот е ажуриран."));
    }

    /// <summary>
    /// afterSave runs only after the service call succeeds, so typed input is kept when a save
    /// fails. Only BindStudent runs afterwards, so the guardian and student lists keep their
    /// current items and selection.
    /// </summary>
    private async Task SaveAsync(
        root.Almanac_Structure_Data_In request,
        string success,
        Action? afterSave = null)
    {
        if (_service is null)
        {
            return;
        }
        SetBusy(true);
        try
        {
            _data = await _service.SaveAsync(request);
            afterSave?.Invoke();
            BindStudent();
            ShowStatus(success, false);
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
    /// The one place that changes _busy, the action buttons' enabled state and the loading ring
    /// together.
    /// </summary>
    private void SetBusy(bool busy)
    {
        _busy = busy;
        RefreshButton.IsEnabled =
            SendMessageButton.IsEnabled =
            SubmitExcuseButton.IsEnabled =
            ApproveButton.IsEnabled =
            RejectButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy
            ? Visibility.Visible
            : Visibility.Collapsed;
    }

    /// <summary>
    /// Errors show with Error severity and everything else with Success; the text is passed through
    /// KindergartenService.Translate for the current language.
    /// </summary>
    private void ShowStatus(string message, bool error)
    {
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error
            ? InfoBarSeverity.Error
            : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// Wraps any data object with a label; ToString returns Label so the list shows that text.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label)
    {
        public override string ToString()
        {
            return Label;
        }
    }

    /// <summary>
    /// Keeps the typed excuse so UpdateExcuseAsync can read its ID from the list selection.
    /// </summary>
    private sealed record ExcuseItem(root.Almanac_Absence_Excuse Value, string Label)
    {
        public override string ToString()
        {
            return Label;
        }
    }
}
