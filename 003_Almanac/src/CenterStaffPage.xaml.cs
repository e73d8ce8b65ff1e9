/*
 * Shows an education-center teacher their assigned classes for a chosen date, with booked
 * children, attendance and progress notes, and opens editors and dialogs for changes. Load fetches
 * the profile and the day's data through CenterStaffService, and Render turns that JSON into one
 * card per class. Four flags coordinate everything: _active (between navigation in and out), _busy
 * (while loading or saving), _editorOpen (while any dialog is up) and the _epoch counter, which
 * marks in-flight loads as stale. Every dialog opener checks these flags, disables the date and
 * refresh controls, and in its finally block clears _editorOpen before calling Load again.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

public sealed partial class CenterStaffPage : Page
{
    /// <summary>
    /// Kept only while the activities dialog is open, so OnNavigatedFrom can invalidate it if the
    /// page is left mid-dialog.
    /// </summary>
    private CenterActivitiesDialog? _activities;

    /// <summary>
    /// Opens the activities dialog for one class on the picker's date and reloads the page once it
    /// closes; it does nothing while loading, while another editor is open, or when the page is
    /// inactive.
    /// </summary>
    private async Task OpenActivities(JObject term)
    {
        if (!_active || _busy || _editorOpen || _navigation is not { } n) return;
        _editorOpen = true;
        _date.IsEnabled = false;
        _refresh.IsEnabled = false;
        var dialog = new CenterActivitiesDialog(n, _language, XamlRoot, ActualTheme, AlmanacValues.WireDate(_date.Date),
            term["id"]!.Value<long>());
        _activities = dialog;
        // _editorOpen is cleared before Load runs because Load returns immediately while it is
        // still set, which would leave the stale data on screen.
        try { await dialog.ShowAsync(); } finally { dialog.Invalidate(); _activities = null; _editorOpen = false; _date.IsEnabled = true; _refresh.IsEnabled = true; if (_active) await Load(); }
    }

    /// <summary>
    /// The bulk-attendance button starts disabled; Load enables it only when the profile advertises
    /// the bulk attendance contract.
    /// </summary>
    private readonly Microsoft.UI.Xaml.Controls.Button _bulkButton = new();
    private CenterBulkAttendanceDialog? _bulkDialog;
    private bool _bulkAvailable;

    private void ConfigureBulkButton()
    {
        // This caption uses whatever _language holds at construction, and ApplyLanguage sets it
        // again once the real language is known.
        _bulkButton.Content = T("Групно присуство");
        AutomationProperties.SetAutomationId(_bulkButton, "CenterStaffBulkAttendanceOpen");
        _bulkButton.IsEnabled = false;
        _body.Children.Add(_bulkButton);
        // Errors from opening the dialog, including whatever DesktopAccessPolicy.Require throws,
        // are shown in the page's status bar, but only while the page is still active.
        _bulkButton.Click += async (_, _) =>
        {
            try { await OpenBulkAttendance(); } catch (Exception error)
            { if (_active) { _status.Message = PortalErrorLocalization.Message(error, _language); _status.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error; _status.IsOpen = true; } }
        };
    }

    private async Task OpenBulkAttendance()
    {
        // _bulkAvailable is the flag set by the last successful Load, so the dialog cannot open
        // before the profile has been checked.
        if (_navigation is not { } n || _editorOpen || _busy || !_active || !_bulkAvailable) return;
        // The role is checked again at click time. If it is no longer Teacher, the button stays
        // disabled until a later Load re-evaluates it.
        if (n.School.Role != root.User_Role.Teacher)
        {
            _bulkAvailable = false;
            _bulkButton.IsEnabled = false;
            return;
        }
        DesktopAccessPolicy.Require(n.School.Role,
            "center_bulk_attendance");
        _editorOpen = true;
        // Visit and bulk buttons are not re-enabled in the finally block below; Load's own finally
        // block restores them from the availability flags.
        _bulkButton.IsEnabled = _visitButton.IsEnabled = _date.IsEnabled = _refresh.IsEnabled = false;
        var dialog = new CenterBulkAttendanceDialog(n, _language, XamlRoot, ActualTheme);
        _bulkDialog = dialog;
        try { await dialog.ShowAsync(); }
        finally { dialog.Invalidate(); _bulkDialog = null; _editorOpen = false; _refresh.IsEnabled = _date.IsEnabled = true; if (_active) await Load(); }
    }
    private readonly Microsoft.UI.Xaml.Controls.Button _noticeButton = new();
    private CenterNoticeDialog? _notices;

    private void ConfigureNoticeButton()
    {
        // The constructor has already added seven children, so index 2 places this button after
        // the heading and explanation and before the status bar.
        _body.Children.Insert(2, _noticeButton);
        AutomationProperties.SetAutomationId(_noticeButton, "CenterStaffNotices");
        // Unlike the other openers, this handler catches dialog errors itself and shows them in
        // the status bar. It also disables and later re-enables the notice button, because Load
        // never touches that button.
        _noticeButton.Click += async (_, _) => { if (!_active || _busy || _editorOpen || _navigation is not { } n) return; _editorOpen = true; _date.IsEnabled = false; _refresh.IsEnabled = false; _noticeButton.IsEnabled = false;
            var dialog = new CenterNoticeDialog(n, _language, XamlRoot, ActualTheme); _notices = dialog; try { try { await dialog.ShowAsync(); } catch (Exception error) { if (_active) { _status.Message = PortalErrorLocalization.Message(error, _language); _status.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error; _status.IsOpen = true; } } }
            finally { dialog.Invalidate(); _notices = null; _editorOpen = false; _date.IsEnabled = true; _refresh.IsEnabled = true; _noticeButton.IsEnabled = true; if (_active) await Load(); } };
    }

    private CenterSafetyDialog? _centerSafetyDialog;

    /// <summary>
    /// Opens the approved-contacts dialog for one child in one class. It needs _data, because the
    /// staff scope sent to the dialog comes from the loaded response.
    /// </summary>
    private async Task OpenSafety(JObject term, JObject child)
    {
        if (!_active || _busy || _editorOpen || _navigation is not { } n || _data is null) return;
        // Every value is deep-cloned, so the dialog holds its own copy even after Load replaces or
        // clears _data.
        var context = new JObject { ["date"] = AlmanacValues.WireDate(_date.Date), ["termId"] = term["id"]!.DeepClone(), ["childId"] = child["childId"]!.DeepClone(), ["staffScope"] = _data["staffScope"]!.DeepClone() };
        var dialog = new CenterSafetyDialog(n, _language, XamlRoot, ActualTheme, context); _centerSafetyDialog = dialog; _editorOpen = true; _date.IsEnabled = false; _refresh.IsEnabled = false;
        try { await dialog.ShowAsync(); } finally { dialog.Invalidate(); _centerSafetyDialog = null; _editorOpen = false; _date.IsEnabled = true; _refresh.IsEnabled = true; if (_active) await Load(); }
    }

    private CenterStaffMaterialsService? _materialService;

    /// <summary>
    /// Builds an in-place dialog for browsing a class's lessons and materials. A single content
    /// panel is rebuilt for each view (list, then lesson), and each network action goes through
    /// Run.
    /// </summary>
    private async Task OpenMaterials(JObject term)
    {
        if (!_active || _busy || _editorOpen || _navigation is not { } n) return;
        // The service is bound to this date and class id; _materialService lets OnNavigatedFrom
        // invalidate it while the dialog is open.
        var service = new CenterStaffMaterialsService(n.User, n.School, AlmanacValues.WireDate(_date.Date), term["id"]!.Value<long>());
        _materialService = service;
        var panel = new StackPanel { Spacing = 12, MinWidth = 400 };
        var error = new Microsoft.UI.Xaml.Controls.InfoBar { IsClosable = false };
        panel.Children.Add(error);
        var content = new StackPanel { Spacing = 12 };
        panel.Children.Add(content);
        var dialog = new Microsoft.UI.Xaml.Controls.ContentDialog { XamlRoot = XamlRoot, RequestedTheme = ActualTheme, Title = T("Лекции и материјали"), Content = new Microsoft.UI.Xaml.Controls.ScrollViewer { Content = panel, MaxHeight = 600 }, CloseButtonText = T("Затвори") };
        var working = false;
        // Closing is cancelled while an action runs, so the dialog cannot close while a request is
        // still in flight.
        dialog.Closing += (_, args) => { if (working) args.Cancel = true; };
        // Runs one action at a time. A second click is ignored while `working` is set. On failure,
        // the content is cleared so only the localized error remains, and the user must use Back
        // or close the dialog.
        async Task Run(Func<Task> work)
        {
            if (working || !_active) return;
            // Disabling hit testing on the content blocks every button inside it until the action
            // finishes.
            working = true; error.IsOpen = false; content.IsHitTestVisible = false;
            try { await work(); } catch (Exception exception) { content.Children.Clear(); error.Message = PortalErrorLocalization.Message(exception, _language); error.IsOpen = true; error.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error; }
            finally { working = false; content.IsHitTestVisible = true; }
        }
        // Creates a translated button with an automation id whose click goes through Run, so it
        // shares the single-action guard and error handling.
        Microsoft.UI.Xaml.Controls.Button Action(string title, string id, Func<Task> work)
        {
            var button = new Microsoft.UI.Xaml.Controls.Button { Content = T(title) };
            AutomationProperties.SetAutomationId(button, id);
            button.Click += async (_, _) => await Run(work);
            return button;
        }
        // Fetches the lesson list again each time it runs, both on first show and from the lesson
        // view's Back button.
        async Task ShowList()
        {
            var data = await service.ListAsync();
            content.Children.Clear();
            content.Children.Add(Text(term["name"]!.Value<string>()!));
            if (((JArray)data["items"]!).Count == 0) content.Children.Add(Text(T("За овој час нема доделени лекции.")));
            foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
            {
                content.Children.Add(Text(row["title"]!.Value<string>()!));
                // Each lesson button captures its own row, which LessonAsync receives to load that
                // assignment's lesson and materials.
                content.Children.Add(Action("Отвори лекција", "CenterStaffLesson-" + row["assignmentId"]!.Value<long>(), async () =>
                {
                    var data = await service.LessonAsync(row);
                    content.Children.Clear();
                    content.Children.Add(Action("Назад", "CenterStaffLessonBack", ShowList));
                    var lesson = (JObject)data["lesson"]!;
                    var title = Text(lesson["title"]!.Value<string>()!);
                    AutomationProperties.SetAutomationId(title, "CenterStaffLessonTitle");
                    content.Children.Add(title);
                    // These four optional text sections are shown only when non-empty, each
                    // prefixed by its translated label.
                    foreach (var part in new[] { ("goals", "Цели"), ("activities", "Активности"), ("teacher_notes", "Наставнички белешки"), ("assessment", "Проверка на постигнувањата") })
                    {
                        var value = lesson[part.Item1]!.Value<string>();
                        if (!string.IsNullOrEmpty(value)) content.Children.Add(Text(T(part.Item2) + ": " + value));
                    }
                    var json = lesson["document_json"]!.Value<string>();
                    // A non-empty document_json is parsed as the stored document. Otherwise a
                    // document is built from the plain content text, treating null as an empty
                    // string.
                    var document = new NativeDocumentEditor(json is { Length: > 0 } ? JObject.Parse(json) : NativeDocumentSchema.FromText(lesson["content"]!.Value<string>() ?? ""), _language, true, false)
                    { ResolveMediaAsync = async id => { try { if (!_active) throw new DesktopAccessException(); return await service.PreviewAsync(data, id); } catch { content.Children.Clear(); throw; } } };
                    content.Children.Add(document);
                    foreach (var material in ((JArray)data["materials"]!).OfType<JObject>())
                    {
                        var panel = new StackPanel { Spacing = 8 };
                        var materialTitle = Text(material["title"]!.Value<string>()!);
                        AutomationProperties.SetAutomationId(materialTitle, "CenterStaffMaterial-" + material["id"]!.Value<long>());
                        panel.Children.Add(materialTitle);
                        var body = material["content"]!.Value<string>(); if (!string.IsNullOrEmpty(body)) panel.Children.Add(Text(body));
                        // Any exception from the Uri constructor surfaces inside Run, which
                        // replaces the lesson view with the error.
                        var url = material["url"]!.Value<string>(); if (!string.IsNullOrEmpty(url)) panel.Children.Add(new Microsoft.UI.Xaml.Controls.HyperlinkButton { Content = T("Отвори HTTPS врска"), NavigateUri = new Uri(url) });
                        var id = material["attachment_id"]!.Value<string>();
                        if (!string.IsNullOrEmpty(id)) panel.Children.Add(Action("Преземи прикачена датотека", "CenterStaffMaterialDownload-" + material["id"]!.Value<long>(), async () =>
                        {
                            var name = await service.FileNameAsync(data, id);
                            // When the file name has no extension, the picker offers ".bin". For
                            // example, "notes" gets ".bin", while "plan.pdf" keeps ".pdf".
                            var extension = System.IO.Path.GetExtension(name); if (extension.Length == 0) extension = ".bin";
                            var picker = new Windows.Storage.Pickers.FileSavePicker { SuggestedFileName = name };
                            picker.FileTypeChoices.Add(T("Датотека"), new[] { extension });
                            // In a desktop WinUI app the picker must be associated with the owner
                            // window handle before it can be shown.
                            WinRT.Interop.InitializeWithWindow.Initialize(picker, n.OwnerHwnd);
                            var file = await picker.PickSaveFileAsync();
                            // A cancelled picker returns null, and then nothing is downloaded.
                            if (file is not null) await service.DownloadAsync(data, id, file.Path);
                        }));
                        content.Children.Add(panel);
                    }
                }));
            }
        }
        // The first list is loaded before the dialog appears; a load failure is shown in the
        // dialog's error bar instead of being thrown.
        try
        {
            _editorOpen = true; _date.IsEnabled = false; _refresh.IsEnabled = false;
            await Run(ShowList);
            await dialog.ShowAsync();
        }
        finally { service.Invalidate(); _materialService = null; _editorOpen = false; _date.IsEnabled = true; _refresh.IsEnabled = true; if (_active) await Load(); }
    }
    /// <summary>
    /// Lets the host refuse navigation while a load or save is running or any editor dialog is
    /// open.
    /// </summary>
    public Task<bool> CanLeaveAsync() => Task.FromResult(!_busy && !_editorOpen);

    /// <summary>
    /// _body holds the page's controls in order; _rows holds only the class cards and is cleared
    /// whenever data is reloaded or discarded.
    /// </summary>
    private readonly StackPanel _body = new() { Spacing = 14, Padding = new Thickness(28) }, _rows = new() { Spacing = 12 };
    private readonly TextBlock _heading = new() { FontSize = 26 }, _explanation = new() { TextWrapping = TextWrapping.Wrap };
    private readonly CalendarDatePicker _date = new() { Date = AlmanacValues.TodayForPicker };
    private readonly Microsoft.UI.Xaml.Controls.Button _refresh = new();
    private readonly Microsoft.UI.Xaml.Controls.InfoBar _status = new() { IsClosable = true };
    private readonly Microsoft.UI.Xaml.Controls.ProgressRing _loading = new();
    private SchoolModuleNavigation? _navigation;
    private CenterStaffService? _service;
    private LanguageX _language;
    private JObject? _data;
    /// <summary>
    /// Incremented by each Load and by leaving the page. A load whose captured value no longer
    /// matches discards its results.
    /// </summary>
    private int _epoch;
    /// <summary>
    /// True during Load and during a save in Edit. Dialog openers, edit buttons and Load itself all
    /// refuse to start while it is set.
    /// </summary>
    private bool _busy;
    private bool _active;
    private bool _editorOpen;
    private CenterSessionDialog? _sessionDialog;
    private CenterVisitsDialog? _visitDialog;
    private readonly Microsoft.UI.Xaml.Controls.Button _visitButton = new();
    private bool _visitsAvailable;
    /// <summary>
    /// The Configure calls must run after the seven base children are added: the notice button is
    /// inserted at index 2, while the visit and bulk buttons are appended after the rows.
    /// </summary>
    public CenterStaffPage()
    {
        InitializeComponent();
        Content = new Microsoft.UI.Xaml.Controls.ScrollViewer { Content = _body };
        AutomationProperties.SetAutomationId(_date, "CenterStaffDate"); AutomationProperties.SetAutomationId(_refresh, "CenterStaffRefresh");
        _body.Children.Add(_heading); _body.Children.Add(_explanation); _body.Children.Add(_status); _body.Children.Add(_date); _body.Children.Add(_refresh); _body.Children.Add(_loading); _body.Children.Add(_rows);
        ConfigureNoticeButton();
        ConfigureVisitButton();
        ConfigureBulkButton();
        _refresh.Click += async (_, _) => await Load();
        // Date changes reload only after OnNavigatedTo has activated the page.
        _date.DateChanged += async (_, _) => { if (_active) await Load(); };
    }
    /// <summary>
    /// Every user-visible string is translated through KindergartenService with the current
    /// language.
    /// </summary>
    private string T(string s) => KindergartenService.Translate(s, _language);
    public void ApplyLanguage(LanguageX language)
    {
        // Arabic is written right to left, and the whole page layout follows that.
        _language = language; FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        // Render is called at the end so the card texts, which also go through T, switch language
        // too.
        _heading.Text = T("Мои часови во центарот");
        _explanation.Text = T("Доделени часови, присуство и мои белешки за напредок. Родителското објавување се одобрува одделно.");
        _date.Header = T("Датум"); ValueControls.Apply(_date, language);
        _refresh.Content = T("Освежи"); _noticeButton.Content = T("Известувања за часови"); _visitButton.Content = T("Посети, пристигнување и заминување"); _bulkButton.Content = T("Групно присуство"); Render();
    }

    /// <summary>
    /// A parameter that is not SchoolModuleNavigation leaves the page inactive, and every action
    /// guard then returns early.
    /// </summary>
    protected override async void OnNavigatedTo(Microsoft.UI.Xaml.Navigation.NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolModuleNavigation n) return;
        _navigation = n; _service = new CenterStaffService(n.User, n.School);
        // The language is applied before _active is set; at that point _data is still null, so
        // Render only clears the rows.
        ApplyLanguage(n.Language); _active = true; await Load();
    }
    /// <summary>
    /// Leaving the page makes it inactive and bumps _epoch, so an in-flight Load drops its results.
    /// It also invalidates the page service and every open dialog or service, and clears the shown
    /// data.
    /// </summary>
    protected override void OnNavigatedFrom(Microsoft.UI.Xaml.Navigation.NavigationEventArgs e)
    {
        _active = false; Interlocked.Increment(ref _epoch); _service?.Invalidate(); _materialService?.Invalidate(); _activities?.Invalidate(); _centerSafetyDialog?.Invalidate(); _notices?.Invalidate(); _sessionDialog?.Invalidate(); _visitDialog?.Invalidate();
        _bulkDialog?.Invalidate();
        _bulkAvailable = false; _bulkButton.IsEnabled = false;
        _visitsAvailable = false; _visitButton.IsEnabled = false;
        _bulkAvailable = false; _bulkButton.IsEnabled = false; _data = null; _rows.Children.Clear();
        base.OnNavigatedFrom(e);
    }

    /// <summary>
    /// Reloads profile and data for the picker's date. It returns early while busy, while an editor
    /// is open, or when the page is inactive.
    /// </summary>
    private async Task Load()
    {
        if (_busy || _editorOpen || !_active || _navigation is not { } n) return;
        var epoch = Interlocked.Increment(ref _epoch);
        // Old data is cleared before fetching, so a failed or abandoned load leaves an empty list
        // rather than the previous date's classes.
        _data = null; _rows.Children.Clear(); _status.IsOpen = false; _busy = true; _date.IsEnabled = false; _refresh.IsEnabled = false; _loading.IsActive = true;
        _visitsAvailable = false; _visitButton.IsEnabled = false;
        _bulkAvailable = false; _bulkButton.IsEnabled = false;
        try
        {
            // Only teachers at an education center with a chosen date may load. Anything else
            // is reported as an access error rather than an empty list.
            if (n.School.Role != root.User_Role.Teacher
                || !KindergartenService.IsEducationCenter(n.School.Company_ID)
                || !_date.Date.HasValue) throw new DesktopAccessException();
            var company = InstitutionId.Read(n.School.Company_ID).WireValue;
            // Date, user id and username are captured so they can be compared after each await
            // below.
            var date = AlmanacValues.WireDate(_date.Date); var actor = n.User.ID; var username = n.User.Username;
            var profile = await new KindergartenService(n.User, n.School).PortalAsync("profile");
            // After the profile request, the result is dropped if the page was left, a newer Load
            // started, or the role, user, company or selected date changed meanwhile. The finally
            // block still restores the controls.
            if (!_active || epoch != Volatile.Read(ref _epoch) || n.School.Role != root.User_Role.Teacher || n.User.ID != actor || !string.Equals(n.User.Username, username, StringComparison.OrdinalIgnoreCase)
                || !string.Equals(n.School.Company_ID, company, StringComparison.OrdinalIgnoreCase) || date != AlmanacValues.WireDate(_date.Date)) return;
            // Visits and bulk attendance are offered only when the profile reports an education
            // center and advertises the matching contract version.
            _visitsAvailable = profile.Value<string>("institutionType") == "education_center" && AlmanacContract.Supports(profile, "centerVisitVersion");
            _bulkAvailable = profile.Value<string>("institutionType") == "education_center"
                && AlmanacContract.Supports(profile, "centerBulkAttendanceVersion");
            var data = await _service!.ReadAsync(date);
            // The same staleness check runs again after the data request, before anything is
            // shown.
            if (!_active || epoch != Volatile.Read(ref _epoch) || n.School.Role != root.User_Role.Teacher || n.User.ID != actor || !string.Equals(n.User.Username, username, StringComparison.OrdinalIgnoreCase)
                || !string.Equals(n.School.Company_ID, company, StringComparison.OrdinalIgnoreCase) || date != AlmanacValues.WireDate(_date.Date)) return;
            _data = data;
            Render();
        }
        catch (Exception exception)
        { if (_active && epoch == Volatile.Read(ref _epoch)) { _data = null; _rows.Children.Clear(); _status.Message = PortalErrorLocalization.Message(exception, _language); _status.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error; _status.IsOpen = true; } }
        finally { _busy = false; _date.IsEnabled = true; _refresh.IsEnabled = true; _loading.IsActive = false;
            // Visit and bulk buttons are enabled only when the availability flags were set by this
            // load and no editor is open.
            _visitButton.IsEnabled = _active && !_editorOpen && _visitsAvailable;
            _bulkButton.IsEnabled = _active && !_editorOpen && _bulkAvailable; }
    }

    /// <summary>
    /// Rebuilds one card per class from _data. The counts, available actions and per-child lines
    /// all depend on fields and flags in the server response.
    /// </summary>
    private void Render()
    {
        _rows.Children.Clear(); if (_data is null) return;
        var terms = (JArray)_data["terms"]!;
        if (terms.Count == 0) _rows.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = T("Нема доделени часови за овој датум."), TextWrapping = TextWrapping.Wrap });
        foreach (var term in terms.OfType<JObject>())
        {
            var panel = new StackPanel { Spacing = 8 };
            panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = term["name"]!.Value<string>(), FontSize = 22, TextWrapping = TextWrapping.Wrap });
            panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = $"{term["startTime"]}–{term["endTime"]} · {term["groupName"]} · {term["programName"]}", TextWrapping = TextWrapping.Wrap });
            var room = term["room"]!.Value<string>(); if (room is { Length: > 0 }) panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = room, TextWrapping = TextWrapping.Wrap });
            var children = (JArray)term["children"]!;
            // Counts children with "unrecorded" attendance, and children who may record progress
            // but have an empty progress list. For example, with three children where one is
            // unrecorded, and two may record progress but only one has notes, both counts are 1.
            var unfinished = new Microsoft.UI.Xaml.Controls.TextBlock { Text = T("Без внесено присуство") + ": " + children.OfType<JObject>().Count(c => c["attendanceStatus"]!.Value<string>() == "unrecorded") + " · " + T("Без моја дневна белешка за програмата") + ": " + children.OfType<JObject>().Count(c => c["canRecordProgress"]!.Value<bool>() && c["progress"] is JArray a && a.Count == 0), TextWrapping = TextWrapping.Wrap };
            AutomationProperties.SetAutomationId(unfinished, "CenterStaffUnfinished-" + term["id"]!.Value<long>());
            panel.Children.Add(unfinished);
            // The session report button appears only when the loaded data advertises the session
            // report contract.
            if (AlmanacContract.Supports(_data, "centerSessionReportVersion"))
                panel.Children.Add(EditButton("Извештај за одржан час", "CenterStaffSession-" + term["id"]!.Value<long>(), () => OpenSessionReport(term)));
            panel.Children.Add(EditButton("Лекции и материјали", "CenterStaffLessons-" + term["id"]!.Value<long>(), () => OpenMaterials(term)));
            panel.Children.Add(EditButton("Активности во центарот", "CenterStaffActivities-" + term["id"]!.Value<long>(), () => OpenActivities(term)));
            if (children.Count == 0) panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = T("Нема резервирани деца за овој час.") });
            foreach (var child in children.OfType<JObject>())
            {
                // Any status other than the three known values, including a missing one, is shown
                // as "no attendance recorded".
                var status = child["attendanceStatus"]!.Value<string>() switch
                {
                    "present" => "Присутно",
                    "absent" => "Отсутно",
                    "announced" => "Најавено отсуство",
                    _ => "Нема внесено присуство"
                };
                var line = new Microsoft.UI.Xaml.Controls.TextBlock { Text = child["name"]!.Value<string>()! + " · " + T(status), TextWrapping = TextWrapping.Wrap };
                AutomationProperties.SetAutomationId(line, "CenterStaffChild-" + term["id"]!.Value<long>() + "-" + child["childId"]!.Value<long>());
                panel.Children.Add(line);
                // The approved-contacts button appears only when the selected date is today and
                // the access policy allows center safety reads.
                if (AlmanacValues.WireDate(_date.Date) == AlmanacValues.WireDate(AlmanacValues.TodayForPicker)
                    && DesktopAccessPolicy.Allows(_navigation!.School.Role, "center_safety_staff_read"))
                    panel.Children.Add(EditButton("Одобрени контакти и напомени", "CenterStaffSafety-" + term["id"]!.Value<long>() + "-" + child["childId"]!.Value<long>(), () => OpenSafety(term, child)));
                if (child["canRecordAttendance"]!.Value<bool>())
                    panel.Children.Add(EditButton("Внеси присуство", "CenterStaffAttendance-" + term["id"]!.Value<long>() + "-" + child["bookingId"]!.Value<long>(), () => Edit(term, child, false, null)));
                foreach (var note in ((JArray)child["progress"]!).OfType<JObject>())
                {
                    panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = T("Постигнувања") + ": " + note["achievements"]!.Value<string>(), TextWrapping = TextWrapping.Wrap });
                    foreach (var part in new[] { ("familyNote", "Белешка наменета за родител"), ("internalNote", "Интерна белешка") })
                    { var value = note[part.Item1]!.Value<string>(); if (!string.IsNullOrEmpty(value)) panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = T(part.Item2) + ": " + value, TextWrapping = TextWrapping.Wrap }); }
                    // An existing note can be edited only when the child allows progress recording
                    // and the note itself is marked editable.
                    if (child["canRecordProgress"]!.Value<bool>() && note["canEdit"]!.Value<bool>())
                        panel.Children.Add(EditButton("Промени моја белешка", "CenterStaffProgressEdit-" + note["id"]!.Value<long>(), () => Edit(term, child, true, note)));
                }
                if (child["canRecordProgress"]!.Value<bool>())
                    panel.Children.Add(EditButton("Додај напредок", "CenterStaffProgress-" + term["id"]!.Value<long>() + "-" + child["bookingId"]!.Value<long>(), () => Edit(term, child, true, null)));
            }
            var card = new Microsoft.UI.Xaml.Controls.Border { Child = panel, Padding = new Thickness(18), Style = (Microsoft.UI.Xaml.Style)Application.Current.Resources["AlmanacCardStyle"] };
            AutomationProperties.SetAutomationId(card, "CenterStaffTerm-" + term["id"]!.Value<long>());
            _rows.Children.Add(card);
        }
    }
    /// <summary>
    /// Clicks are ignored while a load or save is running or another editor is open.
    /// </summary>
    private Microsoft.UI.Xaml.Controls.Button EditButton(string text, string id, Func<Task> work)
    { var button = new Microsoft.UI.Xaml.Controls.Button { Content = T(text) }; AutomationProperties.SetAutomationId(button, id); button.Click += async (_, _) => { if (!_busy && !_editorOpen) await work(); }; return button; }
    /// <summary>
    /// Opens a dialog that edits either a progress note (new when note is null) or the child's
    /// attendance, saves it through the page service, and reloads afterwards.
    /// </summary>
    private async Task Edit(JObject term, JObject child, bool progress, JObject? note)
    {
        if (_service is null || _data is null || !_active || _editorOpen) return;
        var panel = new StackPanel { Spacing = 12, MinWidth = 400 };
        panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = child["name"]!.Value<string>() + " · " + term["name"]!.Value<string>(), TextWrapping = TextWrapping.Wrap });
        var error = new Microsoft.UI.Xaml.Controls.InfoBar { IsClosable = false }; panel.Children.Add(error);
        // This local helper shadows the static Text(string) inside this method; it builds a
        // multi-line box limited to 12000 characters.
        Microsoft.UI.Xaml.Controls.TextBox Text(string caption, string id, string? value) { var box = new Microsoft.UI.Xaml.Controls.TextBox { Header = T(caption), Text = value ?? "", AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MaxLength = 12000, MinHeight = 90 }; AutomationProperties.SetAutomationId(box, id); return box; }
        Microsoft.UI.Xaml.Controls.TextBox achievements = Text("Постигнувања", "CenterStaffAchievements", note?["achievements"]!.Value<string>());
        Microsoft.UI.Xaml.Controls.TextBox family = Text("Белешка наменета за родител", "CenterStaffFamilyNote", note?["familyNote"]!.Value<string>());
        Microsoft.UI.Xaml.Controls.TextBox internalNote = Text("Интерна белешка", "CenterStaffInternalNote", note?["internalNote"]!.Value<string>());
        Microsoft.UI.Xaml.Controls.ComboBox status = new() { Header = T("Присуство"), HorizontalAlignment = HorizontalAlignment.Stretch };
        AutomationProperties.SetAutomationId(status, "CenterStaffAttendanceStatus");
        // The current status is preselected when it matches. For an "unrecorded" child nothing is
        // selected, so saving is rejected until a choice is made.
        foreach (var item in new[] { ("present", "Присутно"), ("absent", "Отсутно"), ("announced", "Најавено отсуство") })
        { var tag = new Microsoft.UI.Xaml.Controls.ComboBoxItem { Tag = item.Item1, Content = T(item.Item2) }; status.Items.Add(tag); if (item.Item1 == child["attendanceStatus"]!.Value<string>()) status.SelectedItem = tag; }
        if (progress) { panel.Children.Add(achievements); panel.Children.Add(family); panel.Children.Add(internalNote); }
        else panel.Children.Add(status);
        var dialog = new Microsoft.UI.Xaml.Controls.ContentDialog { XamlRoot = XamlRoot, RequestedTheme = ActualTheme, Title = T(progress ? "Напредок по предмет" : "Присуство"), Content = new Microsoft.UI.Xaml.Controls.ScrollViewer { Content = panel, MaxHeight = 520 }, PrimaryButtonText = T("Зачувај"), CloseButtonText = T("Откажи") };
        bool saving = false; dialog.Closing += (_, args) => { if (saving) args.Cancel = true; };
        dialog.PrimaryButtonClick += async (_, args) =>
        {
            // The click always cancels the default close and holds a deferral. The dialog is
            // hidden only after a successful save.
            args.Cancel = true; if (saving) return; var deferral = args.GetDeferral(); var close = false;
            try
            {
                // Achievements are trimmed before sending; the family and internal notes are sent
                // exactly as typed.
                var values = progress ? new JObject { ["achievements"] = achievements.Text.Trim(), ["familyNote"] = family.Text, ["internalNote"] = internalNote.Text }
                    : new JObject { ["status"] = (status.SelectedItem as Microsoft.UI.Xaml.Controls.ComboBoxItem)?.Tag?.ToString() ?? "" };
                // Validation fails before `saving` is set, so the catch block treats it as
                // retryable and re-enables the save button.
                if (progress ? string.IsNullOrWhiteSpace(achievements.Text) : status.SelectedItem is null) throw new AlmanacValueException(false);
                saving = true; _busy = true; dialog.IsPrimaryButtonEnabled = false; panel.IsHitTestVisible = false; error.IsOpen = false;
                // A new note sends id 0 and revision 0. An existing note sends its own id and
                // revision, and attendance sends the child's attendanceId and attendanceRevision.
                await _service.SaveAsync(term["id"]!.Value<long>(), child["bookingId"]!.Value<long>(), progress ? "ec_progress" : "ec_attendance", values,
                    progress ? note?["id"]?.Value<long>() ?? 0 : child["attendanceId"]!.Value<long>(), progress ? note?["revision"]?.Value<int>() ?? 0 : child["attendanceRevision"]!.Value<int>());
                close = true;
            }
            catch (Exception exception) { error.Message = PortalErrorLocalization.Message(exception, _language); error.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error; error.IsOpen = true; if (saving) { _data = null; _rows.Children.Clear(); _service!.Invalidate(); dialog.CloseButtonText = T("Назад и освежи"); } else dialog.IsPrimaryButtonEnabled = true; }
            finally { saving = false; _busy = false; panel.IsHitTestVisible = true; deferral.Complete(); if (close) dialog.Hide(); }
        };
        _editorOpen = true; _date.IsEnabled = false; _refresh.IsEnabled = false; Exception? due = null;
        // An exception from ShowAsync is held until cleanup and the reload have run, then rethrown
        // with its original stack trace.
        try { await dialog.ShowAsync(); } catch (Exception exception) { due = exception; } finally { _editorOpen = false; _date.IsEnabled = true; _refresh.IsEnabled = true; if (_active) await Load(); if (due is not null) System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(due).Throw(); }
    }

    /// <summary>
    /// Opens the session report for one class, using the date stored in the loaded data, so the
    /// report matches the cards on screen even if the picker changes.
    /// </summary>
    private async Task OpenSessionReport(JObject term)
    {
        if (_navigation is not { } n || _editorOpen || _busy
            || !_active || _data is null) return;
        var date = _data.Value<string>("date")!;
        _editorOpen = true; _date.IsEnabled = false; _refresh.IsEnabled = false;
        var dialog = new CenterSessionDialog(n, _language, XamlRoot, ActualTheme,
            term["id"]!.Value<long>(), date);
        _sessionDialog = dialog;
        try { await dialog.ShowAsync(); }
        finally { dialog.Invalidate(); _sessionDialog = null; _editorOpen = false;
            _date.IsEnabled = true; _refresh.IsEnabled = true; if (_active) await Load(); }
    }

    /// <summary>
    /// The visits button is appended after the class rows and starts disabled until a Load finds
    /// the visits contract.
    /// </summary>
    private void ConfigureVisitButton()
    {
        _visitButton.Content = T("Посети, пристигнување и заминување");
        AutomationProperties.SetAutomationId(_visitButton, "CenterStaffVisitsOpen");
        _visitButton.IsEnabled = false;
        _visitButton.Click += async (_, _) => { try { await OpenVisits(); } catch (Exception error)
            { if (_active) { _status.Message = PortalErrorLocalization.Message(error, _language); _status.Severity = Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error; _status.IsOpen = true; } } };
        _body.Children.Add(_visitButton);
    }

    /// <summary>
    /// Follows the same guards as the bulk attendance opener. The role is rechecked at click time,
    /// and the policy requirement's failure is reported by the click handler.
    /// </summary>
    private async Task OpenVisits()
    {
        if (_navigation is not { } n || _editorOpen || _busy || !_active || !_visitsAvailable) return;
        if (n.School.Role != root.User_Role.Teacher)
        {
            _visitsAvailable = false;
            _visitButton.IsEnabled = false;
            return;
        }
        DesktopAccessPolicy.Require(n.School.Role,
            "center_visits");
        _editorOpen = true; _visitButton.IsEnabled = false; _date.IsEnabled = _refresh.IsEnabled = false;
        var dialog = new CenterVisitsDialog(n, _language, XamlRoot, ActualTheme);
        _visitDialog = dialog;
        try { await dialog.ShowAsync(); }
        finally { dialog.Invalidate(); _visitDialog = null; _editorOpen = false; _date.IsEnabled = _refresh.IsEnabled = true; if (_active) await Load(); }
    }

    /// <summary>
    /// Shared wrapping-text helper, used by the materials dialog to build its lines.
    /// </summary>
    internal static Microsoft.UI.Xaml.Controls.TextBlock Text(string text) => new() { Text = text, TextWrapping = TextWrapping.Wrap };
}
