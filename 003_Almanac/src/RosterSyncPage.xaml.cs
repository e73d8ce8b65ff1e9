/*
 * Drives a one-way import of a OneRoster CSV folder into the school structure service, for school
 * administrators only. The service reads the school data; the folder picker loads a package and
 * previews its counts and errors. Sync then writes records in a fixed order: academic year,
 * classes, users, and finally enrollments. Each written record gets a provider mapping, so later
 * runs can tell updates from creations and enrollments can resolve their class and student. Every
 * run ends by saving a job row with its counts, which the history list displays newest first.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using WinRT.Interop;

namespace Almanac;

public sealed partial class RosterSyncPage : Page
{
    /// <summary>
    /// Provider tag on every mapping and job row this page writes; Mappings() also filters on it,
    /// so rows from other providers are never matched.
    /// </summary>
    private const string ProviderCode = "oneroster_csv";

    private SchoolStructureService? _service;
    /// <summary>
    /// Latest snapshot from the service, replaced after each read or save that returns data;
    /// BindJobs and Mappings() both read from it.
    /// </summary>
    private root.Almanac_Structure_Data_Out? _data;
    /// <summary>
    /// Set only by a successful folder load and cleared when a load throws; Sync refuses to run
    /// while it is null or has errors.
    /// </summary>
    private OneRosterPackage? _package;
    private LanguageX _language;
    private nint _ownerHwnd;
    /// <summary>
    /// Shared by LoadAsync and Sync_Click so that a refresh and a sync never overlap; SetBusy also
    /// disables the buttons.
    /// </summary>
    private bool _busy;

    public RosterSyncPage()
    {
        InitializeComponent();
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);

        // A missing or wrong parameter, or a non-administrator role, leaves _service null, so
        // every later load and sync returns at once.
        if (e.Parameter is not SchoolModuleNavigation service || !SchoolModuleAccess.IsAdministrator(service.School.Role))
        {
            return;
        }

        _service = new SchoolStructureService(service.User, service.School);
        _ownerHwnd = service.OwnerHwnd;
        ApplyLanguage(service.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // Only LanguageX.Arapski flips the layout to right-to-left; every other language uses
        // left-to-right.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("SIS синхронизација");
        RefreshButton.Content = T("Освежи");
        FolderBox.Header = T("OneRoster CSV папка");
        SelectFolderButton.Content = T("Избери папка");
        SyncButton.Content = T("Синхронизирај");
        LogHeading.Text = T("Дневник");
        JobsHeading.Text = T("Историја на синхронизација");
    }

    private string T(string text) => KindergartenService.Translate(text, _language);

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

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
            BindJobs();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception ex)
        {
            // Every caught exception first goes through ClearSelection on this page, and only then
            // is its message shown.
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void BindJobs()
    {
        // If _data is null the list gets a null source. Otherwise the rows are sorted by
        // descending ID, so the newest job comes first.
        JobsList.ItemsSource = _data?.Roster_Sync_Jobs
            .OrderByDescending(static item => item.ID)
            .Select(item => new TableRow(new[]
            {
                item.Created_At ?? string.Empty,
                item.Provider ?? string.Empty,
                item.Status ?? string.Empty,
                $"{T("Прочитани")}: {item.Records_Read}",
                $"{T("Креирани")}: {item.Records_Created}",
                $"{T("Ажурирани")}: {item.Records_Updated}",
                $"{T("Грешки")}: {item.Records_Failed}",
                item.Error_Summary ?? string.Empty,
            }))
            .ToList();
    }

    private async void SelectFolder_Click(object sender, RoutedEventArgs e)
    {
        var picker = new Windows.Storage.Pickers.FolderPicker { FileTypeFilter = { "*" } };
        // Desktop WinUI pickers must be tied to an owner window handle before they are shown, or
        // the call fails.
        InitializeWithWindow.Initialize(picker, _ownerHwnd);
        Windows.Storage.StorageFolder? folder = await picker.PickSingleFolderAsync();
        if (folder is null)
        {
            return;
        }

        try
        {
            _package = OneRosterPackage.Load(folder.Path);
            FolderBox.Text = folder.Path;
            CountsText.Text = $"{T("Корисници")}: {_package.Users.Count} · {T("Паралелки")}: {_package.Classes.Count} · {T("Запишувања")}: {_package.Enrollments.Count} · {T("Грешки")}: {_package.Errors.Count}";
            LogBox.Text = string.Join(Environment.NewLine, _package.SummaryLines());
            // A package that parsed but has errors is still kept and previewed; Sync_Click refuses
            // it until a clean folder is loaded.
            ShowStatus(_package.Errors.Count > 0 ? T("Пакетот содржи грешки. Провери го дневникот.") : T("OneRoster пакетот е подготвен за синхронизација."), _package.Errors.Count > 0);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            _package = null;
            ShowStatus(ex.Message, true);
        }
    }

    private async void Sync_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy)
        {
            return;
        }

        if (_package is null || _package.Errors.Count > 0)
        {
            ShowStatus(T("Прво избери валидна OneRoster папка."), true);
            return;
        }

        SetBusy(true);
        // Read counts users, classes and enrollments only. A newly created academic year raises
        // created but is not part of read.
        int read = _package.Users.Count + _package.Classes.Count + _package.Enrollments.Count, created = 0, updated = 0, failed = 0;
        var messages = new List<string>();
        try
        {
            var data = await _service.ReadAsync();
            _data = data;
            var mappings = Mappings();
            // Taken before EnsureAcademicYearAsync, because that call returns an existing year
            // when there is one, and only a new year should count as created.
            bool hasAcademicYear = data.Academic_Years.Count > 0;
            var year = await EnsureAcademicYearAsync();
            if (!hasAcademicYear)
            {
                created++;
            }

            // Classes come before users and enrollments, because enrollments later need class
            // mappings written in this same run.
            foreach (var source in _package.Classes)
            {
                try
                {
                    string key = MapKey("class", source.SourceId);
                    bool existed = mappings.ContainsKey(key);
                    // ClassCode is used as the section, falling back to Title when it is blank,
                    // e.g. code "" with title "7B" gives section "7B".
                    string section = string.IsNullOrWhiteSpace(source.ClassCode) ? source.Title : source.ClassCode;
                    int grade = ParseGrade(source.Grade);
                    // A mapping whose local ID no longer matches any class row throws, and that
                    // class is counted as failed instead of being saved.
                    if (existed && data.Classes.All(item => item.ID != mappings[key].Local_ID))
                    {
                        throw new InvalidDataException("Class mapping points to a missing row: " + source.SourceId);
                    }

                    var saved = await _service.SaveAsync(new root.Almanac_Structure_Data_In
                    {
                        Action = "save_class",
                        Academic_Year_ID = year.ID,
                        Grade_Level = grade,
                        Section = section,
                        Name = source.Title,
                    });
                    // The saved ID is found again in the response by year, grade and section
                    // (case-insensitive). If nothing matches, ID 0 makes SaveMappingAsync throw,
                    // and the class counts as failed.
                    int localId = saved.Classes.FirstOrDefault(item => item.Academic_Year_ID == year.ID && item.Grade_Level == grade && string.Equals(item.Section, section, StringComparison.OrdinalIgnoreCase))?.ID ?? 0;
                    await SaveMappingAsync("class", source.SourceId, localId);
                    // Updated versus created depends only on whether a mapping existed before this
                    // run.
                    if (existed) updated++; else created++;
                }
                catch (Exception ex)
                {
                    EditConflictPresentation.ClearSelection(this, ex);
                    failed++;
                    messages.Add("class " + source.SourceId + ": " + ex.Message);
                }
            }

            foreach (OneRosterUser source in _package.Users)
            {
                try
                {
                    // Teachers are mapped as "staff" and everyone else as "student". Enrollments
                    // look up only student mappings, so an enrollment whose user was mapped as
                    // staff fails with "Student mapping is missing".
                    string type = source.IsTeacher ? "staff" : "student";
                    string key = MapKey(type, source.SourceId);
                    bool existed = mappings.ContainsKey(key);
                    string number = string.IsNullOrWhiteSpace(source.Identifier) ? source.SourceId : source.Identifier;
                    if (existed)
                    {
                        bool missing = source.IsTeacher
                            ? data.Staff.All(item => item.ID != mappings[key].Local_ID)
                            : data.Students.All(item => item.ID != mappings[key].Local_ID);
                        if (missing)
                        {
                            throw new InvalidDataException("User mapping points to a missing row: " + source.SourceId);
                        }
                    }

                    var saved = await _service.SaveAsync(new root.Almanac_Structure_Data_In
                    {
                        Action = source.IsTeacher ? "save_staff" : "save_student",
                        Number = number,
                        First_Name = source.GivenName,
                        Last_Name = source.FamilyName,
                        Email = source.Email,
                        Role_Title = source.IsTeacher ? "teacher" : null,
                    });
                    // The local row is found again by Number, case-insensitive, the same value
                    // sent in the save; no match gives 0 and a failed record.
                    int localId = source.IsTeacher
                        ? saved.Staff.FirstOrDefault(item => string.Equals(item.Number, number, StringComparison.OrdinalIgnoreCase))?.ID ?? 0
                        : saved.Students.FirstOrDefault(item => string.Equals(item.Number, number, StringComparison.OrdinalIgnoreCase))?.ID ?? 0;
                    await SaveMappingAsync(type, source.SourceId, localId);
                    if (existed) updated++; else created++;
                }
                catch (Exception ex)
                {
                    EditConflictPresentation.ClearSelection(this, ex);
                    failed++;
                    messages.Add("user " + source.SourceId + ": " + ex.Message);
                }
            }

            // Read again so that Mappings() includes the class and student mappings saved above;
            // otherwise new enrollments could not resolve them.
            data = await _service.ReadAsync();
            _data = data;
            mappings = Mappings();
            foreach (OneRosterEnrollment source in _package.Enrollments)
            {
                try
                {
                    if (!mappings.TryGetValue(MapKey("student", source.UserSourceId), out var studentMap)) throw new InvalidDataException("Student mapping is missing");
                    if (!mappings.TryGetValue(MapKey("class", source.ClassSourceId), out var classMap)) throw new InvalidDataException("Class mapping is missing");
                    bool existed = mappings.ContainsKey(MapKey("enrollment", source.SourceId));
                    var saved = await _service.SaveAsync(new root.Almanac_Structure_Data_In
                    {
                        Action = "enroll_student",
                        Academic_Year_ID = year.ID,
                        Class_ID = checked((int)classMap.Local_ID),
                        Student_ID = checked((int)studentMap.Local_ID),
                    });
                    int localId = saved.Enrollments.FirstOrDefault(item => item.Academic_Year_ID == year.ID && item.Student_ID == studentMap.Local_ID && item.Class_ID == classMap.Local_ID)?.ID ?? 0;
                    await SaveMappingAsync("enrollment", source.SourceId, localId);
                    if (existed) updated++; else created++;
                }
                catch (Exception ex)
                {
                    EditConflictPresentation.ClearSelection(this, ex);
                    failed++;
                    messages.Add("enrollment " + source.SourceId + ": " + ex.Message);
                }
            }
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            failed++;
            messages.Add(ex.Message);
        }

        // For example, failed 0 gives "completed"; failed 2 with 5 created or updated gives
        // "completed_with_errors"; failed 3 with none gives "failed".
        string status = failed == 0 ? "completed" : created + updated > 0 ? "completed_with_errors" : "failed";
        try
        {
            var refreshed = await _service.SaveAsync(new root.Almanac_Structure_Data_In
            {
                Action = "save_roster_job",
                Provider = ProviderCode,
                Status = status,
                Records_Read = read,
                Records_Created = created,
                Records_Updated = updated,
                Records_Failed = failed,
                Error_Summary = string.Join(" | ", messages.Take(20)),
            });
            _data = refreshed;
            BindJobs();
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            // A failed job save does not change the counts. Its message is only added to the log.
            messages.Add(ex.Message);
        }
        CountsText.Text = $"{T("Прочитани")}: {read} · {T("Креирани")}: {created} · {T("Ажурирани")}: {updated} · {T("Грешки")}: {failed}";
        LogBox.Text += Environment.NewLine + string.Join(Environment.NewLine, messages);
        ShowStatus(failed == 0 ? T("Синхронизацијата е завршена.") : $"{T("Синхронизацијата заврши со грешки")}: {failed}.", failed > 0);
        SetBusy(false);
    }

    /// <summary>
    /// Keys are built with MapKey and compared case-insensitively. When several mappings share a
    /// key, the one with the highest ID wins. A null _data gives an empty dictionary.
    /// </summary>
    private Dictionary<string, root.Almanac_Roster_Mapping> Mappings() => _data?.Roster_Mappings
        .Where(item => item.Provider == ProviderCode)
        .GroupBy(item => MapKey(item.Entity_Type, item.External_ID), StringComparer.OrdinalIgnoreCase)
        .ToDictionary(group => group.Key, group => group.OrderByDescending(item => item.ID).First(), StringComparer.OrdinalIgnoreCase)
        ?? new Dictionary<string, root.Almanac_Roster_Mapping>(StringComparer.OrdinalIgnoreCase);

    private async Task<root.Almanac_Academic_Year> EnsureAcademicYearAsync()
    {
        if (_service is null || _data is null || _package is null) throw new InvalidOperationException("Roster not initialized");
        // The year with the latest Start_Date is reused. A new year is created only when none
        // exist.
        var existing = _data.Academic_Years.OrderByDescending(static item => item.Start_Date).FirstOrDefault();
        if (existing is not null)
        {
            return existing;
        }

        var session = _package.AcademicSessions.FirstOrDefault();
        // Without a session, the year runs from 1 September of the current year to 31 August of
        // the next. For a current year of 2024, the title becomes "2024/25".
        var start = session?.StartDate ?? new DateTime(AlmanacValues.TodayDateTime.Year, 9, 1);
        var end = session?.EndDate ?? new DateTime(AlmanacValues.TodayDateTime.Year + 1, 8, 31);
        string title = string.IsNullOrWhiteSpace(session?.Title) ? $"{start:yyyy}/{end:yy}" : session!.Title;
        var saved = await _service.SaveAsync(new root.Almanac_Structure_Data_In
        {
            Action = "save_year",
            Name = title,
            Start_Date = start.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            End_Date = end.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
        });
        // The saved year is found by exact name. If two years share that name, the first one in
        // the response is used.
        var year = saved.Academic_Years.FirstOrDefault(item => item.Name == title) ?? throw new InvalidDataException("Saved academic year is missing from response");
        if (session is not null) await SaveMappingAsync("academic_year", session.SourceId, year.ID);
        return year;
    }

    private async Task SaveMappingAsync(string entity, string external, int localId)
    {
        // A local ID of zero or below means the saved row could not be found, so it throws;
        // callers count this as a failed record.
        if (_service is null || localId <= 0) throw new InvalidDataException("Missing local ID for " + entity + "/" + external);
        await _service.SaveAsync(new root.Almanac_Structure_Data_In
        {
            Action = "save_roster_mapping",
            Provider = ProviderCode,
            Entity_Type = entity,
            External_ID = external,
            Local_ID = localId,
            Status = "active",
        });
    }

    /// <summary>
    /// Entity and external ID joined with "|", e.g. MapKey("class", "c1") gives "class|c1".
    /// </summary>
    private static string MapKey(string entity, string external) => entity + "|" + external;
    /// <summary>
    /// Keeps only the digits and parses them, then clamps to 1–13. For example, "Grade 05" gives 5,
    /// "99" gives 13, and "KG", or a digit run too long for an int, gives 1.
    /// </summary>
    private static int ParseGrade(string value) => Math.Clamp(int.TryParse(new string((value ?? string.Empty).Where(char.IsDigit).ToArray()), out int grade) ? grade : 1, 1, 13);
    private void SetBusy(bool busy) { _busy = busy; RefreshButton.IsEnabled = SelectFolderButton.IsEnabled = SyncButton.IsEnabled = !busy; LoadingRing.IsActive = busy; LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed; }
    private void ShowStatus(string message, bool error) { message = KindergartenService.Translate(message, _language); Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success; Status.Message = KindergartenService.Translate(message, _language); Status.IsOpen = true; }
}
