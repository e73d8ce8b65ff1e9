/*
 * Lets a user browse and edit a school's structure one module at a time: academic years, terms,
 * classes, subjects, students, staff, guardians and teaching assignments. OnNavigatedTo reads the
 * navigation payload, creates a SchoolStructureService, applies the language and loads a data
 * snapshot into _data. For the selected module, BuildEditor regenerates the input controls in
 * EditorPanel and registers each one by key in _fields. BindRecords fills RecordsList from the
 * snapshot. Each action button reads the registered fields, sends an Almanac_Structure_Data_In
 * with an action string to the service, re-reads the snapshot and rebuilds both panes. The _busy
 * flag, set through SetBusy, stops a load or a button action from starting while another one runs.
 */
using System.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;

namespace Almanac;

public sealed partial class SchoolStructurePage : Page
{
    /// <summary>
    /// Maps editor keys such as "name" or "year" to the control built for them. BuildEditor clears
    /// and refills it, so indexer lookups such as _fields["sector"] work only for keys the current
    /// module registered; any other key throws.
    /// </summary>
    private readonly Dictionary<string, Control> _fields = new();
    private SchoolStructureService? _service;
    /// <summary>
    /// Holds the latest snapshot from ReadAsync or from a SaveAsync result. It stays null until the
    /// first successful load, and while it is null BuildEditor builds no controls and BindRecords
    /// shows no rows.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    /// <summary>
    /// Also serves as the fallback when the navigation payload has no Section.
    /// </summary>
    private string _moduleKey = "academic_years";
    private User_Role _role;
    private LanguageX _language;
    /// <summary>
    /// The recovery username and company ID feed StudentEnrollmentRecovery.Key and
    /// WriteRecovery.Scope when a student save has to be resumed.
    /// </summary>
    private string _recoveryUsername = "";
    private string _recoveryCompany = "";
    /// <summary>
    /// Window handle that the file pickers need for initialization, since they are opened from a
    /// desktop window.
    /// </summary>
    private nint _ownerHwnd;
    private bool _busy;
    /// <summary>
    /// The positions panel is reused while it is still a child of EditorPanel. _positionChecks
    /// holds its check boxes, and their checked Tags make up the "role" value.
    /// </summary>
    private StackPanel? _positionsPanel;
    private readonly List<CheckBox> _positionChecks = new();

    public SchoolStructurePage() => InitializeComponent();

    /// <summary>
    /// Navigation that carries no SchoolModuleNavigation payload is ignored and leaves the page
    /// unloaded.
    /// </summary>
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolModuleNavigation navigation) return;
        _role = navigation.School.Role;
        _recoveryUsername = navigation.User.Username;
        _recoveryCompany = navigation.School.Company_ID;
        _moduleKey = navigation.Section ?? "academic_years";
        _ownerHwnd = navigation.OwnerHwnd;
        _service = new SchoolStructureService(navigation.User, navigation.School);
        // ApplyLanguage runs before any data exists, so it builds an empty editor. LoadAsync
        // rebuilds both panes once the snapshot arrives.
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    /// <summary>
    /// Can be called again to change language. It recomputes the visible modules, relabels every
    /// control and rebuilds the editor and the records, so entries typed but not yet saved are
    /// lost.
    /// </summary>
    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Училишна структура");
        RefreshButton.Content = T("Освежи");
        // Modules are filtered by the role's access. Terms are checked against the academic_years
        // permission, so a role that can open academic years also sees terms.
        var modules = new[]
        {
            new ModuleEntry("academic_years", T("Учебни години")), new ModuleEntry("terms", T("Периоди")),
            new ModuleEntry("classes", T("Паралелки")), new ModuleEntry("subjects", T("Предмети")),
            new ModuleEntry("students", T("Ученици")), new ModuleEntry("staff", T("Вработени")),
            new ModuleEntry("guardians", T("Родители")), new ModuleEntry("teaching", T("Настава"))
        }.Where(item => SchoolModuleAccess.CanOpenStructureModule(_role, item.Key == "terms" ? "academic_years" : item.Key)).ToArray();
        ModulesList.ItemsSource = modules;
        // Keeps the current module selected if the role can still see it. Otherwise it falls back
        // to the first visible module, or to null when none is visible.
        ModulesList.SelectedItem = modules.FirstOrDefault(item => item.Key == _moduleKey) ?? modules.FirstOrDefault();
        BuildEditor();
        BindRecords();
    }

    /// <summary>
    /// Translates a label into the current language; the call sites use it for every visible
    /// string.
    /// </summary>
    private string T(string text) => KindergartenService.Translate(text, _language);

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    /// <summary>
    /// Does nothing while busy or before a service exists. On failure _data keeps the previous
    /// snapshot and the error appears in the status bar.
    /// </summary>
    private async Task LoadAsync()
    {
        if (_busy || _service is null) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            BuildEditor();
            BindRecords();
            Status.IsOpen = false;
        }
        catch (Exception exception)
        {
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// EditorPanel loses hit testing instead of being disabled, which blocks clicks on the
    /// generated action buttons while the service call is in flight.
    /// </summary>
    private void SetBusy(bool value)
    {
        _busy = value;
        RefreshButton.IsEnabled = !value;
        EditorPanel.IsHitTestVisible = !value;
        ModulesList.IsEnabled = !value;
        LoadingRing.IsActive = value;
        LoadingRing.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// A module switch rebuilds the editor and the record list for the new key, so anything typed
    /// in the old module is dropped.
    /// </summary>
    private void ModulesList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (ModulesList.SelectedItem is not ModuleEntry entry) return;
        _moduleKey = entry.Key;
        BuildEditor();
        BindRecords();
    }

    /// <summary>
    /// Returns early while EditorPanel is not yet available. Clearing the RecordsList selection
    /// matters because Selected&lt;T&gt; reads that selection, and a record left over from another
    /// module would otherwise feed the next action.
    /// </summary>
    private void BuildEditor()
    {
        if (EditorPanel is null) return;
        EditorPanel.Children.Clear();
        _fields.Clear();
        RecordsList.SelectedItem = null;
        if (_data is null) return;
        switch (_moduleKey)
        {
            case "academic_years":
                AddText("name", "Назив");
                AddDate("start", "Почеток");
                AddDate("end", "Крај");
                AddCheck("current", "Активна учебна година");
                AddAction("Зачувај учебна година", SaveYearAsync);
                AddAction("Постави ја избраната како активна", SetCurrentYearAsync);
                break;
            case "terms":
                // Terms and classes both pick their academic year from the snapshot. The choice is
                // not optional, so the first year is preselected when one exists.
                AddChoice("year", "Учебна година", _data.Academic_Years);
                AddText("name", "Назив");
                AddDate("start", "Почеток");
                AddDate("end", "Крај");
                AddAction("Зачувај период", SaveTermAsync);
                break;
            case "classes":
                AddChoice("year", "Учебна година", _data.Academic_Years);
                // Grade is free text here and is only checked by ParseGrade when the class is
                // saved.
                AddText("grade", "Одделение (1–13)");
                AddText("section", "Паралелка");
                AddChoice("sector", "Струка", SchoolCatalogService.Sectors, optional: true);
                // Qualification starts with only the no-choice entry. The handler attached next
                // refills it from the chosen sector. Each rebuild creates new ComboBoxes, so
                // handlers do not pile up.
                AddChoice("qualification", "Насока", Array.Empty<CatalogQualification>(), optional: true);
                ((ComboBox)_fields["sector"]).SelectionChanged += (_, _) => RefreshQualifications();
                // Only staff that StaffPositions.IsTeacher accepts can be homeroom teachers or
                // teaching staff.
                AddChoice("teacher", "Класен раководител", _data.Staff.Where(StaffPositions.IsTeacher), optional: true);
                AddAction("Зачувај паралелка", SaveClassAsync);
                AddAction("Додели задолжителни предмети на избраната паралелка", AssignMandatoryToSelectedAsync);
                break;
            case "subjects":
                // The level and type options carry catalog keys, and RefreshSubjects filters the
                // catalog by those keys. Their initial index is set before the handlers are
                // attached, so RefreshSubjects is called once explicitly to fill the subject list.
                AddChoice("level", "Ниво", new CatalogOption[] { new("PrimaryLevel", T("Основно образование")), new("GymnasiumLevel", T("Гимназиско образование")), new("VocationalLevel", T("Средно стручно образование")) });
                AddChoice("type", "Тип", new CatalogOption[] { new("MandatoryType", T("Задолжителен")), new("ElectiveType", T("Изборен")), new("FreeElectiveType", T("Слободен изборен")) });
                AddChoice("catalogSubject", "Предмет", Array.Empty<CatalogSubject>());
                ((ComboBox)_fields["level"]).SelectionChanged += (_, _) => RefreshSubjects();
                ((ComboBox)_fields["type"]).SelectionChanged += (_, _) => RefreshSubjects();
                RefreshSubjects();
                AddAction("Зачувај предмет", SaveSubjectAsync);
                break;
            case "students":
                AddText("number", "Број во матична книга");
                AddText("first", "Име");
                AddText("middle", "Средно име");
                AddText("last", "Презиме");
                AddDate("birth", "Роденден");
                AddChoice("class", "Паралелка", _data.Classes, optional: true);
                AddAction("Зачувај ученик", SaveStudentAsync);
                // Clears the editor and the record selection, so the next save sends a null ID and
                // creates a new record.
                AddAction("Нов ученик", () => { ClearEditor(); return Task.CompletedTask; });
                // Withdraw and archive act on the student selected in RecordsList, not on the
                // editor fields.
                AddAction("Испиши го избраниот ученик", () => StudentActionAsync("withdraw_student"));
                AddAction("Архивирај го избраниот ученик", () => StudentActionAsync("archive_student"));
                AddAction("Импорт CSV", () => ImportCsvAsync(true));
                AddAction("Експорт CSV", () => ExportCsvAsync(true));
                break;
            case "staff":
                AddText("number", "Број");
                AddText("first", "Име");
                AddText("last", "Презиме");
                // Staff positions are shown as check boxes instead of a TextBox; Value("role")
                // reads them.
                AddPositions();
                AddAction("Зачувај вработен", SaveStaffAsync);
                AddAction("Нов вработен", () => { ClearEditor(); return Task.CompletedTask; });
                AddAction("Архивирај го избраниот вработен", ArchiveStaffAsync);
                AddAction("Импорт CSV", () => ImportCsvAsync(false));
                AddAction("Експорт CSV", () => ExportCsvAsync(false));
                break;
            case "guardians":
                AddText("first", "Име");
                AddText("last", "Презиме");
                AddText("email", "Е-пошта");
                AddText("phone", "Телефон");
                // The guardian must be linked to a student, so this choice has no no-choice entry.
                AddChoice("student", "Ученик", _data.Students);
                AddText("relationship", "Сродство");
                AddAction("Зачувај и поврзи", SaveGuardianAsync);
                break;
            case "teaching":
                AddChoice("class", "Паралелка", _data.Classes);
                AddChoice("subject", "Предмет", _data.Subjects);
                AddChoice("teacher", "Наставник", _data.Staff.Where(StaffPositions.IsTeacher), optional: true);
                AddText("hours", "Часови неделно");
                AddAction("Додели предмет", AssignSubjectAsync);
                break;
        }
    }

    /// <summary>
    /// Re-adding an existing key overwrites its entry in _fields.
    /// </summary>
    private void AddText(string key, string label)
    {
        var box = new TextBox { Header = T(label) };
        _fields[key] = box;
        EditorPanel.Children.Add(box);
    }

    /// <summary>
    /// value is a saved role string parsed by StaffPositions.Parse. Every known position is listed,
    /// followed by any parsed position that StaffPositions.All lacks, so an unrecognised position
    /// from a saved record still appears checked. When the panel is still present it is refilled in
    /// place. Otherwise a new panel is appended at the end of EditorPanel, which is why BuildEditor
    /// calls this before adding the staff buttons.
    /// </summary>
    private void AddPositions(string? value = null)
    {
        if (_positionsPanel is null || !EditorPanel.Children.Contains(_positionsPanel))
        {
            _positionsPanel = new StackPanel { Spacing = 4 };
            EditorPanel.Children.Add(_positionsPanel);
        }
        _positionsPanel.Children.Clear();
        _positionsPanel.Children.Add(new TextBlock { Text = T("Работни позиции") });
        _positionChecks.Clear();
        var selected = StaffPositions.Parse(value);
        foreach (var position in StaffPositions.All.Concat(selected.Except(StaffPositions.All)))
        {
            var check = new CheckBox { Content = T(position), Tag = position, IsChecked = selected.Contains(position) };
            _positionChecks.Add(check);
            _positionsPanel.Children.Add(check);
        }
    }

    private void AddDate(string key, string label)
    {
        var picker = new CalendarDatePicker { Header = T(label), Width = 340, HorizontalAlignment = HorizontalAlignment.Left };
        _fields[key] = picker;
        EditorPanel.Children.Add(picker);
    }

    private void AddCheck(string key, string label)
    {
        // New check boxes start checked, so a new academic year is saved as current unless the
        // user clears the box.
        var check = new CheckBox { Content = T(label), IsChecked = true };
        _fields[key] = check;
        EditorPanel.Children.Add(check);
    }

    /// <summary>
    /// The generic parameter T hides the translate method, hence this.T. The optional placeholder
    /// is a plain string, so Choice&lt;T&gt; returns null while it is selected. Index 0 preselects
    /// the placeholder when there is one, or else the first item; an empty list gets -1.
    /// </summary>
    private void AddChoice<T>(string key, string label, IEnumerable<T> items, bool optional = false)
    {
        var values = new List<object>();
        if (optional) values.Add(this.T("Без избор"));
        values.AddRange(items.Cast<object>());
        var box = new ComboBox { Header = this.T(label), ItemsSource = values, HorizontalAlignment = HorizontalAlignment.Stretch, SelectedIndex = values.Count > 0 ? 0 : -1 };
        _fields[key] = box;
        EditorPanel.Children.Add(box);
    }

    /// <summary>
    /// Each button is ignored while busy. Validation exceptions from Require, ParseGrade and the
    /// actions themselves surface here as error messages in the status bar.
    /// </summary>
    private void AddAction(string label, Func<Task> action)
    {
        var button = new Button { Content = T(label), HorizontalAlignment = HorizontalAlignment.Stretch };
        button.Click += async (_, _) =>
        {
            if (_busy) return;
            try { await action(); }
            catch (Exception exception) { EditConflictPresentation.ClearSelection(this, exception); ShowStatus(exception.Message, true); }
        };
        EditorPanel.Children.Add(button);
    }

    /// <summary>
    /// With the placeholder selected in the sector box, the sector code is null and that null is
    /// passed to QualificationsFor. The list is always rebuilt with the placeholder first and reset
    /// to it.
    /// </summary>
    private void RefreshQualifications()
    {
        if (!_fields.TryGetValue("qualification", out var control) || control is not ComboBox box) return;
        var sectorCode = Choice<CatalogSector>("sector")?.Code;
        box.ItemsSource = new object[] { T("Без избор") }.Concat(SchoolCatalogService.QualificationsFor(sectorCode).Cast<object>()).ToList();
        box.SelectedIndex = 0;
    }

    /// <summary>
    /// Subjects have no placeholder. The first filtered subject is selected, or nothing when the
    /// filter matches no subject.
    /// </summary>
    private void RefreshSubjects()
    {
        if (!_fields.TryGetValue("catalogSubject", out var control) || control is not ComboBox box) return;
        var level = Choice<CatalogOption>("level")?.Key;
        var type = Choice<CatalogOption>("type")?.Key;
        box.ItemsSource = SchoolCatalogService.FilterSubjects(level, type).Cast<object>().ToList();
        box.SelectedIndex = box.Items.Count > 0 ? 0 : -1;
    }

    /// <summary>
    /// "role" joins the Tags of the checked positions with "; ", so checking A and B yields "A; B".
    /// Every other key returns the trimmed TextBox text, or an empty string if the control is not a
    /// TextBox. A key that is not registered throws.
    /// </summary>
    private string Value(string key) => key == "role"
        ? string.Join("; ", _positionChecks.Where(check => check.IsChecked == true).Select(check => (string)check.Tag!))
        : (_fields[key] as TextBox)?.Text.Trim() ?? string.Empty;
    /// <summary>
    /// Returns null for the placeholder string, for no selection, or for an item of another type.
    /// </summary>
    private T? Choice<T>(string key) where T : class => (_fields[key] as ComboBox)?.SelectedItem as T;
    /// <summary>
    /// Formats the picked date as yyyy-MM-dd in the invariant culture. An unpicked date gives an
    /// empty string, which Require treats as missing.
    /// </summary>
    private string DateValue(string key) => ((CalendarDatePicker)_fields[key]).Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) ?? string.Empty;
    /// <summary>
    /// The label is used as the exception message, so callers pass an already translated message.
    /// </summary>
    private static void Require(string value, string label) { if (string.IsNullOrWhiteSpace(value)) throw new InvalidOperationException(label); }
    /// <summary>
    /// Accepts 1 through 13 inclusive. "0", "14" and "7a" all throw.
    /// </summary>
    private int ParseGrade(string value)
    {
        if (!int.TryParse(value, out var grade) || grade is < 1 or > 13) throw new InvalidOperationException(T("Одделението мора да биде број од 1 до 13."));
        return grade;
    }

    /// <summary>
    /// Saves, then re-reads the full snapshot and rebuilds both panes. On failure the exception
    /// passes through to the button handler after finally has cleared the busy state.
    /// </summary>
    private async Task SaveAsync(Almanac_Structure_Data_In input)
    {
        if (_service is null) return;
        SetBusy(true);
        try
        {
            await _service.SaveAsync(input);
            _data = await _service.ReadAsync();
            BuildEditor();
            BindRecords();
            ShowStatus(T("Податоците се зачувани."), false);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Only the name is required; empty dates are sent as empty strings.
    /// </summary>
    private async Task SaveYearAsync()
    {
        Require(Value("name"), T("Внесете назив на учебната година."));
        await SaveAsync(new Almanac_Structure_Data_In
        {
            Action = "save_year", Name = Value("name"), Start_Date = DateValue("start"), End_Date = DateValue("end"),
            Is_Current = ((CheckBox)_fields["current"]).IsChecked == true
        });
    }
    /// <summary>
    /// Uses the RecordsList selection. Any selected record that is not an academic year throws the
    /// same prompt as no selection.
    /// </summary>
    private Task SetCurrentYearAsync()
    {
        var year = Selected<Almanac_Academic_Year>() ?? throw new InvalidOperationException(T("Избери учебна година."));
        return SaveAsync(new Almanac_Structure_Data_In { Action = "set_current_year", Academic_Year_ID = year.ID });
    }

    /// <summary>
    /// The sequence number is one more than the number of terms already in the local snapshot for
    /// that year; a year with two terms gets 3.
    /// </summary>
    private Task SaveTermAsync()
    {
        var year = Choice<Almanac_Academic_Year>("year") ?? throw new InvalidOperationException(T("Избери учебна година."));
        Require(Value("name"), T("Внесете назив на периодот.")); Require(DateValue("start"), T("Избери почеток.")); Require(DateValue("end"), T("Избери крај."));
        return SaveAsync(new Almanac_Structure_Data_In
        {
            Action = "save_term",
            Academic_Year_ID = year.ID,
            Name = Value("name"),
            Sequence_No = (_data?.Academic_Terms.Count(item => item.Academic_Year_ID == year.ID) ?? 0) + 1,
            Start_Date = DateValue("start"),
            End_Date = DateValue("end")
        });
    }

    /// <summary>
    /// Checks run in this order: year, grade, section, then the sector and qualification pair. A
    /// sector with no qualification is rejected. The name is built as grade and section joined by a
    /// dash, for example 7 and "B" give "7-B".
    /// </summary>
    private async Task SaveClassAsync()
    {
        var year = Choice<Almanac_Academic_Year>("year") ?? throw new InvalidOperationException(T("Прво креирајте учебна година."));
        var grade = ParseGrade(Value("grade")); Require(Value("section"), T("Внесете ознака на паралелката.")); var teacher = Choice<Almanac_Staff>("teacher");
        var sector = Choice<CatalogSector>("sector");
        var qualification = Choice<CatalogQualification>("qualification");
        if (sector is not null && qualification is null) throw new InvalidOperationException(T("Изберете насока за избраната струка."));
        if (_service is null) return;
        var section = Value("section");
        SetBusy(true);
        try
        {
            var data = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "save_class", Academic_Year_ID = year.ID, Grade_Level = grade, Section = section,
                Name = $"{grade}-{section}",
                Sector_Code = sector?.Code ?? string.Empty,
                Qualification_Code = qualification?.Code ?? string.Empty,
                Staff_ID = teacher?.ID
            });
            _data = data;
            // Finds the saved class in the returned snapshot by year, grade and case-insensitive
            // section, then assigns its mandatory subjects. If no class matches, that step is
            // skipped.
            var schoolClass = _data.Classes.FirstOrDefault(item => item.Academic_Year_ID == year.ID && item.Grade_Level == grade && string.Equals(item.Section, section, StringComparison.OrdinalIgnoreCase));
            if (schoolClass is not null) await AssignMandatorySubjectsAsync(schoolClass);
            _data = await _service.ReadAsync(); BuildEditor(); BindRecords();
            ShowStatus(T("Паралелката е зачувана."), false);
        }
        finally { SetBusy(false); }
    }

    private Task SaveSubjectAsync()
    {
        var catalogSubject = Choice<CatalogSubject>("catalogSubject") ?? throw new InvalidOperationException(T("Изберете предмет од каталогот."));
        return SaveAsync(new Almanac_Structure_Data_In { Action = "save_subject", Code = catalogSubject.Code, Title = catalogSubject.Title });
    }

    /// <summary>
    /// Works on the class selected in RecordsList. The status shows how many links were newly
    /// created.
    /// </summary>
    private async Task AssignMandatoryToSelectedAsync()
    {
        var schoolClass = Selected<Almanac_Class>() ?? throw new InvalidOperationException(T("Избери паралелка."));
        if (_service is null) return;
        SetBusy(true);
        try
        {
            var count = await AssignMandatorySubjectsAsync(schoolClass);
            _data = await _service.ReadAsync();
            BuildEditor(); BindRecords();
            ShowStatus($"{T("Доделени задолжителни предмети")}: {count}", false);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// The subject code prefix is the class's qualification code when it has one. Otherwise it is
    /// "O" for grades up to 9 and "G" above, so grade 5 with catalog code "MAT" gives "O-MAT". A
    /// missing subject is created first, and each returned snapshot replaces _data so later items
    /// see earlier creations. Existing class-subject links are skipped and only new links are
    /// counted, so a second run on a fully linked class returns 0.
    /// </summary>
    private async Task<int> AssignMandatorySubjectsAsync(Almanac_Class schoolClass)
    {
        if (_service is null || _data is null) return 0;
        var curriculum = SchoolCatalogService.RequiredSubjects(schoolClass.Qualification_Code, schoolClass.Grade_Level);
        var prefix = !string.IsNullOrWhiteSpace(schoolClass.Qualification_Code)
            ? schoolClass.Qualification_Code
            : schoolClass.Grade_Level <= 9 ? "O" : "G";
        var assigned = 0;
        foreach (var item in curriculum)
        {
            var code = prefix + "-" + item.Code;
            var subject = _data.Subjects.FirstOrDefault(existing => string.Equals(existing.Code, code, StringComparison.OrdinalIgnoreCase));
            if (subject is null)
            {
                var data = await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "save_subject", Code = code, Title = item.Title });
                _data = data;
                subject = _data.Subjects.FirstOrDefault(existing => string.Equals(existing.Code, code, StringComparison.OrdinalIgnoreCase));
            }
            // The subject must be present in the snapshot returned by save_subject; otherwise the
            // loop stops here.
            if (subject is null) throw new InvalidOperationException(T("Предметот не може да се креира") + ": " + item.Title);
            if (_data.Class_Subjects.Any(link => link.Class_ID == schoolClass.ID && link.Subject_ID == subject.ID)) continue;
            var saveData = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "assign_subject",
                Class_ID = schoolClass.ID,
                Subject_ID = subject.ID,
                Weekly_Hours = item.Hours > 0 ? item.Hours : null
            });
            _data = saveData;
            assigned++;
        }
        return assigned;
    }

    /// <summary>
    /// StudentEnrollmentRecovery.Key derives the recovery key from the user, the company and the
    /// entered values. ReadEnrollmentAsync is checked first: if a continuation is already stored
    /// under that key, the student save is skipped and only the pending enrollment is finished.
    /// </summary>
    private async Task SaveStudentAsync()
    {
        Require(Value("first"), T("Внесете име на ученикот.")); Require(Value("last"), T("Внесете презиме на ученикот."));
        if (_service is null) return;
        var selected = Selected<Almanac_Student>();
        var schoolClass = Choice<Almanac_Class>("class");
        // A chosen class must belong to a positive academic year ID, because that ID is sent with
        // the enrollment.
        if (schoolClass is not null && schoolClass.Academic_Year_ID <= 0) throw new InvalidOperationException(T("Изберете паралелка со валидна учебна година."));
        var recoveryKey = StudentEnrollmentRecovery.Key(_recoveryUsername, _recoveryCompany, new
        {
            StudentId = selected?.ID, FirstName = Value("first"), MiddleName = Value("middle"), LastName = Value("last"),
            Number = Value("number"), BirthDate = DateValue("birth"), ClassId = schoolClass?.ID
        });
        SetBusy(true);
        try
        {
            var continuation = await _service.ReadEnrollmentAsync(recoveryKey);
            if (continuation is null)
            {
                var data = new Almanac_Structure_Data_In
                {
                    Action = "save_student", ID = selected?.ID, Number = Value("number"), First_Name = Value("first"),
                    Middle_Name = Value("middle"), Last_Name = Value("last"), Birth_Date = DateValue("birth")
                };
                // Without a class the student is saved directly, and a missing or non-positive
                // Saved_ID is treated as an unconfirmed save.
                if (schoolClass is null)
                {
                    var saved = await _service.SaveAsync(data);
                    if ((saved.Saved_ID ?? 0) <= 0) throw new InvalidOperationException(T("Серверот не врати потврден ID на ученикот. Освежете пред повторен обид."));
                }
                else
                {
                    // Transfer is chosen only when the selected student already has a positive
                    // class ID that differs from the chosen class, for example moving from class 4
                    // to class 7. A new student, an unassigned student or the same class gives
                    // enroll.
                    var action = selected?.Class_ID is > 0 && selected.Class_ID != schoolClass.ID
                        ? "transfer_student" : "enroll_student";
                    await _service.SaveStudentForEnrollmentAsync(data, recoveryKey, schoolClass.ID, schoolClass.Academic_Year_ID, action);
                    // After the combined save a continuation must be readable under the key. If it
                    // is not, the outcome is reported as uncertain instead of being assumed.
                    continuation = await _service.ReadEnrollmentAsync(recoveryKey)
                        ?? throw new AlmanacUncertainWriteException("Исходот од запишувањето е неизвесен. Отворете „Незавршени барања“. Освежување само по себе не докажува дали запишувањето завршило.");
                }
            }
            // The write-recovery scope is built from the username and the company GUID. While the
            // enrollment is still pending in that scope the code refuses to continue. The
            // enrollment is re-sent only when the fresh snapshot does not already show the student
            // in that class, so a replay does not send it twice; the continuation is then cleared.
            if (continuation is not null)
            {
                var current = await _service.ReadAsync();
                var scope = WriteRecovery.Scope(_recoveryUsername, "almanac.school.data", JObject.FromObject(new { companyGuid = _recoveryCompany }));
                if (await _service.EnrollmentPendingAsync(scope, continuation))
                    throw new AlmanacUncertainWriteException("Исходот од запишувањето е неизвесен. Отворете „Незавршени барања“. Освежување само по себе не докажува дали запишувањето завршило.");
                if (!current.Students.Any(s => s.ID == continuation.StudentId && s.Class_ID == continuation.ClassId))
                    await _service.SaveAsync(new Almanac_Structure_Data_In { Action = continuation.Action, Academic_Year_ID = (int)continuation.YearId, Class_ID = (int)continuation.ClassId, Student_ID = (int)continuation.StudentId });
                await _service.ClearEnrollmentAsync(recoveryKey, continuation);
            }
            _data = await _service.ReadAsync();
            BuildEditor(); BindRecords();
            ShowStatus(T("Ученикот е зачуван."), false);
        }
        finally { SetBusy(false); }
    }
    /// <summary>
    /// Sends the given action string with the student selected in RecordsList.
    /// </summary>
    private Task StudentActionAsync(string action)
    {
        var student = Selected<Almanac_Student>() ?? throw new InvalidOperationException(T("Избери ученик."));
        return SaveAsync(new Almanac_Structure_Data_In { Action = action, Student_ID = student.ID });
    }
    /// <summary>
    /// The ID comes from the staff record selected in RecordsList: a selected record is updated,
    /// and with none selected the ID is null. Role_Title is the joined list of checked positions.
    /// </summary>
    private Task SaveStaffAsync()
    {
        Require(Value("first"), T("Внесете име на вработениот.")); Require(Value("last"), T("Внесете презиме на вработениот."));
        return SaveAsync(new Almanac_Structure_Data_In { Action = "save_staff", ID = Selected<Almanac_Staff>()?.ID, Number = Value("number"), First_Name = Value("first"), Last_Name = Value("last"), Role_Title = Value("role") });
    }
    private Task ArchiveStaffAsync()
    {
        var staff = Selected<Almanac_Staff>() ?? throw new InvalidOperationException(T("Избери вработен."));
        return SaveAsync(new Almanac_Structure_Data_In { Action = "archive_staff", Staff_ID = staff.ID });
    }
    /// <summary>
    /// Runs in two service calls: the guardian is saved first, and only a positive Saved_ID from
    /// that save is used to link it to the student as primary contact.
    /// </summary>
    private async Task SaveGuardianAsync()
    {
        Require(Value("first"), T("Внесете име на родителот.")); Require(Value("last"), T("Внесете презиме на родителот.")); var student = Choice<Almanac_Student>("student") ?? throw new InvalidOperationException(T("Избери ученик."));
        if (_service is null) return;
        SetBusy(true);
        try
        {
            var saveData = await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "save_guardian", First_Name = Value("first"), Last_Name = Value("last"), Email = Value("email"), Phone = Value("phone") });
            if (saveData.Saved_ID is not > 0) throw new InvalidOperationException(T("Родителот не е зачуван."));
            await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "link_guardian", Student_ID = student.ID, Guardian_ID = saveData.Saved_ID, Relationship = Value("relationship"), Primary_Contact = true });
            _data = await _service.ReadAsync(); BuildEditor(); BindRecords();
            ShowStatus(T("Родителот е зачуван и поврзан."), false);
        }
        finally { SetBusy(false); }
    }
    /// <summary>
    /// Hours are optional. Blank sends null, while non-blank text must parse through
    /// AlmanacValues.TryInputDecimal and be greater than zero.
    /// </summary>
    private Task AssignSubjectAsync()
    {
        var schoolClass = Choice<Almanac_Class>("class") ?? throw new InvalidOperationException(T("Избери паралелка."));
        var subject = Choice<Almanac_Subject>("subject") ?? throw new InvalidOperationException(T("Избери предмет."));
        var teacher = Choice<Almanac_Staff>("teacher");
        decimal? hours = null; if (!string.IsNullOrWhiteSpace(Value("hours")))
        {
            if (!AlmanacValues.TryInputDecimal(Value("hours"), out var parsedHours) || parsedHours <= 0) throw new InvalidOperationException(T("Внесете исправен број на часови.")); hours = parsedHours;
        }
        return SaveAsync(new Almanac_Structure_Data_In { Action = "assign_subject", Class_ID = schoolClass.ID, Subject_ID = subject.ID, Staff_ID = teacher?.ID, Weekly_Hours = hours });
    }

    /// <summary>
    /// The picker is opened with the owner window handle, and cancelling returns without change.
    /// The file is read before the busy state is set. Rows missing a first or last name are skipped
    /// and not counted. Each row is a separate service call, so if a row fails, the rows before it
    /// stay saved.
    /// </summary>
    private async Task ImportCsvAsync(bool students)
    {
        if (_service is null || _data is null) return;
        var picker = new Windows.Storage.Pickers.FileOpenPicker();
        picker.FileTypeFilter.Add(".csv"); WinRT.Interop.InitializeWithWindow.Initialize(picker, _ownerHwnd);
        var file = await picker.PickSingleFileAsync(); if (file is null) return;
        var rows = SchoolCsvService.Read(file.Path);
        SetBusy(true);
        try
        {
            var count = 0;
            foreach (var row in rows)
            {
                var first = SchoolCsvService.Get(row, "first_name"); var last = SchoolCsvService.Get(row, "last_name");
                if (string.IsNullOrWhiteSpace(first) || string.IsNullOrWhiteSpace(last)) continue;
                if (students)
                {
                    var birthDate = SchoolCsvService.Get(row, "birth_date");
                    // A non-empty birth date is parsed in the current language and rewritten in
                    // wire format. An unparseable date throws and stops the import at that row.
                    if (birthDate != "")
                    {
                        if (!AlmanacValues.TryInputDate(birthDate, _language, out var dateValue))
                            throw new AlmanacValueException(false);
                        birthDate = AlmanacValues.WireDate(dateValue);
                    }
                    var saveData = await _service.SaveAsync(new Almanac_Structure_Data_In
                    {
                        Action = "save_student", Number = SchoolCsvService.Get(row, "number"), First_Name = first,
                        Middle_Name = SchoolCsvService.Get(row, "middle_name"), Last_Name = last,
                        Birth_Date = birthDate,
                        Gender = SchoolCsvService.Get(row, "gender"), Email = SchoolCsvService.Get(row, "email"),
                        Phone = SchoolCsvService.Get(row, "phone"), Address = SchoolCsvService.Get(row, "address"), City = SchoolCsvService.Get(row, "city")
                    });
                    var schoolClass = ResolveCsvClass(row);
                    // Enrollment happens only when the row resolves to a class and the save
                    // returned a positive ID. The row still counts as imported when the enrollment
                    // is skipped.
                    if (schoolClass is not null && saveData.Saved_ID is > 0)
                        await _service.SaveAsync(new Almanac_Structure_Data_In { Action = "enroll_student", Academic_Year_ID = schoolClass.Academic_Year_ID, Class_ID = schoolClass.ID, Student_ID = saveData.Saved_ID });
                }
                else
                {
                    await _service.SaveAsync(new Almanac_Structure_Data_In
                    {
                        Action = "save_staff", Number = SchoolCsvService.Get(row, "number"), First_Name = first, Last_Name = last,
                        Role_Title = SchoolCsvService.Get(row, "role_title"), Email = SchoolCsvService.Get(row, "email"), Phone = SchoolCsvService.Get(row, "phone")
                    });
                }
                count++;
            }
            _data = await _service.ReadAsync();
            BuildEditor(); BindRecords();
            ShowStatus($"{T(students ? "Импортирани ученици" : "Импортирани вработени")}: {count}", false);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Tries class_id as an integer first. If it does not parse or matches no class, it falls back
    /// to class_name, compared case-insensitively; a row with class_id "12" but no class 12 is
    /// matched by name.
    /// </summary>
    private Almanac_Class? ResolveCsvClass(IReadOnlyDictionary<string, string> row)
    {
        if (_data is null) return null;
        if (int.TryParse(SchoolCsvService.Get(row, "class_id"), out var id))
        {
            var result = _data.Classes.FirstOrDefault(item => item.ID == id);
            if (result is not null) return result;
        }
        var name = SchoolCsvService.Get(row, "class_name");
        return _data.Classes.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>
    /// The export permission is checked before the audit starts and again after the save dialog
    /// returns. Cancelling the dialog cancels the audit, a completed write completes it, and await
    /// using disposes it in every case. The student columns reuse the import header names and add
    /// class_id and class_name, which ResolveCsvClass reads back on import.
    /// </summary>
    private async Task ExportCsvAsync(bool students)
    {
        _service!.RequireExport();
        await using var audit = await _service.BeginAuditAsync("export");
        if (_data is null) return;
        var picker = new Windows.Storage.Pickers.FileSavePicker { SuggestedFileName = students ? "almanac-students" : "almanac-staff" };
        picker.FileTypeChoices.Add("CSV", new List<string> { ".csv" });
        WinRT.Interop.InitializeWithWindow.Initialize(picker, _ownerHwnd);
        var file = await picker.PickSaveFileAsync();
        if (file is null)
        {
            await audit.CancelAsync();
            return;
        }
        _service.RequireExport();
        if (students)
        {
            SchoolCsvService.Write(file.Path, new[] { "number", "first_name", "middle_name", "last_name", "birth_date", "gender", "email", "phone", "address", "city", "class_id", "class_name" }, _data.Students.Select(item => new[] { item.Number, item.First_Name, item.Middle_Name, item.Last_Name, item.Birth_Date, item.Gender, item.Email, item.Phone, item.Address, item.City, item.Class_ID?.ToString(CultureInfo.InvariantCulture), item.Class_Name }));
            ShowStatus($"{T("Експортирани ученици")}: {_data.Students.Count}", false);
        }
        else
        {
            SchoolCsvService.Write(file.Path, new[] { "number", "first_name", "last_name", "role_title", "email", "phone" }, _data.Staff.Select(item => new[] { item.Number, item.First_Name, item.Last_Name, item.Role_Title, item.Email, item.Phone }));
            ShowStatus($"{T("Експортирани вработени")}: {_data.Staff.Count}", false);
        }
        await audit.CompleteAsync();
    }

    /// <summary>
    /// Returns null when nothing is selected or when the selected row's Value is of another type.
    /// </summary>
    private T? Selected<T>() where T : class => (RecordsList.SelectedItem as RecordRow)?.Value as T;

    /// <summary>
    /// For staff, the positions are rebuilt with none checked. Text boxes and date pickers are
    /// emptied, while combo boxes and check boxes keep their current state.
    /// </summary>
    private void ClearEditor()
    {
        if (_moduleKey == "staff") AddPositions();
        RecordsList.SelectedItem = null;
        foreach (var control in _fields.Values)
        {
            switch (control)
            {
                case TextBox box: box.Text = string.Empty; break;
                case CalendarDatePicker picker: picker.Date = null; break;
            }
        }
    }

    /// <summary>
    /// Column headers and binding paths are pipe-separated strings for RecordsList.Configure. The
    /// paths bind against RecordRow, hence the "Value." prefix. The teaching module's first column
    /// binds to ClassLabel, which is filled by looking up the class name from Class_ID.
    /// </summary>
    private void BindRecords()
    {
        var (columns, paths) = _moduleKey switch
        {
            "academic_years" => ("Учебна година|Почеток|Крај|Активна", "Value.Name|Value.Start_Date|Value.End_Date|Value.Is_Current"),
            "terms" => ("Учебна година|Период|Почеток|Крај", "Value.Academic_Year|Value.Name|Value.Start_Date|Value.End_Date"),
            "classes" => ("Паралелка|Учебна година|Ученици", "Value.Name|Value.Academic_Year|Value.Student_Count"),
            "subjects" => ("Шифра|Предмет", "Value.Code|Value.Title"),
            "students" => ("Број|Ученик|Паралелка", "Value.Number|Value.Display_Name|Value.Class_Name"),
            "staff" => ("Број|Вработен|Позиција", "Value.Number|Value.Display_Name|Value.Role_Title"),
            "guardians" => ("Ученик|Родител|Сродство", "Value.Student_Name|Value.Guardian_Name|Value.Relationship"),
            "teaching" => ("Паралелка|Предмет|Наставник|Часови неделно", "ClassLabel|Value.Subject_Title|Value.Teacher_Name|Value.Weekly_Hours"),
            _ => ("Запис", "Label")
        };
        RecordsList.Configure(columns, paths);
        // The list heading follows the selected module's label, or stays empty when no module is
        // selected.
        ListHeadingText.Text = (ModulesList.SelectedItem as ModuleEntry)?.Label ?? string.Empty;
        if (_data is null) { RecordsList.ItemsSource = null; return; }
        IEnumerable<RecordRow> rows = _moduleKey switch
        {
            "academic_years" => _data.Academic_Years.Select(item => new RecordRow(item, $"{item.Name} · {item.Start_Date} – {item.End_Date}" + (item.Is_Current ? " · " + T("Активна") : ""))),
            "terms" => _data.Academic_Terms.Select(item => new RecordRow(item, $"{item.Academic_Year} · {item.Name} · {item.Start_Date} – {item.End_Date}")),
            "classes" => _data.Classes.Select(item => new RecordRow(item, $"{item.Name} · {item.Academic_Year} · {item.Student_Count} {T("ученици")}")),
            "subjects" => _data.Subjects.Select(item => new RecordRow(item, item.Code + " · " + item.Title)),
            "students" => _data.Students.Select(item => new RecordRow(item, $"{item.Number} · {item.Display_Name} · {item.Class_Name}")),
            "staff" => _data.Staff.Select(item => new RecordRow(item, $"{item.Number} · {item.Display_Name} · {item.Role_Title}")),
            "guardians" => _data.Student_Guardians.Select(item => new RecordRow(item, $"{item.Student_Name} · {item.Guardian_Name} · {item.Relationship}")),
            "teaching" => _data.Class_Subjects.Select(item => new RecordRow(item, $"{_data.Classes.FirstOrDefault(c => c.ID == item.Class_ID)?.Name} · {item.Subject_Title} · {item.Teacher_Name} · {item.Weekly_Hours}", _data.Classes.FirstOrDefault(c => c.ID == item.Class_ID)?.Name ?? "")),
            _ => Array.Empty<RecordRow>()
        };
        RecordsList.ItemsSource = rows.ToList();
    }

    /// <summary>
    /// Selecting a record expands the editor and, for students, staff and classes, copies its
    /// values into the fields. Other record types only expand the editor. For a class, the
    /// qualification list is reloaded for the selected sector before the saved qualification is
    /// looked up in it.
    /// </summary>
    private void RecordsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (RecordsList.SelectedItem is not RecordRow row) return;
        RecordEditor.IsExpanded = true;
        switch (row.Value)
        {
            case Almanac_Student student:
                SetText("number", student.Number); SetText("first", student.First_Name); SetText("middle", student.Middle_Name); SetText("last", student.Last_Name); SetDate("birth", student.Birth_Date); SetChoice("class", student.Class_ID); break;
            case Almanac_Staff staff:
                SetText("number", staff.Number); SetText("first", staff.First_Name); SetText("last", staff.Last_Name);
                AddPositions(staff.Role_Title); break;
            case Almanac_Class schoolClass:
                SetChoice("year", schoolClass.Academic_Year_ID); SetText("grade", schoolClass.Grade_Level.ToString()); SetText("section", schoolClass.Section);
                if (_fields.TryGetValue("sector", out var sectorControl) && sectorControl is ComboBox sectorBox)
                    sectorBox.SelectedItem = sectorBox.Items.Cast<object>().OfType<CatalogSector>().FirstOrDefault(item => item.Code == schoolClass.Sector_Code);
                RefreshQualifications();
                if (_fields.TryGetValue("qualification", out var qualificationControl) && qualificationControl is ComboBox qualificationBox)
                    qualificationBox.SelectedItem = qualificationBox.Items.Cast<object>().OfType<CatalogQualification>().FirstOrDefault(item => item.Code == schoolClass.Qualification_Code);
                SetChoice("teacher", schoolClass.Homeroom_Staff_ID); break;
        }
    }

    /// <summary>
    /// A key the current editor lacks is ignored, and a null value becomes an empty string.
    /// </summary>
    private void SetText(string key, string value)
    {
        if (_fields.TryGetValue(key, out var control) && control is TextBox box) box.Text = value ?? string.Empty;
    }
    /// <summary>
    /// AlmanacValues.PickerDate converts the stored date text into the picker's date value.
    /// </summary>
    private void SetDate(string key, string? value)
    {
        if (_fields.TryGetValue(key, out var control) && control is CalendarDatePicker picker) picker.Date = AlmanacValues.PickerDate(value);
    }
    /// <summary>
    /// Matches by ID only against academic years, classes and staff. A null ID leaves the current
    /// selection alone, and an ID with no match clears it.
    /// </summary>
    private void SetChoice(string key, int? id)
    {
        if (!_fields.TryGetValue(key, out var control) || control is not ComboBox box || id is null) return;
        box.SelectedItem = box.Items.Cast<object>().FirstOrDefault(item => item is Almanac_Academic_Year year && year.ID == id || item is Almanac_Class schoolClass && schoolClass.ID == id || item is Almanac_Staff staff && staff.ID == id);
    }

    /// <summary>
    /// Each ToString returns Label, so ComboBox and list items show the label text.
    /// </summary>
    private sealed record ModuleEntry(string Key, string Label) { public override string ToString() => Label; }
    private sealed record RecordRow(object Value, string Label, string ClassLabel = "") { public override string ToString() => Label; }
    private sealed record CatalogOption(string Key, string Label) { public override string ToString() => Label; }
}
