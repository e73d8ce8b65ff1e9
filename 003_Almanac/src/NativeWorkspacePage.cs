/*
 * Part of a workspace page that builds list views into shared panels. Each center-administration
 * view (activities, bulk attendance, resources, safety, visits) checks the role and the required
 * profile contract version, then adds one button to the records panel that opens a modal dialog.
 * The admissions view instead fetches a page of documents from the portal service and renders them
 * as cards with paging. Every view calls BeginList first. The dialog handlers share the busy,
 * disposed and open-dialog counter fields, so only one dialog can be open at a time, and each open
 * dialog is kept in its field until it closes.
 */
using System;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using System.Collections.Concurrent;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Linq;
using TranslateX;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// Each of these dialog fields is set only while its dialog is shown and is cleared in the
    /// click handler's finally block.
    /// </summary>
    CenterBulkAttendanceDialog _centerBulkAttendanceDialog;
    CenterResourceDialog _centerResourceDialog;
    CenterSafetyDialog _centerSafetyDialog;
    CenterVisitsDialog _centerVisitsDialog;
    /// <summary>
    /// Child id sent as childId by the "dossier" admissions view; 0 until a child is chosen in the
    /// chooser.
    /// </summary>
    long _dossierChild;
    SecurityAuditService _securityAudit;
    string _auditFrom, _auditTo, _auditCategory, _auditCorrelation;
    long _auditActor, _auditBefore, _auditAnchor;
    InstitutionBackupService _backups;
    int _backupPage;
    string _backupRequestId;
    DateOnly _calendarDate;
    bool _calendarWeek;
    bool _calendarCancelled;
    string _calendarGroup;
    string _calendarTeacher;
    string _calendarChild;
    string _calendarRoom;
    string _calendarLocation;
    string _calendarTypedRoom;
    CenterResourceService _calendarResourceService;
    CenterSessionDialog _centerSessionDialog;
    CenterScheduleDialog _centerScheduleDialog;
    CenterMakeupDialog _centerMakeupDialog;
    CenterNoticeDialog _centerNoticeDialog;
    CenterIdentityService _centerIdentities;
    string _centerIdentitySearch;
    int _centerIdentityPage;
    CenterPublicationService _centerPublications;
    int _centerPublicationPage;
    ConsentService _consents;
    int _consentPage;
    const string CurriculumSection = "curriculum_preview", GroupCurriculumSection = "group_curriculum_preview", SubjectProgramLabel = "Програми по предмет", GroupProgramLabel = "Програми за групи";
    internal const string SubjectCurriculumSection = "subject_curriculum_preview";
    Guid _curriculumProgramId;
    long _curriculumSubjectId;
    Guid _subjectPlanId;
    long _subjectId;
    CenterFinanceDialog _centerFinanceDialog;
    CenterFinanceLocationsDialog _centerFinanceLocationsDialog;
    GuardianRightsService _guardianRights;
    int _guardianPage;
    AlmanacLifecycleService _lifecycle;
    string _lifecycleKind;
    int _lifecyclePage;
    long _complaintPeriodId;
    readonly Dictionary<string, Func<Task>> _metricViews = new();
    NativeRootyService _rooty;
    JArray _rootyMessages = [];
    JObject _rootyPreferences;
    ProgressRing _homeLoading;
    readonly HashSet<string> _homeMetricDestinations = new();
    readonly StackPanel _body = new() { Spacing = 14, Padding = new(28) };
    readonly Grid _workspaceRoot = new();
    readonly ScrollViewer _workspaceScroll = new();
    Grid _curriculumSurface;
    readonly StackPanel _records = new() { Spacing = 12 };
    readonly FlowPanel _tools = new() { Spacing = 8 };
    readonly ComboBox _sections = new() { MinWidth = 320 };
    readonly TextBlock _heading = new() { FontSize = 26 };
    readonly InfoBar _status = new() { IsClosable = true };
    readonly ProgressRing _loading = new() { Width = 32, Height = 32, IsActive = false, Visibility = Visibility.Collapsed };
    SchoolModuleNavigation _navigation;
    KindergartenService _service;
    LanguageX _language;
    JObject _profile;
    JObject _listing;
    string _mode;
    string _year;
    int _page;
    /// <summary>
    /// Count of open dialogs. Every click handler returns early while it is above zero and raises
    /// it before awaiting the dialog.
    /// </summary>
    int _dialogs;
    bool _busy;
    bool _selecting;
    bool _disposed;
    bool _dirty;
    Func<Task> _refresh;
    string _pendingNavigation;
    readonly Stack<string> _sectionHistory = new();
    readonly Stack<ForwardLocation> _forwardHistory = new();
    Func<Task> _restoreCurrentView;
    bool _restoringHistory;
    /// <summary>
    /// A weak table, so a back action does not keep its button alive once the button is released.
    /// </summary>
    readonly ConditionalWeakTable<Button, Func<Task>> _backActions = new();
    CenterPayerDialog _centerPayerDialog;
    CenterPricingDialog _centerPricingDialog;
    PrivacyRequestService _privacyRequests;
    int _privacyPage;
    /// <summary>
    /// The dialog is not stored in a field, and the label is translated through the dialog's own
    /// Translate helper rather than T. It passes an empty string and 0 as its last two arguments.
    /// </summary>
    Task CenterActivitiesAsync() { BeginList(CenterActivitiesAsync); if (!Center || !Admin) throw new DesktopAccessException(); AlmanacContract.RequireVersion(_profile, "centerActivityVersion"); var row = new Button { Content = CenterActivitiesDialog.Translate("Модерација на активности", _language) }; AutomationProperties.SetAutomationId(row, "CenterActivitiesModeration"); _records.Children.Add(row); row.Click += async (_, _) => { if (_busy || _disposed || _dialogs > 0) return; _dialogs++; var dialog = new CenterActivitiesDialog(_navigation, _language, XamlRoot, ActualTheme, "", 0L); try { await dialog.ShowAsync(); } catch (Exception ex) { Error(ex); } finally { dialog.Invalidate(); _dialogs--; } }; _dirty = false; return Task.CompletedTask; }
    /// <summary>
    /// Besides the center and admin checks, the role must pass the "center_bulk_attendance" desktop
    /// policy before the contract version is checked.
    /// </summary>
    Task CenterBulkAttendanceAsync() { BeginList(CenterBulkAttendanceAsync); if (!Center || !Admin) throw new DesktopAccessException(); DesktopAccessPolicy.Require(_navigation.School.Role, "center_bulk_attendance"); AlmanacContract.RequireVersion(_profile, "centerBulkAttendanceVersion"); var row = new Button { Content = T("Групно присуство") }; AutomationProperties.SetAutomationId(row, "BulkAttendanceOpen"); _records.Children.Add(row); row.Click += async (_, _) => { if (_busy || _disposed || _dialogs > 0) return; _dialogs++; var dialog = new CenterBulkAttendanceDialog(_navigation, _language, XamlRoot, ActualTheme); _centerBulkAttendanceDialog = dialog; try { await dialog.ShowAsync(); } catch (Exception ex) { Error(ex); } finally { dialog.Invalidate(); _centerBulkAttendanceDialog = null; _dialogs--; } }; _dirty = false; return Task.CompletedTask; }
    /// <summary>
    /// Unlike the other views, the click delegates to OpenCenterResourceDialogAsync without a date,
    /// so it uses that method's guard.
    /// </summary>
    Task CenterResourcesAsync() { BeginList(CenterResourcesAsync); if (!Center || !Admin) throw new DesktopAccessException(); AlmanacContract.RequireVersion(_profile, "centerResourceVersion"); var row = new Button { Content = T("Локации, простории и опрема") }; AutomationProperties.SetAutomationId(row, "CenterResourcesOpen"); _records.Children.Add(row); row.Click += async (_, _) => await OpenCenterResourceDialogAsync(); _dirty = false; return Task.CompletedTask; }
    async Task OpenCenterResourceDialogAsync(string date = null)
    {
        // Whoever calls this, it gets the same guard as the inline handlers: nothing opens while
        // busy, after disposal, or over another dialog.
        if (_busy || _disposed || _dialogs > 0) return;
        // The counter is raised before the await and lowered in finally, so a dialog that throws
        // still frees the page for the next one.
        _dialogs++;
        // A null date is passed through unchanged when the method is called with no argument.
        var dialog = new CenterResourceDialog(_navigation, _language, XamlRoot, ActualTheme, date);
        _centerResourceDialog = dialog;
        try { await dialog.ShowAsync(); }
        catch (Exception ex) { Error(ex); }
        finally { dialog.Invalidate(); _centerResourceDialog = null; _dialogs--; }
    }
    Task CenterSafetyAsync()
    {
        // BeginList runs before the access checks, so it is reached even when a check below
        // throws.
        BeginList(CenterSafetyAsync);
        if (!Center || !Admin) throw new DesktopAccessException();
        AlmanacContract.RequireVersion(_profile, "centerSafetyVersion");
        // Read access to both health and guardianship data is required before the button exists. A
        // role lacking either gets no button.
        SensitiveDataAccess.Require(_navigation.School.Role, "health", SensitiveDataAccess.Operation.Read);
        SensitiveDataAccess.Require(_navigation.School.Role, "guardianship", SensitiveDataAccess.Operation.Read);
        var row = new Button { Content = T("Контакти и безбедносни напомени") }; AutomationProperties.SetAutomationId(row, "CenterSafetyOpen"); _records.Children.Add(row);
        row.Click += async (_, _) =>
        {
            if (_busy || _disposed || _dialogs > 0) return;
            _dialogs++; var dialog = new CenterSafetyDialog(_navigation, _language, XamlRoot, ActualTheme, null); _centerSafetyDialog = dialog;
            try { await dialog.ShowAsync(); }
            catch (Exception ex) { Error(ex); }
            finally { dialog.Invalidate(); _centerSafetyDialog = null; _dialogs--; }
        };
        // Cleared only after the button and its handler are in place. If a check throws, the flag
        // is left as it was.
        _dirty = false;
        return Task.CompletedTask;
    }
    Task CenterVisitsAsync()
    {
        BeginList(CenterVisitsAsync);
        if (!Center || !Admin) throw new DesktopAccessException();
        // The role must pass the "center_visits" policy in addition to the center and admin
        // checks.
        DesktopAccessPolicy.Require(_navigation.School.Role, "center_visits");
        AlmanacContract.RequireVersion(_profile, "centerVisitVersion");
        var row = new Button { Content = T("Посети, пристигнување и заминување") }; AutomationProperties.SetAutomationId(row, "CenterVisitsOpen"); _records.Children.Add(row);
        row.Click += async (_, _) =>
        {
            if (_busy || _disposed || _dialogs > 0) return;
            _dialogs++; var dialog = new CenterVisitsDialog(_navigation, _language, XamlRoot, ActualTheme); _centerVisitsDialog = dialog;
            try { await dialog.ShowAsync(); }
            catch (Exception ex) { Error(ex); }
            finally { dialog.Invalidate(); _centerVisitsDialog = null; _dialogs--; }
        };
        _dirty = false;
        return Task.CompletedTask;
    }
    /// <summary>
    /// Any unknown kind, "dossier" included, falls through to the child-documents title.
    /// </summary>
    string AdmissionTitle(string kind) => T(kind switch { "application" => "Апликации", "admission" => "Одлуки за прием", "contract" => "Договори", "annex" => "Анекси", "termination" => "Предвремен прекин", "pending" => "За одобрување", _ => "Документи на детето" });
    /// <summary>
    /// An unmapped state is passed to T as its raw value.
    /// </summary>
    string AdmissionState(string state) => T(state switch { "draft" => "Нацрт", "submitted" => "Поднесено за одобрување", "approved" => "Одобрено", "signed" => "Евидентиран потпис", "rejected" => "Одбиено", "returned" => "Вратено за дополнување", _ => state });
    async Task AdmissionsAsync(string kind)
    {
        BeginList(() => AdmissionsAsync(kind));
        // The request fields depend on kind. With "pending", kind is sent empty, childId is 0 and
        // filter is "pending". With "dossier", kind is empty, filter is empty and childId is the
        // chosen child. With "contract", kind is "contract", childId is 0 and filter is empty.
        _listing = await _service.PortalAsync("admission_page", new JObject { ["kind"] = kind is "pending" or "dossier" ? "" : kind, ["page"] = _page, ["childId"] = kind == "dossier" ? _dossierChild : 0, ["filter"] = kind == "pending" ? "pending" : "" });
        _records.Children.Add(Text(AdmissionTitle(kind), 23));
        // Only "application" and "termination" get a create button, each with its own label, and
        // both call NewAdmissionAsync with the same kind.
        if (kind is "application" or "termination") ActionButton(_tools, kind == "application" ? "Нова апликација" : "Нов предлог за прекин", () => NewAdmissionAsync(kind));
        if (kind == "dossier")
        {
            // The chooser is rebuilt on every reload of the dossier view from the full
            // "ec_children" list.
            var chooser = new ComboBox { Header = T("Дете"), MinWidth = 300 };
            foreach (var child in (await AllAsync("ec_children", "")).Cast<JObject>())
                chooser.Items.Add(new ComboBoxItem { Content = F(child, "title"), Tag = child.Value<long>("id") });
            // The boxed long Tag is compared with Equals. If no child has the stored id, as when
            // it is still 0, nothing is preselected.
            chooser.SelectedItem = chooser.Items.OfType<ComboBoxItem>().FirstOrDefault(item => Equals(item.Tag, _dossierChild));
            // A change reloads the whole view for the new child under the same guard as the
            // dialogs. A Tag that is not a long resets the child to 0, and load errors are
            // reported through Error.
            chooser.SelectionChanged += async (_, _) => { if (_busy || _disposed || _dialogs > 0) return; if (!(chooser.SelectedItem is ComboBoxItem selected)) return; _dossierChild = selected.Tag is long child ? child : 0; try { await AdmissionsAsync(kind); } catch (Exception ex) { Error(ex); } };
            _records.Children.Add(chooser);
        }
        foreach (var row in Items(_listing, "items").OfType<JObject>())
        {
            // The title is the document number when present, otherwise "#" followed by the id,
            // e.g. "#42". The subtitle joins the names, year and localized state with " · ".
            var box = Card(row.Value<string>("number") ?? "#" + row["id"], string.Join(" ", F(row, "first_name"), F(row, "last_name")) + " · " + F(row, "year") + " · " + AdmissionState(row.Value<string>("state") ?? ""));
            ActionButton(box, "Документ", () => AdmissionRowAsync(row));
        }
        // Paging reruns the same kind, so the page, the dossier child and the filters all carry
        // over.
        Paging(_listing, () => AdmissionsAsync(kind));
    }
}
