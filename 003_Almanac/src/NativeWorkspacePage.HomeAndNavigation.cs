/*
 * Builds the workspace page's home screen of grouped navigation cards and its Rooty assistant
 * panel, and handles page setup, entry by navigation and language changes. OnNavigatedTo stores
 * the navigation data, recreates the per-school services and loads the profile inside Run. It then
 * picks a mode and calls ConfigureSections and LoadSectionAsync. Center and Admin read _profile,
 * so they only give real answers after that load. HomeNavigation turns items of the _sections
 * combo box, plus catalog cards for education centers, into HomeActionCard buttons, and every
 * click passes through BindHomeCardActivation. A language change runs PrepareLanguageChangeAsync
 * first and ApplyLanguage after it.
 */
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Navigation;
using Microsoft.UI.Xaml.Documents;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.ApplicationModel.DataTransfer;
using Windows.Storage;
using Windows.Storage.Pickers;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    void HomeNavigation()
    {
        var groups = new Dictionary<string, FlowPanel>();
        var scope = new AdmissionCasesScope { page = this, groups = groups };
        // Caches each panel by name, so a group is taken from the scope only once even when the
        // periods card, the keyed loop and the catalog loop all add to it.
        FlowPanel Group(string name) => groups.TryGetValue(name, out FlowPanel existing) ? existing : groups[name] = scope.GetGroup(name);
        // Catalog cards exist only for education centers; for other institutions the list is empty
        // and the catalog loop adds nothing.
        var cards = Center ? SchoolNavigationCatalog.ForCategory(_navigation.School.Role, "education_center", _navigation.School.Company_ID) : [];
        // True only when a "lessons" item exists in the section list and is enabled; it decides
        // which of the two lessons cards may appear.
        bool lessonsEnabled = _sections.Items.OfType<ComboBoxItem>().Any(item => item.Tag?.ToString() == "lessons" && item.IsEnabled);
        foreach (var (group, keys) in new[]
        {
            ("Настава", new[] { "center_calendar", CurriculumSection, "center_bulk_attendance", "center_visits", "lessons", "center_publications", "center_activities", "child_history" }),
            ("Прием и договори", new[] { "application", "admission", "pending", "contract", "annex", "termination", "dossier", "templates" }),
            ("Финансии", new[] { "center_finance", "center_payers", "center_prices" }),
            ("Безбедност и приватност", new[] { "center_safety", "guardian_rights", "consents", "privacy_requests", "access", "lifecycle", "security_audit", "security_backups" }),
            ("Поставки на установата", new[] { "center_setup", "center_resources", "center_identities", "years", "settings", "identities" }),
            ("Поддршка и тикети", new[] { "rooty", "center_help", "complaints", "support" })
        })
        {
            // The periods card goes only into the setup group for center administrators, and
            // before that group's keyed cards. It is enabled only when the profile supports both
            // contract versions.
            if (group == "Поставки на установата" && Center && Admin)
            {
                Button periods = HomeActionCard(Group(group), T("Периоди"), HomeModuleGlyph("years"), scope.List, false);
                periods.IsEnabled = AlmanacContract.Supports(_profile, "educationCenterVersion") && AlmanacContract.Supports(_profile, "periodListVersion");
                if (!periods.IsEnabled) ToolTipService.SetToolTip(periods, T("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување."));
            }
            foreach (var key in keys)
            {
                ComboBoxItem item = _sections.Items.OfType<ComboBoxItem>().FirstOrDefault(entry => entry.Tag?.ToString() == key);
                // Keys with no matching section item are skipped, so the section list that
                // ConfigureSections builds decides which keyed cards exist.
                if (item == null) continue;
                if (key == "lessons" && !lessonsEnabled && cards.Any(card => card.Key == "kg_ec_lessons")) continue;
                // Only the "rooty" key gets the image icon in place of a glyph.
                Button button = HomeActionCard(Group(group), item.Content?.ToString() ?? "", HomeModuleGlyph(key), new OpenCasesSwitch { key = key, scope = scope }.Switch, key == "rooty");
                // Disabled items still get a card, greyed out and with a tooltip, so the card
                // stays visible.
                button.IsEnabled = item.IsEnabled;
                if (!item.IsEnabled) ToolTipService.SetToolTip(button, T("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување."));
            }
            foreach (ModuleCard card in cards)
            {
                // Maps catalog keys to groups. For example, kg_ec_guardians goes to the admission
                // group, kg_profile goes to setup, and any other key falls back to the teaching
                // group.
                string card_group = card.Key switch { "kg_profile" => "Поставки на установата", "kg_ec_children" or "kg_ec_guardians" or "kg_ec_enrollments" => "Прием и договори", _ => "Настава" };
                // The outer loop runs once per group, so each catalog card is added only in its
                // own group's pass. Keys listed in _homeMetricDestinations get no card here.
                if (card_group != group || _homeMetricDestinations.Contains(card.Key) || (card.Key == "kg_ec_lessons" && lessonsEnabled)) continue;
                HomeActionCard(Group(card_group), T(card.Title), card.Glyph, new OpenCasesRequest { key = card.Key, scope = scope }.Open);
            }
        }
        // The contact group is requested after all others, so it is created last.
        FlowPanel help = Group("Контакт и поддршка");
        // Each link card hands its URI to the system launcher.
        foreach (var link in new[] { ("Политика за приватност", "https://vendor.example/software/xnet/privacy-policy.php", "\uE72E"), ("Барање бришење сметка", "https://vendor.example/software/xnet/delete-account.php", "\uE74D"), ("Контакт и поддршка", "mailto:support@vendor.example", "\uE715") })
            HomeActionCard(help, T(link.Item1), link.Item3, async () => { await Windows.System.Launcher.LaunchUriAsync(new Uri(link.Item2)); });
        // The logout card only raises LogoutRequested for the host, but the busy and CanLeaveAsync
        // checks still run first.
        HomeActionCard(help, T("Одјави се"), "\uE8AC", async () => LogoutRequested?.Invoke(this, EventArgs.Empty));
    }

    /// <summary>
    /// Builds a card 240 wide with an auto-width icon column and a star-width label column. It
    /// returns the button so callers can change IsEnabled or add a tooltip.
    /// </summary>
    Button HomeActionCard(Panel parent, string label, string glyph, Func<Task> action, bool rooty = false)
    {
        var grid = new Grid { ColumnSpacing = 14 };
        grid.ColumnDefinitions.Add(new() { Width = GridLength.Auto }); grid.ColumnDefinitions.Add(new() { Width = new(1, GridUnitType.Star) });
        if (rooty)
        {
            grid.Children.Add(new Image { Width = 36, Height = 36, Stretch = Stretch.Uniform, Source = new BitmapImage(new Uri("ms-appx:///Assets/rooty.png")) });
        }
        else
        {
            grid.Children.Add(HomeGlyph(glyph));
        }
        var text = new TextBlock { Text = label, TextWrapping = TextWrapping.Wrap, FontSize = 15, FontWeight = FontWeights.SemiBold, VerticalAlignment = VerticalAlignment.Center };
        Grid.SetColumn(text, 1); grid.Children.Add(text);
        // The Tag keeps both the label's TextBlock and the label string given here.
        var button = new HomeCardButton { Content = grid, Width = 240, MinHeight = 100, Padding = new(18), CornerRadius = new(12), HorizontalContentAlignment = HorizontalAlignment.Stretch, Tag = (text, label) };
        AutomationProperties.SetName(button, label); BindHomeCardActivation(button, action); parent.Children.Add(button); return button;
    }

    /// <summary>
    /// Clicks are ignored while _busy, and the action does not run when CanLeaveAsync returns
    /// false.
    /// </summary>
    void BindHomeCardActivation(Button button, Func<Task> action)
        => button.Click += async (_, _) => { if (_busy) return; if (!await CanLeaveAsync()) return; await action(); };

    /// <summary>
    /// Reads the stored preferences and clears the records area. It builds the Rooty service only
    /// when none exists, then asks it for a status that sets both the readiness text and whether
    /// Ask is enabled.
    /// </summary>
    async Task RootyAsync()
    {
        _rootyPreferences = RootyPreferences.Read(); _records.Children.Clear();
        // The service gets its own deep copy of the profile, so later changes to _profile do not
        // reach it.
        _rooty ??= new NativeRootyService(_navigation.User, _navigation.School.Company_ID, _navigation.School.Role, (JObject)_profile.DeepClone());
        JObject status = await _rooty.SendAsync("status", RootyLanguage(), []);
        Panel panel = Card(T("Прашај го Rooty"), T("Твојот помошник за образовниот центар.")); StackPanel log = new() { Spacing = 12 }; panel.Children.Add(log); var chat = new ChatbotScope { log = log, page = this }; chat.ShowRootyMessages();
        // The "configured" flag chooses between the two readiness messages.
        panel.Children.Add(Text(T(status.Value<bool>("configured") ? "Подготвен" : "Подготвен за податоците на центарот. Слободниот AI разговор чека OpenAI клуч."), 15));
        TextBox input = new() { Header = T("Твоето прашање"), AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MaxLength = 4000, MinHeight = 100 };
        panel.Children.Add(input); chat.input = input; chat.panel = (StackPanel)panel;
        FlowPanel secondary = new() { Spacing = 8 }; panel.Children.Add(secondary);
        // The question goes through the chat scope's "ask" request, which shows the answer.
        Button ask = ActionButton(secondary, "Прашај", async () => { if (input.Text.Trim().Length == 0) throw new InvalidOperationException(T("Внеси прашање.")); if (!await CanLeaveAsync()) return; await chat.SendRootyMessage(); });
        // Asking is possible only when the status reports "available".
        ask.IsEnabled = status.Value<bool>("available");
        // A new conversation drops the service and the message history, then reloads the section,
        // so RootyAsync creates a fresh service.
        ActionButton(secondary, "Нов разговор", async () => { if (!await CanLeaveAsync()) return; _rooty = null; _rootyMessages = []; chat.ShowRootyMessages(); await LoadSectionAsync("rooty"); }); ActionButton(secondary, "Поддршка и тикети", OpenSupportAsync);
        // A missing preference counts as on; only an explicit false leaves the box unchecked.
        CheckBox sound = new() { Content = T("Звук"), IsChecked = _rootyPreferences.Value<bool?>("sound") != false };
        CheckBox motion = new() { Content = T("Анимација"), IsChecked = _rootyPreferences.Value<bool?>("motion") != false };
        panel.Children.Add(sound); panel.Children.Add(motion);
        // Every toggle saves both settings together through SaveRootyPreferences.
        sound.Checked += (_, _) => { _rootyPreferences["sound"] = true; SaveRootyPreferences(); }; sound.Unchecked += (_, _) => { _rootyPreferences["sound"] = false; SaveRootyPreferences(); };
        motion.Checked += (_, _) => { _rootyPreferences["motion"] = true; SaveRootyPreferences(); }; motion.Unchecked += (_, _) => { _rootyPreferences["motion"] = false; SaveRootyPreferences(); };
    }

    /// <summary>
    /// Any language not listed, Macedonian included, falls back to "mk".
    /// </summary>
    string RootyLanguage() => _language switch { LanguageX.Angliski => "en", LanguageX.Albanski => "sq", LanguageX.Romanski => "ro", LanguageX.Turski => "tr", LanguageX.Germanski => "de", LanguageX.Francuski => "fr", LanguageX.Italijanski => "it", LanguageX.Ruski => "ru", LanguageX.Spanski => "es", LanguageX.Srpski => "sr", LanguageX.Grcki => "el", LanguageX.Kineski => "zh", LanguageX.Arapski => "ar", _ => "mk" };
    /// <summary>
    /// Only the sound and motion keys are written back, whatever else _rootyPreferences holds.
    /// </summary>
    void SaveRootyPreferences() => RootyPreferences.Update(new JObject { ["sound"] = _rootyPreferences["sound"], ["motion"] = _rootyPreferences["motion"] });

    public event EventHandler<IReadOnlyList<SchoolCount>> CountsChanged;
    public event EventHandler<string> OpenRequested;
    public event EventHandler LogoutRequested;
    bool Center => _profile.Value<string>("institutionType") == "education_center";
    /// <summary>
    /// Requires both an administrator role and a profile "canManage" of exactly true; a missing
    /// value counts as false.
    /// </summary>
    bool Admin => SchoolModuleAccess.IsAdministrator(_navigation.School.Role) && _profile.Value<bool?>("canManage") == true;

    /// <summary>
    /// Builds the visual tree in code: the scroll viewer holds _body, whose children are stacked in
    /// a fixed order from the heading and section picker down to the tools and records.
    /// </summary>
    public NativeWorkspacePage()
    {
        InitializeComponent();
        AutomationProperties.SetAutomationId(_sections, "NativeWorkspaceSections");
        AutomationProperties.SetAutomationId(_status, "NativeWorkspaceStatus");
        _workspaceScroll.Content = _body;
        _workspaceRoot.Children.Add(_workspaceScroll);
        Content = _workspaceRoot;
        _body.Children.Add(_heading); _body.Children.Add(_sections); _body.Children.Add(_status); _body.Children.Add(_loading);
        _body.Children.Add(_tools); _body.Children.Add(_records);
        // _selecting suppresses this handler, so setting the selection from code does not start
        // another SwitchAsync.
        _sections.SelectionChanged += async (_, _) => { if (!_selecting && _sections.SelectedItem is ComboBoxItem item) await SwitchAsync(item.Tag.ToString()); };
        // On unload, the page is marked disposed and every service or dialog created so far is
        // invalidated.
        Unloaded += (_, _) => { _disposed = true; _lifecycle?.Invalidate(); _guardianRights?.Invalidate(); _consents?.Invalidate(); _privacyRequests?.Invalidate(); _centerIdentities?.Invalidate(); _centerPublications?.Invalidate(); _centerSafetyDialog?.Invalidate(); _centerResourceDialog?.Invalidate(); _calendarResourceService?.Invalidate(); _centerFinanceDialog?.Invalidate(); _centerFinanceLocationsDialog?.Invalidate(); _centerVisitsDialog?.Invalidate(); _centerBulkAttendanceDialog?.Invalidate(); _centerPayerDialog?.Invalidate(); _centerPricingDialog?.Invalidate(); _centerSessionDialog?.Invalidate(); _centerScheduleDialog?.Invalidate(); _centerMakeupDialog?.Invalidate(); _centerNoticeDialog?.Invalidate(); };
    }

    /// <summary>
    /// Ignores navigations that carry no SchoolModuleNavigation. The progress callback is taken off
    /// the navigation object so it is used once, and the finally block ends it with null.
    /// </summary>
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        if (e.Parameter is not SchoolModuleNavigation navigation) return;
        _navigation = navigation; _language = navigation.Language; _service = new(navigation.User, navigation.School);
        // Each old service is invalidated before it is replaced, so it does not keep working for
        // the previous school.
        _lifecycle?.Invalidate(); _lifecycle = new AlmanacLifecycleService(navigation.User, navigation.School);
        _guardianRights?.Invalidate(); _guardianRights = new GuardianRightsService(navigation.User, navigation.School);
        _consents?.Invalidate(); _consents = new ConsentService(navigation.User, navigation.School);
        _privacyRequests?.Invalidate(); _privacyRequests = new PrivacyRequestService(navigation.User, navigation.School);
        // Identity and publication services are only cleared here, not recreated.
        _centerIdentities?.Invalidate(); _centerIdentities = null;
        _centerPublications?.Invalidate(); _centerPublications = null;
        var opening = navigation.OpeningProgress;
        navigation.OpeningProgress = null;
        try
        {
            await Run(async () =>
            {
                DesktopAccessPolicy.Require(navigation.School.Role, "home");
                opening?.Invoke("Се вчитуваат поставките на установата…");
                JObject profile = await _service.PortalAsync("profile");
                _profile = profile;
                // Precedence: a curriculum group for center administrators comes first, then a
                // subject, then a child dossier, then the named section. For example, Section
                // "rooty" for a non-administrator ends in "home".
                if (navigation.CurriculumGroupId > 0 && Center && Admin) { _mode = GroupCurriculumSection; ConfigureSections(); await LoadSectionAsync(_mode); return; }
                if (navigation.SubjectId > 0) { _mode = navigation.Section == SubjectCurriculumSection ? SubjectCurriculumSection : "lessons"; ConfigureSections(); await LoadSectionAsync(_mode); return; }
                // A direct child dossier hides the heading and the section picker.
                if (navigation.ChildId > 0 && navigation.Section is "children" or "ec_children") { _heading.Visibility = _sections.Visibility = Visibility.Collapsed; await ShowChildDossierById(navigation.Section, navigation.ChildId, backToList: null); return; }
                _mode = navigation.Section == "security_backups" && Admin ? "security_backups" : navigation.Section == "security_audit" && Admin ? "security_audit" : navigation.Section == "privacy_requests" && Admin ? "privacy_requests" : navigation.Section == "consents" && Admin ? "consents" : navigation.Section == "rooty" && Center && Admin ? "rooty" : "home"; ConfigureSections(); opening?.Invoke("Се подготвува почетниот преглед…"); await LoadSectionAsync(_mode);
            }, opening == null);
        }
        finally { opening?.Invoke(null); }
    }
    /// <summary>
    /// Sections are always rebuilt in the new language. The view reloads only when the language
    /// actually changed and nothing is busy, dirty or open in a dialog, using _restoreCurrentView
    /// when it is set and _mode otherwise.
    /// </summary>
    public void ApplyLanguage(LanguageX language)
    {
        bool changed = _language != language;
        _language = language;
        ConfigureSections();
        if (changed && !_busy && !_dirty && _dialogs == 0)
            _ = Run(_restoreCurrentView ?? (() => LoadSectionAsync(_mode)));
    }

    /// <summary>
    /// Clears _dirty only after CanLeaveAsync agrees, so the next ApplyLanguage is not blocked by
    /// unsaved state.
    /// </summary>
    internal async Task<bool> PrepareLanguageChangeAsync()
    {
        if (!await CanLeaveAsync()) return false;
        _dirty = false;
        return true;
    }

    string T(string text) => KindergartenService.Translate(text, _language);
    /// <summary>
    /// Returns "" when the row, its "fields" object or the key is missing.
    /// </summary>
    string F(JToken row, string key) => row?["fields"]?.Value<string>(key) ?? "";
    /// <summary>
    /// Gives an empty array when the key is absent or does not hold an array.
    /// </summary>
    static JArray Items(JObject result, string key = "items") => result[key] as JArray ?? [];
}
