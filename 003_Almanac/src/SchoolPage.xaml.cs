/*
 * Hosts one institution's session: a side NavigationView menu and a ModuleFrame that shows the
 * selected module page. OnNavigatedTo copies the login, institution, language and owner window
 * handle into fields, shows a loading card while the institution profile is warmed, then opens the
 * role-appropriate home page. Menu clicks, page events and mouse back/forward buttons all end in
 * NavigateModule, NavigateHomeAsync or the back/forward helpers, and each move first asks the
 * current page through CanLeaveAsync. After every frame navigation, the Navigated handler tags the
 * page with a menu key and rewires its events, so the menu highlight and language changes can
 * follow the page in view.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Navigation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media.Imaging;
using root;
using System.Linq;
using TranslateX;
using Windows.Storage.Streams;

namespace Almanac;

public sealed partial class SchoolPage : Page
{
    /// <summary>
    /// Login result from the navigation parameter; its User is required by every module navigation,
    /// and each opener returns early while it is null.
    /// </summary>
    private Data_Out_Login? _loginResult;
    /// <summary>
    /// Institution in use; its Role and Company_ID decide which menu items, pages and home layout
    /// are offered.
    /// </summary>
    private User_Connection? _school;
    /// <summary>
    /// Current UI language, passed into every navigation object and reapplied after back/forward
    /// moves because a restored page may still show an older language.
    /// </summary>
    private LanguageX _language;
    /// <summary>
    /// Owner window handle, forwarded unchanged to module pages and the settings flyout.
    /// </summary>
    private IntPtr _ownerHwnd;
    /// <summary>
    /// Reentrancy guard shared by back and forward navigation, so a second button press while a
    /// move is still awaiting CanLeaveAsync is ignored.
    /// </summary>
    private bool _navigatingBack;

    /// <summary>
    /// Raised when a NativeWorkspacePage asks to log out; the host decides what logging out means.
    /// </summary>
    public event EventHandler? LogoutRequested;

    public SchoolPage()
    {
        InitializeComponent();
        // Registered with handledEventsToo set to true, so the extra mouse buttons still navigate
        // when a child control has already handled the pointer press.
        AddHandler(UIElement.PointerPressedEvent,
            new Microsoft.UI.Xaml.Input.PointerEventHandler(async (_, args) =>
            {
                var properties = args.GetCurrentPoint(this).Properties;
                // Only the two extra mouse buttons are handled here; ordinary clicks pass through
                // untouched.
                if (!properties.IsXButton1Pressed && !properties.IsXButton2Pressed) return;
                args.Handled = true;
                // XButton2 is treated as forward and XButton1 as back, the usual mouse button
                // mapping.
                if (properties.IsXButton2Pressed)
                    await NavigateForwardAsync();
                else
                    await NavigateBackAsync();
            }), true);
        // Notification entries can request a module by key, which is routed like a menu click.
        RootyNotifications.OpenRequested += Module_OpenRequested;
        // The label is fixed at this point and replaced with a translated one at the end of
        // ApplyLanguage.
        SchoolNavigationView.MenuItems.Add(new NavigationViewItem
        {
            Tag = "desktop",
            Content = "Работен простор",
            Icon = new SymbolIcon(Symbol.Library)
        });
        // At construction _language still holds its default value, so this label is translated
        // again in ApplyLanguage once the real language is known.
        SchoolNavigationView.MenuItems.Add(new NavigationViewItem
        {
            Tag = "pending_writes",
            Content = KindergartenService.Translate("Незавршени барања", _language),
            Icon = new FontIcon { Glyph = "\uE895" }
        });
        SchoolNavigationView.MenuItems.Add(new NavigationViewItem
        {
            Tag = "desktop_contract",
            Content = KindergartenService.Translate("Верзии и усогласеност", _language),
            Icon = new FontIcon { Glyph = "\uE946" }
        });
        // Tags each page with the menu key it belongs to, so back/forward moves and
        // SelectNavigationItem can find the right menu entry without knowing how the page was
        // opened. NavigateModule and NavigateHomeAsync overwrite Tag after their own Navigate
        // call, so this mapping matters most for back/forward and the Open* handlers.
        ModuleFrame.Navigated += (_, args) =>
        {
            // The switch arms are tested in order and the first match wins. For example, a
            // SchoolModuleNavigation with Section "lessons", ChildId 0 and SubjectId 5 shown in a
            // NativeWorkspacePage skips the ChildId arm and yields "kg_ec_subjects".
            if (ModuleFrame.Content is Page page)
                page.Tag = args.Parameter switch
                {
                    SchoolCategoryNavigation category => category.Key,
                    DiagnosticSessionNavigation diagnosticSession => diagnosticSession.Module,
                    QuizTestNavigation quizTest => quizTest.Module,
                    SchoolModuleNavigation
                    {
                        // These sections belong to the workspace's own desktop home rather than to
                        // a kindergarten menu entry.
                        Section: "consents" or "privacy_requests" or "security_audit" or "security_backups"
                    } when page is NativeWorkspacePage => "desktop_home",
                    SchoolModuleNavigation { Section: { } section, ChildId: > 0 }
                        when page is NativeWorkspacePage => "kg_" + section,
                    SchoolModuleNavigation { SubjectId: > 0 } when page is NativeWorkspacePage => "kg_ec_subjects",
                    SchoolModuleNavigation { Section: { } section } when page is KindergartenPage => "kg_" + section,
                    SchoolModuleNavigation { Section: { } section } when page is KindergartenPortalPage => "kg_" + section,
                    SchoolModuleNavigation { Section: { } section }
                        when page is CenterFamilyPage or CenterStaffPage => section,
                    SchoolModuleNavigation { Section: { } section } when page is RestrictedSchoolPortalPage => section,
                    SchoolModuleNavigation { Section: { } section } => "structure_" + section,
                    _ when page is SchoolHomePage => "home",
                    _ when page is TeachingRecordsPage => "teaching_records",
                    _ when page is RoomsResourcesPage => "rooms_resources",
                    _ when page is OfficialGradesPage => "official_grades",
                    _ when page is TeacherCabinetPage => "teacher_cabinet",
                    _ when page is CurriculumContentPage => "curriculum",
                    _ when page is AdaptivePracticePage => "adaptive_practice",
                    _ when page is HomeworkPage => "homework_assignments",
                    _ when page is SkillAssignmentsPage => "skill_assignments",
                    _ when page is CoTeachingPage => "co_teaching",
                    _ when page is TroubleSpotsPage => "trouble_spots",
                    _ when page is EducationCatalogPage => "education_catalog",
                    _ when page is StudentPortalPage => "student_portal",
                    _ when page is ParentPortalPage => "parent_portal",
                    _ when page is OperationsPage => "operations",
                    _ when page is RosterSyncPage => "roster_sync",
                    _ when page is SecurityCenterPage => "security_center",
                    _ when page is AnalyticsPage => "analytics",
                    _ when page is ImplementationProgressPage => "implementation_progress",
                    _ when page is ActionPlanPage => "action_plan",
                    _ when page is TestLibraryPage => "test_library",
                    _ when page is FeedbackPage => "feedback_tickets",
                    _ => "home"
                };
            // Runs after tagging so the new page's events are connected before the user can act on
            // it.
            AttachNavigation();
        };
    }

    /// <summary>
    /// Connects the events of whatever page is now in the frame to this host. Each subscription
    /// first removes and then re-adds the handler, so a page instance that comes back into the
    /// frame is never subscribed twice.
    /// </summary>
    private void AttachNavigation()
    {
        // Workspace logout, count updates and module requests are forwarded to this page's own
        // handlers.
        if (ModuleFrame.Content is NativeWorkspacePage workspace)
        {
            workspace.LogoutRequested -= WorkspaceLogout;
            workspace.LogoutRequested += WorkspaceLogout;
            workspace.CountsChanged -= Home_CountsChanged;
            workspace.CountsChanged += Home_CountsChanged;
            workspace.OpenRequested -= Module_OpenRequested;
            workspace.OpenRequested += Module_OpenRequested;
        }
        if (ModuleFrame.Content is SchoolHomePage home)
        {
            home.CountsChanged -= Home_CountsChanged;
            home.CountsChanged += Home_CountsChanged;
            // Counts may already have been loaded before this subscription existed, so the current
            // counts are forwarded once right away.
            if (home.Counts.Count > 0) Home_CountsChanged(home, home.Counts);
            home.OpenRequested -= Module_OpenRequested;
            home.OpenRequested += Module_OpenRequested;
        }
        // The kindergarten page can open a child dossier, subject lessons or curricula, all of
        // which open inside a NativeWorkspacePage.
        if (ModuleFrame.Content is KindergartenPage kindergarten)
        {
            kindergarten.InstitutionTypeChanged -= InstitutionTypeChanged;
            kindergarten.InstitutionTypeChanged += InstitutionTypeChanged;
            kindergarten.ChildDossierRequested -= OpenChildDossier;
            kindergarten.ChildDossierRequested += OpenChildDossier;
            kindergarten.SubjectLessonsRequested -= OpenSubjectLessons;
            kindergarten.SubjectLessonsRequested += OpenSubjectLessons;
            kindergarten.SubjectCurriculumRequested -= OpenSubjectCurriculum;
            kindergarten.SubjectCurriculumRequested += OpenSubjectCurriculum;
            kindergarten.GroupCurriculumRequested -= OpenGroupCurriculum;
            kindergarten.GroupCurriculumRequested += OpenGroupCurriculum;
            kindergarten.BackRequested -= BackFromChildDossierAsync;
            kindergarten.BackRequested += BackFromChildDossierAsync;
        }
        // Dossier back requests from the workspace use the same back path as the kindergarten
        // page.
        if (ModuleFrame.Content is NativeWorkspacePage nativeWorkspace)
        {
            nativeWorkspace.ChildDossierBackRequested -= BackFromChildDossierAsync;
            nativeWorkspace.ChildDossierBackRequested += BackFromChildDossierAsync;
        }
        if (ModuleFrame.Content is SchoolCategoryPage category)
        {
            category.OpenRequested -= Module_OpenRequested;
            category.OpenRequested += Module_OpenRequested;
        }
    }
    /// <summary>
    /// Opens a child dossier for the given module and id in the workspace, but only with a loaded
    /// session and after the current page agrees to be left.
    /// </summary>
    private async void OpenChildDossier(string module, long id)
    {
        if (_school is null || _loginResult?.User is not { } user || !await CanLeaveAsync()) return;
        ModuleFrame.Navigate(typeof(NativeWorkspacePage),
            new SchoolModuleNavigation(user, _school, _language, _ownerHwnd, module, id));
    }
    private async void OpenSubjectLessons(long subjectId)
    {
        // Non-positive ids are ignored, as are calls made before the session is loaded.
        if (subjectId <= 0 || _school is null || _loginResult?.User is not { } user
            || !await CanLeaveAsync()) return;
        ModuleFrame.Navigate(typeof(NativeWorkspacePage),
            new SchoolModuleNavigation(user, _school, _language, _ownerHwnd, "lessons") { SubjectId = subjectId });
    }
    private async void OpenSubjectCurriculum(long subjectId)
    {
        if (subjectId <= 0 || _school is null || _loginResult?.User is not { } user
            || !await CanLeaveAsync()) return;
        ModuleFrame.Navigate(typeof(NativeWorkspacePage),
            new SchoolModuleNavigation(user, _school, _language, _ownerHwnd, "subject_curriculum_preview")
            { SubjectId = subjectId });
    }
    private async void OpenGroupCurriculum(long groupId)
    {
        if (groupId <= 0 || _school is null || _loginResult?.User is not { } user
            || !await CanLeaveAsync()) return;
        // No section is given here; the group to show is carried only by CurriculumGroupId.
        ModuleFrame.Navigate(typeof(NativeWorkspacePage),
            new SchoolModuleNavigation(user, _school, _language, _ownerHwnd)
            { CurriculumGroupId = groupId });
    }
    /// <summary>
    /// Dossier back requests reuse normal back navigation, without the option to leave the window.
    /// </summary>
    private Task BackFromChildDossierAsync() => NavigateBackAsync();
    private void Module_OpenRequested(object? sender, string key) => NavigateModule(key);
    private void WorkspaceLogout(object? sender, EventArgs e) => LogoutRequested?.Invoke(this, EventArgs.Empty);
    /// <summary>
    /// A change of institution type alters the identity label, menu visibility and home page, so
    /// the language pass is rerun before returning home.
    /// </summary>
    private void InstitutionTypeChanged(object? sender, EventArgs e)
    {
        ApplyLanguage(_language);
        NavigateHome();
    }
    /// <summary>
    /// Re-raises counts with this page as sender, so the host sees a single source.
    /// </summary>
    private void Home_CountsChanged(object? sender, IReadOnlyList<SchoolCount> counts) => CountsChanged?.Invoke(this, counts);

    public event EventHandler<IReadOnlyList<SchoolCount>>? CountsChanged;
    /// <summary>
    /// Raised only when back navigation is already at the home root and window exit is allowed.
    /// </summary>
    public event EventHandler? BackRequested;
    public event EventHandler? SchoolSettingsRequested;

    /// <summary>
    /// Loads the session from a SchoolNavigation parameter; any other parameter leaves the page as
    /// it is.
    /// </summary>
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolNavigation navigation) return;
        _loginResult = navigation.LoginResult;
        _school = navigation.School;
        _language = navigation.Language;
        _ownerHwnd = navigation.OwnerHwnd;
        // Identity and language are applied before the slow work, so the header shows the
        // institution while loading.
        SchoolNavigationView.SelectedItem = SchoolHomeMenuItem;
        ApplySchoolIdentity();
        ApplyLanguage(_language);
        // The menu is disabled and the frame hidden so nothing can be opened until the home page
        // reports that it is ready.
        SchoolNavigationView.IsEnabled = false;
        ModuleFrame.Opacity = 0;
        InstitutionLoadingCard.SetDescription("Се вчитува профилот на установата…");
        InstitutionLoadingCard.IsLoading = true;
        try
        {
            // Warm the institution profile before replacing the loading placeholder.
            try
            {
                // Any failure of this warm-up is ignored on purpose; opening continues either way,
                // and the home page loads its own data.
                await new KindergartenService(navigation.LoginResult.User, _school)
                    .SendAsync("profile");
            }
            catch
            {
            }
            // Applied again because the warm-up may have changed what the translation and identity
            // helpers return.
            ApplyLanguage(_language);
            // The logo loads in the background and does not hold up opening; LoadSchoolImageAsync
            // handles its own errors.
            _ = LoadSchoolImageAsync(_school.Logo);
            RootyNotifications.Configure(navigation.LoginResult.User, _school.Company_ID, _language,
                KindergartenService.IsEducationCenter(_school.Company_ID),
                SchoolModuleAccess.IsAdministrator(_school.Role));
            ApplySchoolIdentity();
            // leaveApproved skips the CanLeaveAsync check because no module page exists yet, and
            // opening makes the call wait until a workspace home finishes loading.
            await NavigateHomeAsync(leaveApproved: true, opening: true);
        }
        finally
        {
            // Runs even if opening throws, so the page never stays disabled and hidden.
            ModuleFrame.Opacity = 1;
            InstitutionLoadingCard.IsLoading = false;
            SchoolNavigationView.IsEnabled = true;
        }
    }

    /// <summary>
    /// Pushes a language to the page chrome, the menu, the notification area and the page in the
    /// frame. It also recomputes which menu items are visible for the institution's role, so it is
    /// called after any change that can affect access.
    /// </summary>
    public void ApplyLanguage(LanguageX language)
    {
        _language = language;
        ApplySchoolIdentity();
        InstitutionLoadingCard.UiLanguage = language;
        // Arabic switches the whole page to right-to-left layout; every other language uses
        // left-to-right.
        FlowDirection = language == LanguageX.Arapski
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        SchoolHomeMenuItem.Content = LocalizationService.Get(language, "SchoolHome");
        foreach (var item in SchoolNavigationView.MenuItems.OfType<NavigationViewItem>()
                     .Where(i => i.Tag?.ToString() == "pending_writes"))
            item.Content = KindergartenService.Translate("Незавршени барања", language);
        foreach (var item in SchoolNavigationView.MenuItems.OfType<NavigationViewItem>()
                     .Where(i => i.Tag?.ToString() == "desktop_contract"))
            item.Content = KindergartenService.Translate("Верзии и усогласеност", language);
        // Notifications are reconfigured so they also switch language; this is skipped until a
        // session exists.
        if (_school is not null && _loginResult?.User is { } refreshedUser)
            RootyNotifications.Configure(refreshedUser, _school.Company_ID, language,
                KindergartenService.IsEducationCenter(_school.Company_ID),
                SchoolModuleAccess.IsAdministrator(_school.Role));

        SchoolStructureMenuItem.Content = LocalizationService.Get(language, "SchoolStructure");
        TeachingMenuItem.Content = LocalizationService.Get(language, "TeachingAndLearning");
        AssessmentMenuItem.Content = LocalizationService.Get(language, "AssessmentAndProgress");
        PeopleMenuItem.Content = LocalizationService.Get(language, "PeopleAndPortals");
        ManagementMenuItem.Content = LocalizationService.Get(language, "SchoolManagement");
        ReportsMenuItem.Content = LocalizationService.Get(language, "Reports");
        SecurityMenuItem.Content = LocalizationService.Get(language, "SecurityAndPrivacy");
        FeedbackMenuItem.Content = KindergartenService.Translate("Поддршка и тикети", language);
        KindergartenMenuItem.Content = KindergartenService.Translate("Градинка", language);

        // Visible menu keys are the home catalog cards for this role and institution; with no
        // institution the set is empty and every item except "home" collapses.
        var availableModules = _school is null
            ? []
            : SchoolNavigationCatalog.Home(_school.Role, _school.Company_ID).Select(card => card.Key).ToHashSet();
        // The two diagnostic entries open dialogs instead of catalog modules, so they are added
        // only when the policy allows diagnostics.
        if (_school is not null && DesktopAccessPolicy.Allows(_school.Role, "diagnostics"))
        {
            availableModules.Add("pending_writes");
            availableModules.Add("desktop_contract");
        }
        // An item stays visible only if its tag is "home" or an available key. Items without a
        // string tag are checked as an empty key, so they collapse unless "" is in the set.
        foreach (var item in SchoolNavigationView.MenuItems.OfType<NavigationViewItem>())
            item.Visibility = item.Tag as string != "home" && !availableModules.Contains(item.Tag as string ?? "")
                ? Visibility.Collapsed
                : Visibility.Visible;
        // The settings button is shown only to roles allowed "governance", the same check
        // SchoolSettings_Click makes.
        SchoolSettingsButton.Visibility = _school is not null &&
            DesktopAccessPolicy.Allows(_school.Role, "governance")
            ? Visibility.Visible : Visibility.Collapsed;
        var settingsLabel = KindergartenService.Translate("Поставки на установата", language);
        AutomationProperties.SetName(SchoolSettingsButton, settingsLabel);
        ToolTipService.SetToolTip(SchoolSettingsButton, settingsLabel);

        // Each module page type receives the language separately; a page type missing from this
        // list would keep its old language until it is reopened.
        if (ModuleFrame.Content is SchoolHomePage schoolHome) schoolHome.ApplyLanguage(language);
        if (ModuleFrame.Content is SchoolCategoryPage schoolCategory) schoolCategory.ApplyLanguage(language);
        if (ModuleFrame.Content is SchoolStructurePage schoolStructure) schoolStructure.ApplyLanguage(language);
        if (ModuleFrame.Content is FeedbackPage feedback) feedback.ApplyLanguage(language);
        if (ModuleFrame.Content is TeachingRecordsPage teachingRecords) teachingRecords.ApplyLanguage(language);
        if (ModuleFrame.Content is RoomsResourcesPage roomsResources) roomsResources.ApplyLanguage(language);
        if (ModuleFrame.Content is OfficialGradesPage officialGrades) officialGrades.ApplyLanguage(language);
        if (ModuleFrame.Content is CoTeachingPage coTeaching) coTeaching.ApplyLanguage(language);
        if (ModuleFrame.Content is TroubleSpotsPage troubleSpots) troubleSpots.ApplyLanguage(language);
        if (ModuleFrame.Content is TeacherCabinetPage teacherCabinet) teacherCabinet.ApplyLanguage(language);
        if (ModuleFrame.Content is HomeworkPage homework) homework.ApplyLanguage(language);
        if (ModuleFrame.Content is StudentPortalPage studentPortal) studentPortal.ApplyLanguage(language);
        if (ModuleFrame.Content is ParentPortalPage parentPortal) parentPortal.ApplyLanguage(language);
        if (ModuleFrame.Content is OperationsPage operations) operations.ApplyLanguage(language);
        if (ModuleFrame.Content is SkillAssignmentsPage skillAssignments) skillAssignments.ApplyLanguage(language);
        if (ModuleFrame.Content is EducationCatalogPage educationCatalog) educationCatalog.ApplyLanguage(language);
        if (ModuleFrame.Content is CurriculumContentPage curriculumContent) curriculumContent.ApplyLanguage(language);
        if (ModuleFrame.Content is AdaptivePracticePage adaptivePractice) adaptivePractice.ApplyLanguage(language);
        if (ModuleFrame.Content is DiagnosticSessionPage diagnosticSession) diagnosticSession.ApplyLanguage(language);
        if (ModuleFrame.Content is ActionPlanPage actionPlan) actionPlan.ApplyLanguage(language);
        if (ModuleFrame.Content is QuizTestPage quizTest) quizTest.ApplyLanguage(language);
        if (ModuleFrame.Content is TestLibraryPage testLibrary) testLibrary.ApplyLanguage(language);
        if (ModuleFrame.Content is RosterSyncPage rosterSync) rosterSync.ApplyLanguage(language);
        if (ModuleFrame.Content is SecurityCenterPage securityCenter) securityCenter.ApplyLanguage(language);
        if (ModuleFrame.Content is AnalyticsPage analytics) analytics.ApplyLanguage(language);
        if (ModuleFrame.Content is ImplementationProgressPage progress) progress.ApplyLanguage(language);
        if (ModuleFrame.Content is KindergartenPage kindergarten) kindergarten.ApplyLanguage(language);
        if (ModuleFrame.Content is KindergartenPortalPage kindergartenPortal) kindergartenPortal.ApplyLanguage(language);
        if (ModuleFrame.Content is CenterStaffPage centerStaff) centerStaff.ApplyLanguage(language);
        if (ModuleFrame.Content is CenterFamilyPage centerFamily) centerFamily.ApplyLanguage(language);
        if (ModuleFrame.Content is InstitutionAccessPage institutionAccess) institutionAccess.ApplyLanguage(language);
        if (ModuleFrame.Content is RestrictedSchoolPortalPage restrictedPortal) restrictedPortal.ApplyLanguage(language);
        if (ModuleFrame.Content is NativeWorkspacePage workspace) workspace.ApplyLanguage(language);
        // Translates the workspace item that the constructor labelled with its fixed text.
        foreach (var item in SchoolNavigationView.MenuItems.OfType<NavigationViewItem>().Where(i => i.Tag as string == "desktop"))
            item.Content = KindergartenService.Translate("Работен простор", language);
    }

    /// <summary>
    /// Fills the header from _school; with no institution the previous text stays.
    /// </summary>
    private void ApplySchoolIdentity()
    {
        if (_school is null) return;
        // An institution that is an education center is labelled as such even if it also counts as
        // a kindergarten, because that check comes first.
        SchoolTypeText.Text = KindergartenService.Translate(
            KindergartenService.IsEducationCenter(_school.Company_ID) ? "Образовен центар" :
            KindergartenService.IsKindergarten(_school.Company_ID) ? "Детска градинка" : "Училиште",
            _language);
        // Falls back to the Database value when the short name is blank, and to an empty string
        // when that is null too.
        SchoolNameText.Text = string.IsNullOrWhiteSpace(_school.Short_Name)
            ? _school.Database ?? string.Empty : _school.Short_Name;
        SchoolLocationText.Text = LocalizationService.RoleName(_school, _language);
        // The location line collapses when the role name is empty, so no blank line is left in the
        // header.
        SchoolLocationText.Visibility = string.IsNullOrWhiteSpace(SchoolLocationText.Text)
            ? Visibility.Collapsed : Visibility.Visible;
    }

    /// <summary>
    /// Used after institution settings change: it redraws the header text and reloads the logo.
    /// </summary>
    public void RefreshSchoolIdentity()
    {
        ApplySchoolIdentity();
        _ = LoadSchoolImageAsync(_school?.Logo);
    }

    public event EventHandler? SchoolIdentityChanged;

    /// <summary>
    /// Shows the logo from a base64 string, either plain or as a data URI. The fallback glyph is
    /// shown first, so an empty value or any decoding failure never leaves the previous
    /// institution's image on screen.
    /// </summary>
    private async Task LoadSchoolImageAsync(string? rawValue)
    {
        SchoolImage.Source = null;
        SchoolFallbackGlyph.Visibility = Visibility.Visible;
        if (string.IsNullOrWhiteSpace(rawValue)) return;
        try
        {
            var payload = rawValue;
            var comma = payload.IndexOf(',');
            // For a data URI such as "data:image/png;base64,AAAA", everything after the first
            // comma is kept; a value without the "data:" prefix is decoded as it is.
            if (payload.StartsWith("data:", StringComparison.OrdinalIgnoreCase) && comma >= 0)
                payload = payload[(comma + 1)..];
            // Throws on text that is not valid base64, which lands in the catch below and keeps
            // the glyph.
            var bytes = Convert.FromBase64String(payload);
            using var stream = new InMemoryRandomAccessStream();
            using (var writer = new DataWriter(stream))
            {
                writer.WriteBytes(bytes);
                await writer.StoreAsync();
                await writer.FlushAsync();
                // Detaching stops the writer's disposal from closing the stream that the bitmap
                // still has to read.
                writer.DetachStream();
            }
            // Writing leaves the position at the end, so the stream is rewound before the bitmap
            // reads it.
            stream.Seek(0);
            var bitmap = new BitmapImage();
            await bitmap.SetSourceAsync(stream);
            SchoolImage.Source = bitmap;
            SchoolFallbackGlyph.Visibility = Visibility.Collapsed;
        }
        catch
        {
            SchoolImage.Source = null;
            SchoolFallbackGlyph.Visibility = Visibility.Visible;
        }
    }
    /// <summary>
    /// Only the menu's back button may ask the host to leave the page when the frame is already at
    /// its home root.
    /// </summary>
    private async void SchoolNavigation_BackRequested(NavigationView sender,
        NavigationViewBackRequestedEventArgs args) => await NavigateBackAsync(allowWindowExit: true);

    /// <summary>
    /// Moves forward, first inside the workspace's own history and then in the frame's history.
    /// </summary>
    private async Task NavigateForwardAsync()
    {
        if (_navigatingBack) return;
        _navigatingBack = true;
        try
        {
            // A workspace that moves forward internally consumes the request, so the frame does
            // not move too.
            if (ModuleFrame.Content is NativeWorkspacePage workspace &&
                await workspace.TryGoForwardAsync()) return;
            if (!ModuleFrame.CanGoForward || !await CanLeaveAsync()) return;
            ModuleFrame.GoForward();
            // The restored page may have been created under another language, and its Tag decides
            // which menu item to highlight.
            ApplyLanguage(_language);
            SelectNavigationItem((ModuleFrame.Content as Page)?.Tag as string ?? "home");
        }
        finally { _navigatingBack = false; }
    }

    /// <summary>
    /// Back navigation in priority order: the workspace's internal history, then the frame's back
    /// stack, then the home page, and finally a request to the host if allowWindowExit is set. For
    /// example, a mouse back press on the home page with an empty back stack does nothing, while
    /// the menu back button raises BackRequested there.
    /// </summary>
    private async Task NavigateBackAsync(bool allowWindowExit = false)
    {
        if (_navigatingBack) return;
        _navigatingBack = true;
        try
        {
            if (ModuleFrame.Content is NativeWorkspacePage workspace &&
                await workspace.TryGoBackAsync()) return;
            // Checked once for both the frame back move and the jump home, so the user is asked at
            // most once.
            if (!await CanLeaveAsync()) return;
            if (ModuleFrame.CanGoBack)
            {
                ModuleFrame.GoBack();
                ApplyLanguage(_language);
                SelectNavigationItem((ModuleFrame.Content as Page)?.Tag as string ?? "home");
            }
            else if (ModuleFrame.Content is not SchoolHomePage &&
                     (ModuleFrame.Content as Page)?.Tag as string is not "home")
                NavigateHome(leaveApproved: true);
            else if (allowWindowExit)
                BackRequested?.Invoke(this, EventArgs.Empty);
        }
        finally { _navigatingBack = false; }
    }

    /// <summary>
    /// Menu items without a string tag cannot be mapped to a module and are ignored.
    /// </summary>
    private void SchoolNavigation_ItemInvoked(NavigationView sender, NavigationViewItemInvokedEventArgs args)
    {
        if (args.InvokedItemContainer is not NavigationViewItem item || item.Tag is not string key) return;
        NavigateModule(key);
    }

    /// <summary>
    /// Opens the module named by key after the current page agrees to be left, unless leaveApproved
    /// says that was already asked. The branches are tried in order and the first match navigates,
    /// so a specific key must be placed before a broader prefix branch that would also match it.
    /// </summary>
    private async void NavigateModule(string key, bool leaveApproved = false)
    {
        if (_school is not null && (leaveApproved || await CanLeaveAsync()))
        {
            // The compatibility view is a dialog, not a page; after it closes, the highlight
            // returns to the page still in the frame.
            if (key == "desktop_contract")
            {
                await DesktopCompatibilityDialog.ShowAsync(_school.Company_ID ?? "", XamlRoot,
                    ActualTheme, _language);
                SelectNavigationItem((ModuleFrame.Content as Page)?.Tag as string ?? "home");
                return;
            }
            if (key == "pending_writes" && _loginResult?.User is { } diagnosticUser)
            {
                // A true result from the pending-writes dialog sends the user home; otherwise the
                // previous selection is restored.
                if (await PendingWritesDialog.ShowAsync(diagnosticUser, _school, XamlRoot, ActualTheme,
                    _language)) NavigateHome(leaveApproved: true);
                else SelectNavigationItem((ModuleFrame.Content as Page)?.Tag as string ?? "home");
                return;
            }
            // Keys that are home catalog cards are categories; "home" is excluded because it has
            // its own handling.
            if (key != "home" && SchoolNavigationCatalog.Home(_school.Role, _school.Company_ID)
                    .Any(card => card.Key == key))
            {
                var items = SchoolNavigationCatalog.ForCategory(_school.Role, key, _school.Company_ID);
                // A category with exactly one item skips the category page and opens that item
                // directly, with leave approval already granted.
                if (items.Count == 1) NavigateModule(items[0].Key, leaveApproved: true);
                else
                {
                    ModuleFrame.Navigate(typeof(SchoolCategoryPage),
                        new SchoolCategoryNavigation(key,
                            SchoolNavigationCatalog.CategoryTitle(key), items, _language));
                    if (ModuleFrame.Content is Page categoryPage) categoryPage.Tag = key;
                    SelectNavigationItem(key);
                }
                return;
            }
            // This key opens a workspace section only for an education center administrator; for
            // anyone else it does nothing.
            if (key == "desktop_rooty")
            {
                if (KindergartenService.IsEducationCenter(_school.Company_ID)
                    && SchoolModuleAccess.IsAdministrator(_school.Role) && _loginResult?.User is { } rootyUser)
                    ModuleFrame.Navigate(typeof(NativeWorkspacePage),
                        new SchoolModuleNavigation(rootyUser, _school, _language, _ownerHwnd, "rooty"));
                return;
            }
            // Any other key the role cannot open is dropped silently.
            if (key != "home" && !SchoolNavigationCatalog.CanOpen(_school.Role, key)) return;
            // Non-administrators of an education center are sent to their role home instead of the
            // desktop workspace home.
            if (key == "desktop_home" && KindergartenService.IsEducationCenter(_school.Company_ID)
                && !SchoolModuleAccess.IsAdministrator(_school.Role))
            {
                NavigateHome(leaveApproved: true);
                return;
            }
            if (key == "center_staff" && KindergartenService.IsEducationCenter(_school.Company_ID)
                && _school.Role == User_Role.Teacher && _loginResult?.User is { } centerStaffUser)
                ModuleFrame.Navigate(typeof(CenterStaffPage), new SchoolModuleNavigation(centerStaffUser,
                    _school, _language, _ownerHwnd, key));
            else if (key == "center_family" && KindergartenService.IsEducationCenter(_school.Company_ID)
                     && _school.Role is User_Role.Parent or User_Role.Student
                     && _loginResult?.User is { } centerFamilyUser)
                ModuleFrame.Navigate(typeof(CenterFamilyPage), new SchoolModuleNavigation(centerFamilyUser,
                    _school, _language, _ownerHwnd, key));
            else if (key == "institution_access" && _loginResult?.User is { } accessUser)
                ModuleFrame.Navigate(typeof(InstitutionAccessPage), new SchoolModuleNavigation(accessUser,
                    _school, _language, _ownerHwnd, key));
            else if (key == "desktop_home" && _loginResult?.User is { } desktopUser)
                ModuleFrame.Navigate(typeof(NativeWorkspacePage),
                    new SchoolModuleNavigation(desktopUser, _school, _language, _ownerHwnd, "home"));
            else if (!KindergartenService.IsKindergarten(_school.Company_ID)
                     && !KindergartenService.IsEducationCenter(_school.Company_ID)
                     && !SchoolModuleAccess.IsAdministrator(_school.Role)
                     && (_school.Role is User_Role.Student or User_Role.Parent
                         || (_school.Role == User_Role.Teacher && key == "teacher_attendance"))
                     && SchoolPortalContract.InitialSection(_school.Role, key) is not null
                     && _loginResult?.User is { } portalUser)
                ModuleFrame.Navigate(typeof(RestrictedSchoolPortalPage),
                    new SchoolModuleNavigation(portalUser, _school, _language, _ownerHwnd, key));
            else if (key == "kg_consents" && _loginResult?.User is { } diagnosticsUser)
                ModuleFrame.Navigate(typeof(NativeWorkspacePage),
                    new SchoolModuleNavigation(diagnosticsUser, _school, _language, _ownerHwnd, "consents"));
            else if (key is "kg_daily" or "kg_identities" && _loginResult?.User is { } kindergartenPortalUser)
                ModuleFrame.Navigate(typeof(KindergartenPortalPage),
                    new SchoolModuleNavigation(kindergartenPortalUser, _school, _language, _ownerHwnd,
                        key["kg_".Length..]));
            else if (key.StartsWith("kg_") && _loginResult?.User is { } user)
                ModuleFrame.Navigate(typeof(KindergartenPage),
                    new SchoolModuleNavigation(user, _school, _language, _ownerHwnd, key[3..]));
            else if (key == "home")
                NavigateHome(leaveApproved: true);
            else if (key.StartsWith("structure_", StringComparison.Ordinal) &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } structureUser)
                ModuleFrame.Navigate(typeof(SchoolStructurePage),
                    new SchoolModuleNavigation(structureUser, _school, _language, _ownerHwnd, key["structure_".Length..]));
            else if (key == "feedback_tickets" && _school is not null &&
                     _loginResult?.User is { } feedbackUser)
                ModuleFrame.Navigate(typeof(FeedbackPage), ModuleFrame.Content is CurriculumContentPage currentCurriculum
                    ? new FeedbackNavigation(feedbackUser, _school, _language, "almanac:curriculum-content",
                        "Наставна содржина", "Almanac / Curriculum content", currentCurriculum.CreateFeedbackSnapshot())
                    : new FeedbackNavigation(feedbackUser, _school, _language, "almanac.school",
                        _school.Short_Name ?? string.Empty, "school/home", null));
            else if (key == "teaching_records" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } teachingUser)
                ModuleFrame.Navigate(SchoolWorkspaceService.CanOpen(_school.Role, key)
                        ? typeof(TeachingRecordsPage) : typeof(AdaptivePracticePage),
                    new SchoolModuleNavigation(teachingUser, _school, _language, _ownerHwnd));
            else if (key == "rooms_resources" && _school is not null &&
                     SchoolModuleAccess.IsAdministrator(_school.Role) &&
                     _loginResult?.User is { } roomsUser)
                ModuleFrame.Navigate(typeof(RoomsResourcesPage),
                    new SchoolModuleNavigation(roomsUser, _school, _language, _ownerHwnd));
            else if (key == "official_grades" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } gradesUser)
                ModuleFrame.Navigate(typeof(OfficialGradesPage),
                    new SchoolModuleNavigation(gradesUser, _school, _language, _ownerHwnd));
            else if (key == "co_teaching" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } coTeachingUser)
                ModuleFrame.Navigate(typeof(CoTeachingPage),
                    new SchoolModuleNavigation(coTeachingUser, _school, _language, _ownerHwnd));
            else if (key == "trouble_spots" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } troubleSpotsUser)
                ModuleFrame.Navigate(typeof(TroubleSpotsPage),
                    new SchoolModuleNavigation(troubleSpotsUser, _school, _language, _ownerHwnd));
            else if (key == "teacher_cabinet" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } teacherCabinetUser)
                ModuleFrame.Navigate(typeof(TeacherCabinetPage),
                    new SchoolModuleNavigation(teacherCabinetUser, _school, _language, _ownerHwnd));
            else if (key == "homework_assignments" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } homeworkUser)
                ModuleFrame.Navigate(typeof(HomeworkPage),
                    new SchoolModuleNavigation(homeworkUser, _school, _language, _ownerHwnd));
            else if (key == "student_portal" && _school is not null &&
                     SchoolModuleAccess.CanOpenStudentPortal(_school.Role) &&
                     _loginResult?.User is { } studentPortalUser)
                ModuleFrame.Navigate(typeof(StudentPortalPage),
                    new SchoolModuleNavigation(studentPortalUser, _school, _language, _ownerHwnd));
            else if (key == "parent_portal" && _school is not null &&
                     SchoolModuleAccess.CanOpenParentPortal(_school.Role) &&
                     _loginResult?.User is { } parentPortalUser)
                ModuleFrame.Navigate(typeof(ParentPortalPage),
                    new SchoolModuleNavigation(parentPortalUser, _school, _language, _ownerHwnd));
            else if (key == "operations" && _school is not null &&
                     SchoolModuleAccess.IsAdministrator(_school.Role) &&
                     _loginResult?.User is { } operationsUser)
                ModuleFrame.Navigate(typeof(OperationsPage),
                    new SchoolModuleNavigation(operationsUser, _school, _language, _ownerHwnd));
            else if (key == "skill_assignments" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } skillAssignmentsUser)
                ModuleFrame.Navigate(typeof(SkillAssignmentsPage),
                    new SchoolModuleNavigation(skillAssignmentsUser, _school, _language, _ownerHwnd));
            else if (key == "education_catalog" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } educationCatalogUser)
                ModuleFrame.Navigate(typeof(EducationCatalogPage),
                    new SchoolModuleNavigation(educationCatalogUser, _school, _language, _ownerHwnd));
            else if (key == "curriculum" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } curriculumUser)
                ModuleFrame.Navigate(typeof(CurriculumContentPage),
                    new SchoolModuleNavigation(curriculumUser, _school, _language, _ownerHwnd));
            else if (key == "adaptive_practice" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } adaptiveUser)
                ModuleFrame.Navigate(typeof(AdaptivePracticePage),
                    new SchoolModuleNavigation(adaptiveUser, _school, _language, _ownerHwnd));
            else if ((key == "benchmark_diagnostics" || key == "realtime_diagnostics" ||
                      key == "universal_screener") && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } diagnosticSessionUser)
                ModuleFrame.Navigate(typeof(DiagnosticSessionPage),
                    new DiagnosticSessionNavigation(diagnosticSessionUser, _school, _language, key));
            else if (key == "action_plan" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } actionPlanUser)
                ModuleFrame.Navigate(typeof(ActionPlanPage),
                    new SchoolModuleNavigation(actionPlanUser, _school, _language, _ownerHwnd));
            else if ((key == "teacher_quizzes" || key == "admin_tests") && _school is not null &&
                     (key == "teacher_quizzes" ? SchoolWorkspaceService.CanOpen(_school.Role, key) :
                      SchoolModuleAccess.IsAdministrator(_school.Role)) &&
                     _loginResult?.User is { } quizTestUser)
                ModuleFrame.Navigate(typeof(QuizTestPage),
                    new QuizTestNavigation(quizTestUser, _school, _language, key));
            else if (key == "test_library" && _school is not null &&
                     SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } libraryUser)
                ModuleFrame.Navigate(typeof(TestLibraryPage),
                    new SchoolModuleNavigation(libraryUser, _school, _language, _ownerHwnd));
            else if (key == "roster_sync" && _school is not null &&
                     SchoolModuleAccess.IsAdministrator(_school.Role) &&
                     _loginResult?.User is { } rosterUser)
                ModuleFrame.Navigate(typeof(RosterSyncPage),
                    new SchoolModuleNavigation(rosterUser, _school, _language, _ownerHwnd));
            else if (key == "security_center" && _school is not null &&
                     SchoolModuleAccess.IsAdministrator(_school.Role) &&
                     _loginResult?.User is { } securityUser)
                ModuleFrame.Navigate(typeof(SecurityCenterPage),
                    new SchoolModuleNavigation(securityUser, _school, _language, _ownerHwnd));
            else if (key == "analytics" && _school is not null && SchoolWorkspaceService.CanOpen(_school.Role, key) &&
                     _loginResult?.User is { } analyticsUser)
                ModuleFrame.Navigate(typeof(AnalyticsPage), new SchoolModuleNavigation(analyticsUser,
                    _school, _language, _ownerHwnd));
            else if (key == "implementation_progress")
                ModuleFrame.Navigate(typeof(ImplementationProgressPage), _language);
            // Tags the page now in the frame with the invoked key, replacing the Navigated
            // mapping, and highlights the matching menu entry.
            if (ModuleFrame.Content is Page selectedPage) selectedPage.Tag = key;
            SelectNavigationItem(key);
        }
    }

    /// <summary>
    /// Highlights the menu entry for key: first a child item with that exact tag under any
    /// top-level menu or footer item, otherwise the top-level item of its category. Child items are
    /// searched only one level deep.
    /// </summary>
    private void SelectNavigationItem(string key)
    {
        // Keys without a catalog category are treated as their own category.
        var category = SchoolNavigationCatalog.CategoryFor(key) ?? key;
        var topLevelItems = SchoolNavigationView.MenuItems.OfType<NavigationViewItem>().Concat(
            SchoolNavigationView.FooterMenuItems.OfType<NavigationViewItem>());
        var selected = topLevelItems
            .SelectMany(item => item.MenuItems.OfType<NavigationViewItem>())
            .FirstOrDefault(item => item.Tag as string == key);
        // Education-center category keys, and the kindergarten profile in an education center,
        // highlight the home item. If nothing matches, FirstOrDefault yields null and the
        // selection is cleared.
        SchoolNavigationView.SelectedItem = selected ?? (category == "education_center" ||
            (key == "kg_profile" && KindergartenService.IsEducationCenter(_school?.Company_ID))
                ? SchoolHomeMenuItem
                : topLevelItems.FirstOrDefault(item => item.Tag as string == category));
    }

    public Task RefreshNotificationsAsync() => RootyNotifications.RefreshAsync();

    /// <summary>
    /// Only these page types can block leaving, for example while they hold unsaved edits; any
    /// other content lets navigation go ahead at once.
    /// </summary>
    public Task<bool> CanLeaveAsync() => ModuleFrame.Content switch
    {
        NativeWorkspacePage workspace => workspace.CanLeaveAsync(),
        KindergartenPage kindergarten => kindergarten.CanLeaveAsync(),
        InstitutionAccessPage access => access.CanLeaveAsync(),
        CenterStaffPage centerStaff => centerStaff.CanLeaveAsync(),
        CenterFamilyPage centerFamily => centerFamily.CanLeaveAsync(),
        _ => Task.FromResult(true)
    };

    /// <summary>
    /// Lets a workspace finish or cancel pending work before a language switch; other pages always
    /// agree.
    /// </summary>
    internal Task<bool> PrepareLanguageChangeAsync() =>
        ModuleFrame.Content is NativeWorkspacePage workspace
            ? workspace.PrepareLanguageChangeAsync() : Task.FromResult(true);

    /// <summary>
    /// Fire-and-forget wrapper for callers that cannot await, such as event handlers.
    /// </summary>
    private async void NavigateHome(bool leaveApproved = false) => await NavigateHomeAsync(leaveApproved);

    /// <summary>
    /// Opens the role-appropriate home page and clears the back stack, so home becomes the root of
    /// frame history.
    /// </summary>
    private async Task NavigateHomeAsync(bool leaveApproved, bool opening = false)
    {
        if (_school is null || _loginResult?.User is not { } user) return;
        if (!leaveApproved && !await CanLeaveAsync()) return;
        // An unknown role gets a plain message page set directly as content, which adds no history
        // entry and raises no Navigated event.
        if (!DesktopAccessPolicy.Known(_school.Role))
        {
            ModuleFrame.Content = new Page { Content = new TextBlock
            {
                Text = KindergartenService.Translate(
                    "Немате право за оваа задача со избраната улога. Потребно е соодветно серверско овластување.",
                    _language), TextWrapping = TextWrapping.Wrap, Margin = new(28)
            } };
            return;
        }
        SchoolNavigationView.SelectedItem = SchoolHomeMenuItem;
        // Education center teachers use the staff page as home, and parents and students use the
        // family page; both are tagged "home" so back navigation treats them as the root.
        if (KindergartenService.IsEducationCenter(_school.Company_ID) && _school.Role == User_Role.Teacher)
        {
            ModuleFrame.Navigate(typeof(CenterStaffPage),
                new SchoolModuleNavigation(user, _school, _language, _ownerHwnd, "center_staff"));
            if (ModuleFrame.Content is Page centerStaffHome) centerStaffHome.Tag = "home";
            ModuleFrame.BackStack.Clear();
            return;
        }
        if (KindergartenService.IsEducationCenter(_school.Company_ID) &&
            _school.Role is User_Role.Parent or User_Role.Student)
        {
            ModuleFrame.Navigate(typeof(CenterFamilyPage),
                new SchoolModuleNavigation(user, _school, _language, _ownerHwnd, "center_family"));
            if (ModuleFrame.Content is Page centerFamilyHome) centerFamilyHome.Tag = "home";
            ModuleFrame.BackStack.Clear();
            return;
        }
        // Kindergartens and education centers otherwise open the native workspace; ordinary
        // schools open SchoolHomePage.
        var pageType = KindergartenService.IsKindergarten(_school.Company_ID) ||
            KindergartenService.IsEducationCenter(_school.Company_ID) ? typeof(NativeWorkspacePage) : typeof(SchoolHomePage);
        var navigation = new SchoolModuleNavigation(user, _school, _language, _ownerHwnd);
        // Waiting applies only during the first opening of a workspace home, which reports its
        // loading steps back to the loading card.
        TaskCompletionSource? ready = opening && pageType == typeof(NativeWorkspacePage)
            ? new() : null;
        if (ready is not null)
            navigation.OpeningProgress = description =>
            {
                // A null description tells the host loading has finished; any other value becomes
                // the loading card text. The task below completes only on null, so until then
                // OnNavigatedTo keeps its loading card and disabled menu.
                if (description is null) ready.TrySetResult();
                else InstitutionLoadingCard.SetDescription(description);
            };
        // A refused navigation leaves the frame and its back stack untouched.
        if (!ModuleFrame.Navigate(pageType, navigation)) return;
        if (ModuleFrame.Content is Page page) page.Tag = "home";
        ModuleFrame.BackStack.Clear();
        if (ready is not null) await ready.Task;
    }

    /// <summary>
    /// Opens the institution settings flyout for roles allowed "governance", after the current page
    /// agrees to be left.
    /// </summary>
    private async void SchoolSettings_Click(object sender, RoutedEventArgs e)
    {
        if (_school is null || !DesktopAccessPolicy.Allows(_school.Role, "governance")
            || _loginResult?.User is not { } user || !await CanLeaveAsync()) return;
        // Disabled while the flyout is built, so repeated clicks cannot open several flyouts at
        // once.
        SchoolSettingsButton.IsEnabled = false;
        try
        {
            (await InstitutionSettingsFlyout.CreateAsync(user, _school, _language, _ownerHwnd, () =>
            {
                // Called by the flyout after a save: the header and logo are redrawn here, and the
                // host is told the identity changed.
                RefreshSchoolIdentity();
                SchoolIdentityChanged?.Invoke(this, EventArgs.Empty);
            })).ShowAt(SchoolSettingsButton);
        }
        catch (Exception exception)
        {
            // Any failure while building the flyout is shown as a dialog with the translated
            // exception message, not thrown from this async void handler.
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                RequestedTheme = ActualTheme,
                Content = KindergartenService.Translate(exception.Message, _language),
                CloseButtonText = KindergartenService.Translate("Затвори", _language)
            }.ShowAsync();
        }
        finally { SchoolSettingsButton.IsEnabled = true; }
    }
}
