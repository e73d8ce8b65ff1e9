/*
 * Builds the section picker from the user's role and the server profile, and routes section
 * changes, back and forward through two stacks to the loaders that fill the records and tools
 * panels. SwitchAsync pushes the current section onto _sectionHistory and clears _forwardHistory
 * for new moves; TryGoBackAsync runs a visible back button's action or returns to the previous
 * section, pushing the view it left onto _forwardHistory, and TryGoForwardAsync replays that
 * entry. Section switches and forward restores go through Run, which holds _busy, disables input,
 * shows exceptions in the status bar and then raises any navigation deferred while busy. EditAsync
 * shows a record editor, counts itself in _dialogs so navigation is refused meanwhile, and reloads
 * the view after an edit conflict.
 */
using Microsoft.UI;
using Microsoft.UI.Input;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using TranslateX;
using root;

namespace Almanac;
#pragma warning disable CS0612

public sealed partial class NativeWorkspacePage : Page, IComponentConnector
{
    /// <summary>
    /// Rebuilds the picker from scratch. Each AddSection gets a key, a title, an access condition
    /// and sometimes a list of profile feature names. The feature names are the same ones
    /// AlmanacContract.Supports checks against _profile elsewhere in this file. _selecting stays
    /// true from the clear until the final selection, so code that reads the flag can tell these
    /// changes from user choices.
    /// </summary>
    private void ConfigureSections()
    {
        _heading.Text = _navigation.School.Short_Name;
        // Only LanguageX.Arapski mirrors the page to right-to-left; every other language gets
        // left-to-right.
        FlowDirection = _language == LanguageX.Arapski
            ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _selecting = true;
        _sections.Items.Clear();
        // Access and lifecycle need Admin plus the governance desktop policy for the school's
        // role; the audit, backup and privacy sections need only Admin.
        AddSection("access", "Пристап и улоги", Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "governance"));
        AddSection("lifecycle", "Промени и пристап", Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "governance"));
        AddSection("security_audit", "Ревизиска евиденција", Admin);
        AddSection("security_backups", "Резервни копии и обновување", Admin);
        AddSection("privacy_requests", "Барања за лични податоци", Admin);
        AddSection("consents", "Согласности", Admin && SensitiveDataAccess.Allows(_navigation.School.Role, "guardianship", SensitiveDataAccess.Operation.Read));
        // Guardian rights needs three checks together: Admin, governance policy, and read access
        // to guardianship data.
        AddSection("guardian_rights", "Старателски права", Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "governance") && SensitiveDataAccess.Allows(_navigation.School.Role, "guardianship", SensitiveDataAccess.Operation.Read));
        AddSection("home", "Преглед");
        AddSection("center_setup", "Поставување на центарот", Center && Admin, ["educationCenterVersion", "periodListVersion"]);
        AddSection("center_calendar", "Календар на центарот", Center && Admin, ["educationCenterVersion", "periodListVersion"]);
        AddSection(CurriculumSection, "Наставни програми", Center && Admin, ["educationCenterVersion", "lessonLibraryVersion"]);
        AddSection("center_help", "Упатства за образовен центар", Center);
        AddSection("center_identities", "Центарски XNet поврзувања", Center && Admin, ["educationCenterVersion", "centerIdentityVersion"]);
        AddSection("center_publications", "Објавување напредок", Center && Admin, ["educationCenterVersion", "centerPublicationVersion"]);
        AddSection("center_activities", "Модерација на активности", Center && Admin, ["educationCenterVersion", "centerActivityVersion"]);
        // The three finance sections share four conditions: Center, Admin, the finance desktop
        // policy and read access to financial data; failing any one of them fails the section.
        AddSection("center_finance", "Задолжувања, фактури и уплати",
            Center && Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "finance")
            && SensitiveDataAccess.Allows(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Read),
            ["educationCenterVersion", "centerFinanceVersion"]);
        AddSection("center_payers", "Плаќачи и основи за плаќање",
            Center && Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "finance")
            && SensitiveDataAccess.Allows(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Read),
            ["educationCenterVersion", "centerPayerVersion"]);
        AddSection("center_prices", "Ценовници на центарот",
            Center && Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "finance")
            && SensitiveDataAccess.Allows(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Read),
            ["educationCenterVersion", "centerPricingVersion"]);
        AddSection("center_resources", "Локации, простории и опрема", Center && Admin, ["educationCenterVersion", "centerResourceVersion"]);
        AddSection("center_bulk_attendance", "Групно присуство", Center && Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "center_bulk_attendance"), ["educationCenterVersion", "centerBulkAttendanceVersion"]);
        AddSection("center_visits", "Посети, пристигнување и заминување", Center && Admin && DesktopAccessPolicy.Allows(_navigation.School.Role, "center_visits"), ["educationCenterVersion", "centerVisitVersion"]);
        // Safety notes need read access to both health and guardianship data, on top of Center and
        // Admin.
        AddSection("center_safety", "Контакти и безбедносни напомени", Center && Admin && SensitiveDataAccess.Allows(_navigation.School.Role, "health", SensitiveDataAccess.Operation.Read) && SensitiveDataAccess.Allows(_navigation.School.Role, "guardianship", SensitiveDataAccess.Operation.Read), ["educationCenterVersion", "centerSafetyVersion"]);
        AddSection("years", "Воспитни години", Admin && !Center, ["yearLifecycleVersion"]);
        AddSection("settings", "Поставки на установата", Admin);
        // True when the profile lacks either admission feature. In that case an Admin stands in
        // for the server's per-user flags. Example: an Admin in a center whose profile has no
        // centerAdmissionVersion, and whose role passes admissions_prepare, gets prepareAdmissions
        // true even without canPrepareAdmissions.
        var admissionLegacy = !AlmanacContract.Supports(_profile, "educationCenterVersion")
            || !AlmanacContract.Supports(_profile, "centerAdmissionVersion");
        var prepareAdmissions = Center && DesktopAccessPolicy.Allows(_navigation.School.Role, "admissions_prepare")
            && (_profile.Value<bool>("canPrepareAdmissions") || (Admin && admissionLegacy));
        // Approval does not test Center itself, but every section that needs approval also needs
        // prepareAdmissions, which does.
        var approveAdmissions = DesktopAccessPolicy.Allows(_navigation.School.Role, "admissions_approve")
            && (_profile.Value<bool>("canApproveAdmissions") || (Admin && admissionLegacy));
        // Adds each admission section with the same two feature names.
        void Admission(string key, string title, bool allowed)
            => AddSection(key, title, allowed, ["educationCenterVersion", "centerAdmissionVersion"]);
        Admission("application", "Апликации", prepareAdmissions);
        Admission("admission", "Одлуки за прием", prepareAdmissions);
        Admission("contract", "Договори", prepareAdmissions);
        Admission("annex", "Анекси", prepareAdmissions);
        Admission("termination", "Предвремен прекин", prepareAdmissions);
        // Pending items and contract templates need both preparing and approving rights; the other
        // admission sections need only preparing.
        Admission("pending", "За одобрување", prepareAdmissions && approveAdmissions);
        Admission("dossier", "Документи на детето", prepareAdmissions);
        Admission("templates", "Шаблони на договори", prepareAdmissions && approveAdmissions);
        // Open to Admins and to teachers; the title differs between centers and other
        // institutions.
        AddSection("complaints", Center ? "Пофалби и поплаки" : "Поплаки", Admin
            || _navigation.School.Role is User_Role.Teacher,
            ["complaintsVersion"]);
        AddSection("lessons", "Лекции по предмет", Admin && Center, ["educationCenterVersion", "lessonLibraryVersion", "lessonWorkspaceVersion"]);
        // Shown only for the kindergarten and education_center institution types read from the
        // profile.
        AddSection("child_history", "Историја на детето", Admin && _profile.Value<string>("institutionType") is "kindergarten" or "education_center");
        AddSection("identities", "Поврзи XNet профил", Admin && _profile.Value<string>("institutionType") == "school");
        AddSection("support", "Поддршка и тикети");
        AddSection("rooty", "Прашај го Rooty", Center && Admin);
        // Reselects the section in _mode after the rebuild, falling back to the first item when
        // _mode has no matching tag.
        _sections.SelectedItem = _sections.Items.OfType<ComboBoxItem>().FirstOrDefault(i => i.Tag?.ToString() == _mode) ?? _sections.Items[0];
        _selecting = false;
    }

    /// <summary>
    /// Returns false only when the page has nowhere to go back to. While busy, inside a dialog or
    /// disposed it returns true, so the back request is swallowed rather than passed on.
    /// </summary>
    public async Task<bool> TryGoBackAsync()
    {
        if (_busy || _dialogs > 0 || _disposed) return true;
        // Depth-first search of the live visual tree for the first button that ActionButton
        // registered in _backActions. Registered buttons that are no longer in the tree are never
        // found.
        Func<Task>? FindBack(DependencyObject element)
        {
            if (element is Button button && _backActions.TryGetValue(button, out var action)) return action;
            for (var index = 0; index < VisualTreeHelper.GetChildrenCount(element); index++)
                if (FindBack(VisualTreeHelper.GetChild(element, index)) is { } found) return found;
            return null;
        }
        var back = FindBack(_workspaceRoot);
        // With a subject open and no section history, back is left to the caller even when the
        // current section is not home.
        if (back is null && _navigation!.SubjectId > 0 && _sectionHistory.Count == 0) return false;
        if (back is null && _sectionHistory.Count == 0 && _mode == "home") return false;
        // A refused discard keeps the page as it is but still reports the request as handled.
        if (!await CanLeaveAsync()) return true;
        _dirty = false;
        var previousMode = _mode;
        // _restoreCurrentView is the delegate that RememberView last stored, so forward can return
        // to the exact list or detail view. Without one, forward reloads the whole section.
        var current = _restoreCurrentView ?? (() => LoadSectionAsync(previousMode));
        // Pushed before navigating, so the location is kept even if the back action then fails.
        _forwardHistory.Push(new ForwardLocation(previousMode, current));
        if (back is not null)
        {
            // Not wrapped in Run: most back actions call Run themselves, and a nested Run is
            // dropped. A failure is shown as Run shows it, so it does not throw into the host.
            try { await back(); }
            catch (Exception error) { Error(error); }
        }
        else
        {
            // Peek rather than Pop: SwitchAsync may refuse to leave (busy, or the discard was
            // declined), so the entry is removed only if _mode actually became the target.
            // remember is false so the stacks are not changed by the switch itself.
            var target = _sectionHistory.Count > 0 ? _sectionHistory.Peek() : "home";
            await SwitchAsync(target, false);
            if (_mode == target && _sectionHistory.Count > 0) _sectionHistory.Pop();
        }
        return true;
    }

    /// <summary>
    /// Returns false only when there is nothing to go forward to; busy, dialog or disposed states
    /// are reported as handled.
    /// </summary>
    public async Task<bool> TryGoForwardAsync()
    {
        if (_busy || _dialogs > 0 || _disposed) return true;
        if (_forwardHistory.Count == 0) return false;
        if (!await CanLeaveAsync()) return true;
        _dirty = false;
        // The entry is popped only after its restore finishes. Run swallows exceptions, so a
        // failed restore leaves restored false and the same entry available for another try.
        var target = _forwardHistory.Peek();
        // Records the section being left so back returns to it. Nothing is pushed when the forward
        // entry is another view of the same section.
        if (target.Mode != _mode) _sectionHistory.Push(_mode);
        _mode = target.Mode;
        SelectSection(_mode);
        // While true, SwitchAsync calls made by the restore delegate do not clear the forward
        // stack.
        _restoringHistory = true;
        try
        {
            var restored = false;
            await Run(async () =>
            {
                await target.Restore();
                restored = true;
            }, true);
            if (restored) _forwardHistory.Pop();
        }
        finally { _restoringHistory = false; }
        return true;
    }

    /// <summary>
    /// Keeps only the most recent view; TryGoBackAsync captures it before leaving.
    /// </summary>
    private void RememberView(Func<Task> restore) => _restoreCurrentView = restore;

    /// <summary>
    /// remember is false only when going back, which neither records the section being left nor
    /// clears forward history.
    /// </summary>
    private async Task SwitchAsync(string mode, bool remember = true)
    {
        if (_busy || !await CanLeaveAsync())
        {
            // The user may already have moved the picker, so it is set back to the section that
            // stays open.
            SelectSection(_mode);
            return;
        }
        // A new move invalidates forward history, except during a forward restore.
        if (remember && !_restoringHistory) _forwardHistory.Clear();
        if (remember && mode != _mode) _sectionHistory.Push(_mode);
        // Paging restarts at 0 for every section switch.
        _dirty = false; _page = 0;
        _mode = mode;
        SelectSection(mode);
        await Run(() => LoadSectionAsync(mode));
    }

    /// <summary>
    /// Returns early when the picker already shows the mode, so no selection change is raised. A
    /// mode with no matching item sets the selection to null.
    /// </summary>
    private void SelectSection(string mode)
    {
        if ((_sections.SelectedItem as ComboBoxItem)?.Tag?.ToString() == mode) return;
        _selecting = true;
        try
        {
            _sections.SelectedItem = _sections.Items.OfType<ComboBoxItem>()
                .FirstOrDefault(i => i.Tag?.ToString() == mode);
        }
        finally { _selecting = false; }
    }

    /// <summary>
    /// For a mode in the picker, access is that item's IsEnabled. For the group and subject
    /// curriculum views, which have no item, access needs Center, Admin, a positive group or
    /// subject id, and both profile features. Example: "years" is added with Admin &amp;&amp;
    /// !Center, so in a center it fails this check and DesktopAccessException is thrown, which Run
    /// shows as an error.
    /// </summary>
    private Task LoadSectionAsync(string mode)
    {
        RememberView(() => LoadSectionAsync(mode));
        if (mode is not (CurriculumSection or SubjectCurriculumSection)) RemoveCurriculumSurface();
        // Heading and picker are hidden together for home, the calendar and the curriculum views,
        // and whenever a subject is open.
        _heading.Visibility = mode is "home" or "center_calendar" or CurriculumSection or GroupCurriculumSection || _navigation!.SubjectId > 0 ? Visibility.Collapsed : Visibility.Visible;
        _sections.Visibility = mode is "home" or "center_calendar" or CurriculumSection or GroupCurriculumSection || _navigation!.SubjectId > 0 ? Visibility.Collapsed : Visibility.Visible;
        var modeAllowed = mode is not (GroupCurriculumSection or SubjectCurriculumSection)
            ? _sections.Items.OfType<ComboBoxItem>().FirstOrDefault(i => i.Tag?.ToString() == mode)?.IsEnabled == true
            : Center && Admin
                && (mode == GroupCurriculumSection ? _navigation.CurriculumGroupId : _navigation.SubjectId) > 0
                && AlmanacContract.Supports(_profile, "educationCenterVersion")
                && AlmanacContract.Supports(_profile, "lessonLibraryVersion");
        if (!modeAllowed) throw new DesktopAccessException();

        // The five special views below return before the refresh button is added, so they build
        // their own tools.
        _records.Children.Clear(); _tools.Children.Clear();
        _refresh = () => LoadSectionAsync(mode);
        // Lessons with a subject open shows that subject's lessons; without one it falls through
        // to the general LessonsAsync.
        if (mode == "lessons" && _navigation.SubjectId > 0) return SubjectLessonsAsync(_navigation.SubjectId);
        if (mode == "center_calendar") return CenterCalendarAsync();
        if (mode == CurriculumSection) return CurriculumPreviewAsync();
        if (mode == SubjectCurriculumSection) return SubjectCurriculumAsync();
        if (mode == GroupCurriculumSection) return GroupCurriculumPreviewAsync();
        // Unlike BeginList's refresh, this one asks before discarding unsaved changes, then calls
        // the loader directly.
        ActionButton(_tools, "Освежи", () => Run(async () =>
        {
            if (await ConfirmDiscardAsync()) { _dirty = false; await LoadSectionAsync(mode); }
        }));
        // An unknown mode loads nothing, leaving only the refresh button.
        return mode switch
        {
            "center_setup" => CenterSetupAsync(),
            "center_finance" => CenterFinanceAsync(),
            "center_payers" => CenterPayersAsync(),
            "center_prices" => CenterPricesAsync(),
            "center_help" => CenterHelpAsync(),
            "center_identities" => CenterIdentitiesAsync(),
            "center_publications" => CenterPublicationsAsync(),
            "center_activities" => CenterActivitiesAsync(),
            "center_resources" => CenterResourcesAsync(),
            "center_bulk_attendance" => CenterBulkAttendanceAsync(),
            "center_visits" => CenterVisitsAsync(),
            "center_safety" => CenterSafetyAsync(),
            "security_backups" => BackupsAsync(),
            "security_audit" => SecurityAuditAsync(),
            "privacy_requests" => PrivacyRequestsAsync(),
            "consents" => ConsentsAsync(),
            "guardian_rights" => GuardianRightsAsync(),
            "lifecycle" => LifecycleAsync(),
            "access" => OpenAccessAsync(),
            "home" => HomeAsync(),
            "years" => YearsAsync(),
            "settings" => SettingsAsync(),
            "application" or "admission" or "contract" or "annex" or "termination"
                or "pending" or "dossier" => AdmissionsAsync(mode),
            "templates" => TemplatesAsync(),
            "lessons" => LessonsAsync(),
            "complaints" => ComplaintsAsync(),
            "child_history" => ChildHistoryListAsync(),
            "identities" => IdentitiesAsync(),
            "rooty" => RootyAsync(),
            "support" => OpenSupportAsync(),
            _ => Task.CompletedTask,
        };
    }

    /// <summary>
    /// When reached through Run, _busy is already set, so the request waits in _pendingNavigation
    /// until Run's finally raises it.
    /// </summary>
    private Task OpenAccessAsync()
    {
        if (_busy) _pendingNavigation = "institution_access";
        else OpenRequested?.Invoke(this, "institution_access");
        return Task.CompletedTask;
    }

    /// <summary>
    /// Same deferral as OpenAccessAsync, for the support page.
    /// </summary>
    private Task OpenSupportAsync()
    {
        if (_busy)
        {
            _pendingNavigation = "feedback_tickets";
            return Task.CompletedTask;
        }
        OpenRequested?.Invoke(this, "feedback_tickets");
        return Task.CompletedTask;
    }

    /// <summary>
    /// Returns without running work if busy or disposed, so a Run started inside another Run does
    /// nothing. Exceptions never reach the caller; they end up in the status bar through Error.
    /// </summary>
    private async Task Run(Func<Task> work, bool showLoading = true)
    {
        if (_busy || _disposed) return;
        _busy = true;
        _loading.IsActive = showLoading;
        _loading.Visibility = showLoading ? Visibility.Visible : Visibility.Collapsed;
        // All input stays blocked until work finishes; the curriculum surface, when present, is
        // blocked too.
        _sections.IsEnabled = _tools.IsHitTestVisible = _records.IsHitTestVisible = false;
        _status.IsOpen = false;
        if (_curriculumSurface is not null) _curriculumSurface.IsHitTestVisible = false;
        try { await work(); }
        catch (Exception error) { Error(error); }
        finally
        {
            _busy = false;
            _loading.IsActive = false;
            _loading.Visibility = Visibility.Collapsed;
            // The home spinner is cleared and forgotten after each run.
            if (_homeLoading is not null) { _homeLoading.IsActive = false; _homeLoading.Visibility = Visibility.Collapsed; _homeLoading = null; }
            _sections.IsEnabled = _tools.IsHitTestVisible = _records.IsHitTestVisible = true;
            if (_curriculumSurface is not null) _curriculumSurface.IsHitTestVisible = true;
            // Cleared before raising, so a handler that starts another Run cannot raise the same
            // request twice.
            if (_pendingNavigation is { } requested) { _pendingNavigation = null; OpenRequested?.Invoke(this, requested); }
        }
    }
    /// <summary>
    /// The message is passed through T before it is shown.
    /// </summary>
    private void Error(Exception error)
    {
        _status.Message = T(error.Message);
        _status.Severity = InfoBarSeverity.Error; _status.IsOpen = true;
    }
    /// <summary>
    /// Buttons with the back title are also recorded in _backActions so TryGoBackAsync can find and
    /// run them.
    /// </summary>
    private Button ActionButton(Panel parent, string title, Func<Task> action)
    {
        var button = new Button { Content = T(title), Padding = new Thickness(14, 8, 14, 8) };
        if (title == "Назад") _backActions.Add(button, action);
        button.Click += async (_, _) =>
        {
            await new RunPageAction { title = title, page = this, parent = parent, button = button, action = action }.RunAsync();
        };
        parent.Children.Add(button); return button;
    }
    /// <summary>
    /// List views use the loader as both restore and refresh. This refresh button reloads without
    /// asking to discard changes.
    /// </summary>
    private void BeginList(Func<Task> load)
    {
        RememberView(load);
        _records.Children.Clear(); _tools.Children.Clear(); _refresh = load;
        ActionButton(_tools, "Освежи", () => Run(load));
    }
    private TextBlock Text(string text, double size = 15) => new()
    {
        Text = text, FontSize = size, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true,
    };
    /// <summary>
    /// Appends a styled card to _records and returns its inner stack for the caller to fill; a
    /// blank subtitle is skipped.
    /// </summary>
    private StackPanel Card(string title, string? subtitle = null)
    {
        var stack = new StackPanel { Spacing = 10 };
        stack.Children.Add(Text(title, 19));
        if (!string.IsNullOrWhiteSpace(subtitle)) stack.Children.Add(Text(subtitle));
        _records.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(18), Child = stack });
        return stack;
    }

    /// <summary>
    /// Leaving is refused outright while busy or while any dialog is open; otherwise the user is
    /// asked about unsaved changes.
    /// </summary>
    public Task<bool> CanLeaveAsync() => _busy || _dialogs > 0
        ? Task.FromResult(false)
        : ConfirmDiscardAsync();

    public async Task OpenSettingsAsync() => await SwitchAsync("settings");

    /// <summary>
    /// Returns true only if a save finished without an exception; closing the editor otherwise
    /// returns false.
    /// </summary>
    private async Task<bool> EditAsync(string title, NativeForm form, Func<JObject, Task> save, string primary = "Зачувај",
        bool compactHeader = false, double preferredWidth = 360)
    {
        // A stale record must leave the optimistic editor. Reload and close first;
        // reusing this form after a conflict would allow a later save with a new token.
        Func<Task>? reload = null;
        // The error bar sits at the top of the form. In a compact header it stays collapsed and
        // appears only while it is open.
        var error = new InfoBar { IsClosable = true }; form.Children.Insert(0, error);
        if (compactHeader)
        {
            error.Visibility = Visibility.Collapsed;
            error.RegisterPropertyChangedCallback(InfoBar.IsOpenProperty, (_, _) =>
                error.Visibility = error.IsOpen ? Visibility.Visible : Visibility.Collapsed);
        }
        Func<Task>? suspended = null;
        var saved = false;
        var conflicted = false;
        // One id for the life of this editor, reused across every save attempt and every reopen
        // after a suspension.
        var requestId = Guid.NewGuid().ToString();
        var dialog = new RecordEditorFlyout(
            XamlRoot!, ActualTheme, T(title),
            form, T(primary), T("Откажи"),
            async editor =>
            {
            // After a conflict the form is frozen and further saves do nothing.
            if (conflicted) return;
            form.IsWorking = true; editor.SaveButton.IsEnabled = false;
            try
            {
                var body = form.Values();
                // One idempotency key is scoped to this editor. Dialog retries and
                // multiple draft records use it to detect a committed first attempt
                // whose HTTP response could not be read.
                body["_requestId"] = requestId;
                await save(body); saved = true;
            }
            catch (Exception ex)
            {
                // Every failure is recorded before it is classified.
                DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, ex);
                if (EditConflicts.IsConflict(ex))
                {
                    conflicted = true;
                    EditConflictPresentation.Freeze(form);
                    editor.CancelButton.Content = T("Назад и освежи");
                }
                error.Message = T(ex.Message); error.IsOpen = true; error.Severity = InfoBarSeverity.Error;
                // A timeout or an incomplete response may still mean that the server
                // committed the request. Keeping the primary button available would
                // invite a second independent write with a different request id.
                editor.SaveButton.IsEnabled = !conflicted
                    && ex is not HttpRequestException
                    && ex is not TaskCanceledException
                    && ex is not AlmanacApiException { Uncertain: true };
            }
            finally { form.IsWorking = false; }
            // The editor closes only on success; on failure it stays open with the error shown.
            if (saved) editor.Hide();
            },
            () => form.IsWorking && suspended is null,
            compactHeader,
            preferredWidth: preferredWidth);
        // Lets the form hide the editor to run other work; the loop below runs that work and then
        // shows the same editor again, keeping its state and request id.
        form.SuspendAsync = work =>
        {
            suspended = work;
            dialog.Hide();
            return Task.CompletedTask;
        };
        // While this count is above zero, CanLeaveAsync and both history methods refuse
        // navigation.
        _dialogs++;
        try
        {
            // Repeats until a save succeeds or the editor is closed without a pending suspension.
            do
            {
                suspended = null;
                await dialog.ShowAsync();
                if (suspended is not { } work) break;
                form.IsWorking = false;
                try { await work(); }
                catch (Exception ex) { error.Message = T(ex.Message); error.IsOpen = true; error.Severity = InfoBarSeverity.Error; }
            } while (!saved);
        }
        finally
        {
            form.SuspendAsync = null;
            _dialogs--;
        }
        // Reload happens only after a conflict and uses the current section's refresh delegate. It
        // runs outside Run and only if the user agrees to discard.
        if (conflicted && _refresh is { } currentReload) reload = currentReload;
        if (reload is not null && await ConfirmDiscardAsync()) { _dirty = false; await reload(); }
        return saved;
    }
    /// <summary>
    /// A null row gives id 0 and revision 0. Each call makes a fresh request id, unlike the single
    /// id EditAsync keeps per editor.
    /// </summary>
    private static JObject Request(JObject? row = null) => new()
    {
        ["id"] = row is null ? 0 : row.Value<long>("id"),
        ["revision"] = row is null ? 0 : row.Value<int>("revision"),
        ["requestId"] = Guid.NewGuid().ToString(),
    };
    /// <summary>
    /// An empty year is passed on unchanged to ReadAllAsync.
    /// </summary>
    private Task<List<JObject>> AllAsync(string module, string year = "") => _service!.ReadAllAsync(module, year);
}
