/*
 * Shows and edits a school's teaching records in two modes, class-journal entries and lesson
 * plans, switched by ModeBox. Navigation supplies the user, school and language, and a
 * SchoolWorkspaceService is created only when the school role may open the module. LoadAsync fills
 * _data, from which BindData builds the class, subject, student-or-skill and entry lists. Picking
 * an entry copies its fields into the editor and sets _selectedId. Save_Click then builds a
 * request from the editor, sends it and rebinds the list from the data the service returns, while
 * _busy keeps a load and a save from overlapping.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;

namespace Almanac;

public sealed partial class TeachingRecordsPage : Page
{
    /// <summary>
    /// Stays null when navigation is refused, which turns LoadAsync and Save_Click into no-ops.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// Latest workspace snapshot from a read or save; every Bind method returns early while it is
    /// null.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    /// <summary>
    /// ID of the record loaded into the editor; null means Save sends no ID.
    /// </summary>
    private int? _selectedId;
    /// <summary>
    /// Set by SetBusy for the whole of a read or save, so a second Refresh or Save click returns
    /// without doing anything.
    /// </summary>
    private bool _busy;

    public TeachingRecordsPage()
    {
        InitializeComponent();
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // A missing or wrong parameter, or a role that may not open "teaching_records", leaves the
        // page empty with no service.
        if (e.Parameter is not SchoolModuleNavigation navigation ||
            !SchoolWorkspaceService.CanOpen(navigation.School.Role, "teaching_records"))
        {
            return;
        }
        _service = new(navigation.User, navigation.School, "teaching_records");
        EntryDate.Date = AlmanacValues.TodayForPicker;
        // Runs before the first load, so its BindData call returns early on a null _data and only
        // the labels and mode are set here.
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // Only LanguageX.Arapski flips the layout to right-to-left.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Настава");
        RefreshButton.Content = T("Освежи");
        ModeBox.Header = T("Модул");
        ModeBox.ItemsSource = new[] { new ChoiceItem("journal", T("Дневник")), new ChoiceItem("plans", T("Подготовки за час")) };
        // Setting the index raises ModeBox_SelectionChanged, which also clears _selectedId and
        // rebinds the dependent lists.
        ModeBox.SelectedIndex = 0;
        ClassBox.Header = T("Паралелка");
        SubjectBox.Header = T("Предмет");
        EntryDate.Header = T("Датум");
        TitleBox.Header = T("Наслов");
        SaveButton.Content = T("Зачувај");
        NewButton.Content = T("Нов запис");
        UpdateMode();
        BindData();
    }

    private string T(string text) => KindergartenService.Translate(text, _language);

    /// <summary>
    /// Anything other than the "plans" key counts as journal mode, including no selection at all.
    /// </summary>
    private bool IsJournal => (ModeBox.SelectedItem as ChoiceItem)?.Value as string != "plans";

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    private async Task LoadAsync()
    {
        if (_busy || _service is null)
        {
            return;
        }
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            BindData();
            Status.IsOpen = false;
        }
        catch (Exception ex)
        {
            // Called before the message is shown, and only on failure, so a successful read leaves
            // the current selection untouched.
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void BindData()
    {
        if (_data is null)
        {
            return;
        }
        // Classes are sorted by grade level and then section; each ChoiceItem keeps the whole
        // class object so Choice<T> can return it later.
        ClassBox.ItemsSource = _data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section)
            .Select(item => new ChoiceItem(item, item.Name)).ToList();
        SubjectBox.ItemsSource = _data.Subjects.OrderBy(item => item.Title)
            .Select(item => new ChoiceItem(item, item.Title)).ToList();
        // Resetting to the first class and subject raises their SelectionChanged handlers, so any
        // earlier selection is lost on every load.
        if (ClassBox.Items.Count > 0)
        {
            ClassBox.SelectedIndex = 0;
        }
        if (SubjectBox.Items.Count > 0)
        {
            SubjectBox.SelectedIndex = 0;
        }
        BindPersonOrSkill();
        BindEntries();
    }

    private void BindEntries()
    {
        if (_data is null)
        {
            return;
        }
        // Both lists are sorted newest first by their date value; a journal label joins date,
        // class, title and type, and a plan label joins date, class, subject and title.
        EntriesList.ItemsSource = IsJournal
            ? _data.Journal_Entries.OrderByDescending(item => item.Entry_Date).Select(item => new EntryItem(
                item, $"{item.Entry_Date} · {item.Class_Name} · {item.Title} · {item.Entry_Type}")).ToList()
            : _data.Lesson_Plans.OrderByDescending(item => item.Lesson_Date).Select(item => new EntryItem(
                item, $"{item.Lesson_Date} · {item.Class_Name} · {item.Subject_Title} · {item.Title}")).ToList();
    }

    private void BindPersonOrSkill()
    {
        if (_data is null)
        {
            return;
        }
        // The first entry has a null Value, so Choice<T> returns null for it and the saved request
        // carries no student or curriculum node.
        var choices = new List<ChoiceItem> { new(null, T("Без избор")) };
        if (IsJournal)
        {
            var selectedClass = Choice<Almanac_Class>(ClassBox);
            // With no class selected every student is listed; otherwise only students whose
            // Class_ID matches the chosen class.
            choices.AddRange(_data.Students.Where(item =>
                    selectedClass is null || item.Class_ID == selectedClass.ID)
                .OrderBy(item => item.Display_Name)
                .Select(item => new ChoiceItem(item, item.Display_Name)));
        }
        else
        {
            var subject = Choice<Almanac_Subject>(SubjectBox);
            // Only nodes of type "skill" are listed, filtered by the chosen subject when one is
            // selected and kept in Sequence_No order.
            choices.AddRange(_data.Curriculum_Nodes.Where(item =>
                    item.Node_Type == "skill" && (subject is null || item.Subject_ID == subject.ID))
                .OrderBy(item => item.Sequence_No)
                .Select(item => new ChoiceItem(item, item.Title)));
        }
        PersonSkillBox.ItemsSource = choices;
        PersonSkillBox.SelectedIndex = 0;
    }

    private void UpdateMode()
    {
        var journal = IsJournal;
        PersonSkillBox.Header = T(journal ? "Ученик" : "Вештина");
        TypeStatusBox.Header = T(journal ? "Тип" : "Статус");
        DescriptionBox.Header = T(journal ? "Опис" : "Цели");
        ActivitiesBox.Header = T("Активности");
        ResourcesBox.Header = T("Ресурси");
        AssessmentBox.Header = T("Оценување");
        GradeBox.Header = T("Оценка");
        // Journal mode hides the activities, resources and assessment boxes and shows the grade
        // box; plan mode does the reverse.
        ResourcesBox.Visibility = AssessmentBox.Visibility = ActivitiesBox.Visibility =
            journal ? Visibility.Collapsed : Visibility.Visible;
        GradeBox.Visibility = journal ? Visibility.Visible : Visibility.Collapsed;
        TypeStatusBox.ItemsSource = journal
            ? new[]
            {
                new ChoiceItem("lesson", T("Реализација на час")), new ChoiceItem("note", T("Белешка")),
                new ChoiceItem("behavior", T("Однесување")), new ChoiceItem("grade", T("Оценка"))
            }
            : new[] { new ChoiceItem("draft", T("Нацрт")), new ChoiceItem("planned", T("Планирано")),
                new ChoiceItem("completed", T("Реализирано")) };
        // The default is the first option in journal mode and the second ("planned") in plan mode.
        TypeStatusBox.SelectedIndex = journal ? 0 : 1;
    }

    private void ModeBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Guards against the event firing before TypeStatusBox exists, because UpdateMode writes
        // to it.
        if (TypeStatusBox is null)
        {
            return;
        }
        _selectedId = null;
        UpdateMode();
        BindPersonOrSkill();
        BindEntries();
    }

    /// <summary>
    /// Rebuilding the student list resets it to the no-choice item, so a class change drops the
    /// chosen student.
    /// </summary>
    private void ClassBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindPersonOrSkill();

    private void SubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindPersonOrSkill();

    private async void Save_Click(object sender, RoutedEventArgs e)
    {
        if (_busy || _service is null)
        {
            return;
        }
        var selectedClass = Choice<Almanac_Class>(ClassBox);
        var selectedSubject = Choice<Almanac_Subject>(SubjectBox);
        // A journal entry may be saved without a subject, but a lesson plan needs one; every
        // record needs a class and a non-blank title.
        if (selectedClass is null || string.IsNullOrWhiteSpace(TitleBox.Text) ||
            (!IsJournal && selectedSubject is null))
        {
            ShowStatus(T("Избери паралелка и предмет и внеси наслов."), true);
            return;
        }
        decimal? grade = null;
        // A blank grade box saves no grade; a non-blank one that fails to parse stops the save
        // before anything is sent.
        if (IsJournal && !string.IsNullOrWhiteSpace(GradeBox.Text))
        {
            if (!AlmanacValues.TryInputDecimal(GradeBox.Text, out var parsed))
            {
                ShowStatus(T("Внеси валидна оценка."), true);
                return;
            }
            grade = parsed;
        }
        SetBusy(true);
        try
        {
            var request = new Almanac_Structure_Data_In
            {
                Action = IsJournal ? "save_journal_entry" : "save_lesson_plan",
                ID = _selectedId,
                Class_ID = selectedClass.ID,
                Subject_ID = selectedSubject?.ID,
                Start_Date = (EntryDate.Date ?? AlmanacValues.TodayForPicker).ToString("yyyy-MM-dd",
                    System.Globalization.CultureInfo.InvariantCulture),
                Title = TitleBox.Text.Trim()
            };
            if (IsJournal)
            {
                request.Student_ID = Choice<Almanac_Student>(PersonSkillBox)?.ID;
                // Falls back to "note" when no type is selected; the plan branch falls back to
                // "planned" in the same way.
                request.Entry_Type = (TypeStatusBox.SelectedItem as ChoiceItem)?.Value as string ?? "note";
                request.Description = DescriptionBox.Text;
                request.Grade_Value = grade;
            }
            else
            {
                request.Curriculum_Node_ID = Choice<Almanac_Curriculum_Node>(PersonSkillBox)?.ID;
                request.Objectives = DescriptionBox.Text;
                request.Activities = ActivitiesBox.Text;
                request.Resources = ResourcesBox.Text;
                request.Assessment = AssessmentBox.Text;
                request.Status = (TypeStatusBox.SelectedItem as ChoiceItem)?.Value as string ?? "planned";
            }
            _data = await _service.SaveAsync(request);
            // Clearing the ID after a successful save means a further Save sends no ID unless an
            // entry is picked again.
            _selectedId = null;
            BindEntries();
            ShowStatus(T("Записот е зачуван."), false);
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

    private void EntriesList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_data is null || EntriesList.SelectedItem is not EntryItem item)
        {
            return;
        }
        // Each branch copies the record into the editor and then sets the lists in order: class,
        // subject, rebuilt person-or-skill list, and only then the student or skill, which must be
        // picked from the list built for that class or subject.
        RecordEditor.IsExpanded = true;
        if (item.Value is Almanac_Journal_Entry entry)
        {
            _selectedId = entry.ID;
            TitleBox.Text = entry.Title;
            DescriptionBox.Text = entry.Description;
            // The grade is shown using the culture for the current language.
            GradeBox.Text = entry.Grade_Value?.ToString(AlmanacValues.Culture(_language)) ?? string.Empty;
            SetDate(entry.Entry_Date);
            SelectById(ClassBox, entry.Class_ID);
            SelectById(SubjectBox, entry.Subject_ID);
            BindPersonOrSkill();
            SelectById(PersonSkillBox, entry.Student_ID);
            SelectKey(TypeStatusBox, entry.Entry_Type);
        }
        else if (item.Value is Almanac_Lesson_Plan plan)
        {
            _selectedId = plan.ID;
            TitleBox.Text = plan.Title;
            DescriptionBox.Text = plan.Objectives;
            ActivitiesBox.Text = plan.Activities;
            ResourcesBox.Text = plan.Resources;
            AssessmentBox.Text = plan.Assessment;
            SetDate(plan.Lesson_Date);
            SelectById(ClassBox, plan.Class_ID);
            SelectById(SubjectBox, plan.Subject_ID);
            BindPersonOrSkill();
            SelectById(PersonSkillBox, plan.Curriculum_Node_ID);
            SelectKey(TypeStatusBox, plan.Status);
        }
    }

    private void SetDate(string value)
    {
        EntryDate.Date = AlmanacValues.PickerDate(value);
    }

    /// <summary>
    /// Returns null when nothing is selected, when the no-choice item is selected, or when the
    /// item's value is not a T.
    /// </summary>
    private static T? Choice<T>(ComboBox box) where T : class =>
        box.SelectedItem is ChoiceItem item ? item.Value as T : null;

    /// <summary>
    /// A null id leaves the current selection as it is; an id with no matching item clears the
    /// selection, because FirstOrDefault yields null.
    /// </summary>
    private static void SelectById(ComboBox box, int? id)
    {
        if (!id.HasValue)
        {
            return;
        }
        box.SelectedItem = box.Items.Cast<ChoiceItem>().FirstOrDefault(item => item.Value switch
        {
            Almanac_Class value => value.ID == id.Value,
            Almanac_Subject value => value.ID == id.Value,
            Almanac_Student value => value.ID == id.Value,
            Almanac_Curriculum_Node value => value.ID == id.Value,
            _ => false
        });
    }

    /// <summary>
    /// A key that matches no option clears the selection.
    /// </summary>
    private static void SelectKey(ComboBox box, string key) =>
        box.SelectedItem = box.Items.Cast<ChoiceItem>().FirstOrDefault(item => item.Value as string == key);

    /// <summary>
    /// Resets only the text fields and the date; the class, subject, person-or-skill and type boxes
    /// keep their current values.
    /// </summary>
    private void New_Click(object sender, RoutedEventArgs e)
    {
        RecordEditor.IsExpanded = true;
        _selectedId = null;
        EntriesList.SelectedItem = null;
        TitleBox.Text = DescriptionBox.Text = ActivitiesBox.Text = ResourcesBox.Text =
            AssessmentBox.Text = GradeBox.Text = string.Empty;
        EntryDate.Date = AlmanacValues.TodayForPicker;
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        // EditorPanel stops taking input while busy, so the editor cannot change in the middle of
        // a save.
        RefreshButton.IsEnabled = SaveButton.IsEnabled = !busy;
        EditorPanel.IsHitTestVisible = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        message = T(message);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = T(message);
        Status.IsOpen = true;
    }

    /// <summary>
    /// ToString returns Label, so a ComboBox showing the record directly displays the label, while
    /// Value keeps the model object or the option key.
    /// </summary>
    private sealed record ChoiceItem(object? Value, string Label)
    {
        public override string ToString() => Label;
    }

    /// <summary>
    /// Value is an Almanac_Journal_Entry or an Almanac_Lesson_Plan; EntriesList_SelectionChanged
    /// picks the editor branch by its type.
    /// </summary>
    private sealed record EntryItem(object Value, string Label)
    {
        public override string ToString() => Label;
    }
}
