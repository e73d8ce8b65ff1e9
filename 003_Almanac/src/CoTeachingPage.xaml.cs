/*
 * Lets a school user pair an additional teacher with a primary teacher on one class subject, with
 * a role and view, grade and assign permissions, and lets them remove such pairings. Navigation
 * must pass a SchoolModuleNavigation whose school role may open "co_teaching". Only then is a
 * SchoolWorkspaceService created, the language applied and data loaded. Each load, save or remove
 * replaces the cached _data snapshot with what the service returns and rebinds every list from it.
 * While a call runs, the _busy flag makes Refresh, Save and Remove return early.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;

namespace Almanac;

public sealed partial class CoTeachingPage : Page
{
    /// <summary>
    /// Stays null unless navigation passes the role check, and every action returns early while it
    /// is null.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// Latest snapshot returned by the service; BindData and BindClassSubjects do nothing while it
    /// is null.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    private bool _busy;

    public CoTeachingPage() => InitializeComponent();

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // With a parameter of another type or a role that fails the check, labels stay
        // untranslated and nothing is loaded.
        if (e.Parameter is SchoolModuleNavigation context && SchoolWorkspaceService.CanOpen(context.School.Role, "co_teaching"))
        {
            _service = new SchoolWorkspaceService(context.User, context.School, "co_teaching");
            // Runs before LoadAsync, so on first navigation its BindData call finds _data null and
            // only the labels and role choices are set.
            ApplyLanguage(context.Language);
            await LoadAsync();
        }
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Ко-настава");
        RefreshButton.Content = T("Освежи");
        ClassBox.Header = T("Паралелка");
        ClassSubjectBox.Header = T("Предмет во паралелка");
        PrimaryBox.Header = T("Главен наставник");
        AdditionalBox.Header = T("Дополнителен наставник");
        RoleBox.Header = T("Улога");
        ViewCheck.Content = T("Преглед");
        GradeCheck.Content = T("Оценување");
        AssignCheck.Content = T("Задавање содржини");
        NoteBox.Header = T("Забелешка");
        SaveButton.Content = T("Зачувај ангажман");
        RemoveButton.Content = T("Отстрани избран ангажман");
        // Each choice keeps a fixed code as Value, and only the label is translated; Save sends
        // the code.
        RoleBox.ItemsSource = new[]
        {
            new ChoiceItem("co_teacher", T("Ко-наставник")),
            new ChoiceItem("assistant", T("Асистент")),
            new ChoiceItem("specialist", T("Стручен соработник")),
            new ChoiceItem("substitute", T("Заменски наставник"))
        };
        // Every call resets the role to the first entry and checks View, while Grade and Assign
        // keep their state.
        RoleBox.SelectedIndex = 0;
        ViewCheck.IsChecked = true;
        BindData();
    }

    private string T(string text) => KindergartenService.Translate(text, _language);
    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    private async Task LoadAsync()
    {
        if (_service is null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            BindData();
            // Closes any earlier error message once a read succeeds.
            Status.IsOpen = false;
        }
        catch (Exception exception)
        {
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally { SetBusy(false); }
    }

    private void BindData()
    {
        if (_data is null) return;
        // Classes are sorted by grade level, then section, and each choice keeps the class object
        // as its Value.
        ClassBox.ItemsSource = _data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section).Select(item => new ChoiceItem(item, item.Name)).ToList();
        // The same list instance feeds both teacher boxes, so both offer exactly the staff that
        // StaffPositions.IsTeacher accepts.
        var teachers = _data.Staff.Where(StaffPositions.IsTeacher).OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
        PrimaryBox.ItemsSource = teachers;
        AdditionalBox.ItemsSource = teachers;
        // Selecting the first class may raise ClassBox_SelectionChanged, but the direct call below
        // still rebuilds subjects when there are no classes.
        if (ClassBox.Items.Count > 0) ClassBox.SelectedIndex = 0;
        BindClassSubjects();
        // A label reads, for example, "7-A · Math · Primary + Additional · co_teacher".
        AssignmentsList.ItemsSource = _data.Co_Teaching_Assignments.OrderBy(item => item.Class_Name).ThenBy(item => item.Subject_Title).Select(item => new AssignmentItem(item, $"{item.Class_Name} · {item.Subject_Title} · {item.Primary_Teacher_Name} + {item.Additional_Teacher_Name} · {item.Assignment_Role}")).ToList();
    }

    private void BindClassSubjects()
    {
        if (_data is null) return;
        var schoolClass = Choice<Almanac_Class>(ClassBox);
        // With no class selected, the filter keeps every class subject and the label prefix is
        // empty. With class "7-A", subject Math is shown as "7-A · Math".
        ClassSubjectBox.ItemsSource = _data.Class_Subjects.Where(item => schoolClass is null || item.Class_ID == schoolClass.ID).OrderBy(item => item.Subject_Title).Select(item => new ChoiceItem(item, $"{schoolClass?.Name} · {item.Subject_Title}")).ToList();
        // Selecting the first subject raises ClassSubjectBox_SelectionChanged, which prefills the
        // primary teacher.
        if (ClassSubjectBox.Items.Count > 0) ClassSubjectBox.SelectedIndex = 0;
    }

    private void ClassBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindClassSubjects();

    private void ClassSubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Runs only when the chosen subject has a Teacher_Staff_ID; otherwise the current primary
        // choice is left unchanged.
        if (_data is null || Choice<Almanac_Class_Subject>(ClassSubjectBox)?.Teacher_Staff_ID is not { } staffId) return;
        // If that staff member is not in the teacher list, FirstOrDefault yields null and the
        // primary selection is cleared.
        PrimaryBox.SelectedItem = PrimaryBox.Items.Cast<ChoiceItem>().FirstOrDefault(item => item.Value is Almanac_Staff staff && staff.ID == staffId);
    }

    private async void Save_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy) return;
        var subject = Choice<Almanac_Class_Subject>(ClassSubjectBox);
        var primary = Choice<Almanac_Staff>(PrimaryBox);
        var additional = Choice<Almanac_Staff>(AdditionalBox);
        // Selecting the same person as both primary and additional teacher is rejected in the same
        // way as a missing choice.
        if (subject is null || primary is null || additional is null || primary.ID == additional.ID)
        {
            ShowStatus(T("Избери предмет и два различни наставници."), true);
            return;
        }
        // IsChecked == true treats an unchecked or indeterminate box as false. With only View
        // checked, this yields {"view":true,"grade":false,"assign":false}.
        var permissions = JsonSerializer.Serialize(new Dictionary<string, bool>
        {
            ["view"] = ViewCheck.IsChecked == true,
            ["grade"] = GradeCheck.IsChecked == true,
            ["assign"] = AssignCheck.IsChecked == true
        });
        SetBusy(true);
        try
        {
            _data = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "save_co_teaching",
                Class_Subject_ID = subject.ID,
                Primary_Staff_ID = primary.ID,
                Additional_Staff_ID = additional.ID,
                Role_Title = (RoleBox.SelectedItem as ChoiceItem)?.Value as string ?? "co_teacher",
                Permissions_JSON = permissions,
                Note = NoteBox.Text
            });
            BindData();
            ShowStatus(T("Наставничкиот ангажман е зачуван."), false);
        }
        catch (Exception exception)
        {
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally { SetBusy(false); }
    }

    private async void Remove_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy) return;
        if (AssignmentsList.SelectedItem is not AssignmentItem selected)
        {
            ShowStatus(T("Избери наставнички ангажман."), true);
            return;
        }
        SetBusy(true);
        try
        {
            // Only the selected assignment's ID is sent.
            _data = await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "remove_co_teaching", ID = selected.Value.ID });
            BindData();
            ShowStatus(T("Дополнителниот наставник е отстранет."), false);
        }
        catch (Exception exception)
        {
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Returns null when nothing is selected or when the selected Value is not of type T.
    /// </summary>
    private static T? Choice<T>(ComboBox box) where T : class => (box.SelectedItem as ChoiceItem)?.Value as T;
    private void SetBusy(bool busy)
    {
        _busy = busy;
        RefreshButton.IsEnabled = SaveButton.IsEnabled = RemoveButton.IsEnabled = !busy;
        // Blocks input to the editor while busy, without disabling its controls.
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
    /// ToString returns Label, so list controls show the label while Value holds the object or
    /// code.
    /// </summary>
    private sealed record ChoiceItem(object? Value, string Label)
    {
        public override string ToString() => Label;
    }

    /// <summary>
    /// Keeps the assignment strongly typed, so Remove_Click can read its ID directly.
    /// </summary>
    private sealed record AssignmentItem(Almanac_Co_Teaching_Assignment Value, string Label)
    {
        public override string ToString() => Label;
    }
}
