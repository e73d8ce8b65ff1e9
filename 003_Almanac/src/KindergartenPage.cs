/*
 * Builds, in code, a page for one kindergarten or education-center module: either the institution
 * profile or a paged list of records with filters and toolbar actions. OnNavigatedTo reads a
 * SchoolModuleNavigation, creates the KindergartenService and picks the module definition whose
 * key matches the section. It then calls ApplyLanguage and loads the profile or the records.
 * ApplyLanguage clears and rebuilds the toolbar, filter and paging panels on every call, so it
 * also serves as the layout refresh. Most handlers check the shared _busy flag and do nothing
 * while it is set, and CanLeaveAsync reports false then; the ec_children module switches to a
 * compact icon toolbar.
 */
using Almanac;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

public sealed partial class KindergartenPage : Page
{
    /// <summary>
    /// Root container; the constructor adds the heading, status, toolbar, filter card, loading
    /// card, list heading, records and paging in that order, which is the on-screen order.
    /// </summary>
    readonly StackPanel _body = new() { Spacing = 20, Padding = new Thickness(28) };
    readonly TextBlock _heading = new() { FontSize = 28, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold, TextWrapping = TextWrapping.WrapWholeWords };
    readonly InfoBar _status = new();
    /// <summary>
    /// Toolbar, filter and paging panels; in the compact ec_children layout ConfigureChildToolbar
    /// moves all three into one grid.
    /// </summary>
    readonly FlowPanel _tools = new() { Spacing = 10 }, _filters = new() { Spacing = 16 }, _paging = new() { Spacing = 10 };
    readonly StackPanel _records = new() { Spacing = 12 };
    readonly DataLoadingCard _loading = new();
    readonly TextBlock _listHeading = new() { FontSize = 20, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold };
    readonly TextBlock _pageSummary = new() { VerticalAlignment = VerticalAlignment.Center };
    readonly Border _pageSummaryHost;
    /// <summary>
    /// Hosts _filters in the normal layout; whether it is still in _body tells
    /// ConfigureChildToolbar if the compact layout has already been built.
    /// </summary>
    readonly Border _filterCard;
    /// <summary>
    /// Shared height so compact buttons, pickers, search box and sort box line up in one row.
    /// </summary>
    const double ChildToolbarHeight = 36;
    readonly HashSet<string> _periodChildren = new(StringComparer.Ordinal);
    bool _periodChildrenReady;
    bool CompactChildren => _module == "ec_children";
    Button? _previous, _next;
    KindergartenService? _service;
    SchoolModuleNavigation? _childPhotoNavigation;
    LanguageX _language;
    string _module = "profile";
    JObject? _definition, _profile;
    /// <summary>
    /// Holds the selected year or period name; pickers write into it, and it is shown as a plain
    /// text box only for schools without lifecycle-year support.
    /// </summary>
    readonly TextBox _year = new() { Width = 220, MaxLength = 30 };
    readonly CheckBox _archived = new() { VerticalAlignment = VerticalAlignment.Center };
    JArray _periods = new(), _years = new();
    bool _filtersVisible;
    readonly Dictionary<string, FrameworkElement> _fields = [];
    readonly List<JObject> _rows = [];
    /// <summary>
    /// Set while work is running; click, search, sort and picker handlers check it and return
    /// without acting.
    /// </summary>
    bool _busy;
    readonly Dictionary<string, string> _childGroups = [];
    bool _childGroupsReady;
    Dictionary<string, int>? _subjectLessonCounts;
    Dictionary<long, int>? _serverSubjectProgramCounts;
    /// <summary>
    /// Current page of the loaded rows; every filter, search, sort or period change resets it to 0.
    /// </summary>
    int _page, _matchCount;
    bool _hasMore, _complete;
    readonly List<JObject> _allRows = [];
    readonly TextBox _search = new() { MinWidth = 220 };
    readonly ComboBox _sort = new() { MinWidth = 200 };
    string _loadedYear = "", _loadedState = "";
    nint _owner;
    string _institutionName = "";
    bool _center;

    public event EventHandler? InstitutionTypeChanged;
    internal event Func<Task>? BackRequested;
    /// <summary>
    /// Leaving is refused only while _busy is set.
    /// </summary>
    public Task<bool> CanLeaveAsync() => Task.FromResult(!_busy);

    public KindergartenPage()
    {
        _pageSummaryHost = new Border { Child = _pageSummary };
        // Search and sort only rebind rows already held in memory and go back to the first page;
        // nothing is reloaded from the service.
        _search.TextChanged += (_, _) => { if (!_busy) { _page = 0; BindRecords(); } };
        _sort.SelectionChanged += (_, _) => { if (!_busy) { _page = 0; BindRecords(); } };
        Content = new ScrollViewer { Content = _body };
        _filterCard = Card(_filters);
        _body.Children.Add(_heading);
        _body.Children.Add(_status);
        _body.Children.Add(_tools);
        _body.Children.Add(_filterCard);
        _body.Children.Add(_loading);
        _body.Children.Add(_listHeading);
        _body.Children.Add(_records);
        _body.Children.Add(_paging);
        _tools.SizeChanged += (_, _) =>
        {
            // Keeps the group-creation button at 40% of the toolbar width with a 140 px floor,
            // e.g. a 500 px toolbar gives 200 px and a 300 px toolbar gives 140 px.
            foreach (var button in _tools.Children.OfType<Button>().Where(candidate => candidate.Tag?.ToString() == "group-new")) button.Width = Math.Max(140, _tools.ActualWidth * .4);
        };
    }

    /// <summary>
    /// Depends on an AlmanacCardStyle entry in the application resources.
    /// </summary>
    static Border Card(UIElement content) => new() { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(18), Child = content };

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        // Any other parameter type leaves the page without a service and with no content loaded.
        if (e.Parameter is not SchoolModuleNavigation navigation) return;
        _childPhotoNavigation = navigation;
        _service = new KindergartenService(navigation.User, navigation.School);
        _module = navigation.Section ?? "profile";
        _language = navigation.Language;
        _owner = navigation.OwnerHwnd;
        _institutionName = navigation.School.Short_Name ?? "";
        _center = KindergartenService.IsEducationCenter(navigation.School.Company_ID);
        // Must run before ApplyLanguage so the controls it rebuilds land in the compact grid
        // rather than the normal panels.
        if (CompactChildren) ConfigureChildToolbar();
        // The definition stays null when no entry's key matches the section; the heading then
        // falls back to a generic title, and the readOnly, yearIndependent and periodIndependent
        // flags read as unset.
        _definition = KindergartenService.DefinitionsFor(navigation.School.Company_ID).OfType<JObject>()
            .FirstOrDefault(definition => definition.Value<string>("key") == _module);
        ApplyLanguage(_language);
        if (_module == "profile") await ProfileAsync();
        else await LoadAsync();
    }

    string T(string text) => KindergartenService.Translate(text, _language);

    Button Button(string text, Action click, bool primary = false)
    {
        // The enabled state is taken once, at creation; ApplyLanguage disables controls that are
        // built while busy.
        var button = new Button { Content = T(text), Padding = new Thickness(16, 8, 16, 8), VerticalAlignment = VerticalAlignment.Center, IsEnabled = !_busy };
        if (primary) button.Style = (Style)Application.Current.Resources["AccentButtonStyle"];
        // Checks _busy again at click time, because a button built while idle can be clicked after
        // work starts.
        button.Click += (_, _) => { if (!_busy) click(); };
        return button;
    }

    Button ToolbarButton(string text, string glyph, Action click, bool primary = false)
    {
        var button = Button(text, click, primary);
        // Outside compact mode this is an ordinary text button.
        if (!CompactChildren) return button;
        button.Content = new FontIcon { Glyph = glyph, FontSize = 16 };
        button.Width = ChildToolbarHeight;
        AlignChildToolbarControl(button);
        button.Padding = new Thickness(0);
        button.CornerRadius = new CornerRadius(3);
        // The icon-only button keeps its translated text as the accessible name and tooltip, so
        // screen readers and hover still show the action.
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, T(text));
        ToolTipService.SetToolTip(button, T(text));
        return button;
    }

    static void AlignChildToolbarControl(Control control)
    {
        control.MinHeight = control.Height = ChildToolbarHeight;
        control.VerticalAlignment = VerticalAlignment.Center;
        control.VerticalContentAlignment = VerticalAlignment.Center;
    }

    Control ArchivedLabel()
    {
        var glyph = new FontIcon { FontSize = 14, VerticalAlignment = VerticalAlignment.Center };
        var label = new TextBlock { Text = T("Прикажи и архивирани записи"), VerticalAlignment = VerticalAlignment.Center };
        var content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 7, Children = { glyph, label } };
        // Starts from the current state of the hidden _archived checkbox, since this toggle is
        // rebuilt on every ApplyLanguage call.
        var toggle = new ToggleButton { Content = content, IsChecked = _archived.IsChecked == true, Padding = new Thickness(8, 0, 8, 0), Background = new SolidColorBrush(Colors.Transparent), BorderThickness = new Thickness(0) };
        AlignChildToolbarControl(toggle);
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(toggle, label.Text);
        void UpdateGlyph() => glyph.Glyph = toggle.IsChecked == true ? "\uE73E" : "\uE739";
        UpdateGlyph();
        // Writing to _archived raises its Checked or Unchecked event, which ConfigureChildToolbar
        // wires to ReloadChildFilters.
        toggle.Click += (_, _) => { _archived.IsChecked = toggle.IsChecked == true; UpdateGlyph(); };
        return toggle;
    }

    void ConfigureChildToolbar()
    {
        // _filterCard is removed below, so a second call returns here and the grid is built only
        // once.
        if (!_body.Children.Contains(_filterCard)) return;
        var index = _body.Children.IndexOf(_tools);
        _body.Children.Remove(_tools);
        _body.Children.Remove(_filterCard);
        _body.Children.Remove(_paging);
        // Detaches _filters from the card so it can be added to the grid; a XAML element can have
        // only one parent.
        _filterCard.Child = null;
        var row = new Grid { ColumnSpacing = 12, RowSpacing = 8 };
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        row.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        row.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        _tools.Spacing = 6; _filters.Spacing = 8; _paging.Spacing = 6;
        _paging.HorizontalAlignment = HorizontalAlignment.Right;
        _tools.VerticalAlignment = _filters.VerticalAlignment = _paging.VerticalAlignment = VerticalAlignment.Center;
        Grid.SetColumn(_filters, 1); Grid.SetColumn(_paging, 2);
        row.Children.Add(_tools); row.Children.Add(_filters); row.Children.Add(_paging);
        row.SizeChanged += (_, args) =>
        {
            // Below 990 px the filters drop to a second row spanning all three columns, e.g. at
            // 800 px they sit under the toolbar and paging; at 1200 px they fill the middle star
            // column.
            var stacked = args.NewSize.Width < 990;
            Grid.SetRow(_filters, stacked ? 1 : 0); Grid.SetColumn(_filters, stacked ? 0 : 1); Grid.SetColumnSpan(_filters, stacked ? 3 : 1);
        };
        // Puts the grid where the toolbar was, keeping it above the loading card and records.
        _body.Children.Insert(index, row);
        _archived.Checked += (_, _) => ReloadChildFilters();
        _archived.Unchecked += (_, _) => ReloadChildFilters();
    }

    void ReloadChildFilters()
    {
        // Only the compact layout reloads immediately on an archive change; in the normal layout
        // the archive choice applies on Refresh.
        if (_busy || !CompactChildren) return;
        _page = 0;
        // Fire-and-forget reload; errors are left to LoadAsync.
        _ = LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        _language = language;
        // Arabic switches the whole page to right-to-left.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _heading.Text = T(_definition?.Value<string>("mk") ?? "Тип на установа");
        _loading.UiLanguage = language;
        _year.Header = T(_center ? "Период" : "Воспитна година");
        _archived.Content = T("Прикажи и архивирани записи");
        // The filter card is shown only for list modules, and only after the filter toggle has
        // made _filtersVisible true.
        _filterCard.Visibility = _module == "profile" || !_filtersVisible ? Visibility.Collapsed : Visibility.Visible;
        _listHeading.Text = T("Евиденција");
        _listHeading.Visibility = _module == "profile" ? Visibility.Collapsed : Visibility.Visible;
        // Every control below is recreated in the new language, so handlers on the old controls
        // are dropped with them.
        _tools.Children.Clear(); _filters.Children.Clear(); _paging.Children.Clear();
        if (_module == "profile")
        {
            _tools.Children.Add(Button("Освежи", () => _ = ProfileAsync()));
            // Binds the profile only if an earlier load has already fetched it.
            if (_profile is not null) BindProfile();
            return;
        }
        // Education centers get a period picker, unless the module is ec_guardians or its
        // definition is marked periodIndependent.
        if (_center && _module != "ec_guardians" && _definition?.Value<bool>("periodIndependent") != true)
        {
            var picker = CenterPeriodDialogs.Selector(_periods, _year.Text, T("Сите периоди"), true, false, false, _service!.SelectionScope, CompactChildren);
            picker.MinWidth = CompactChildren ? 172 : 240;
            if (CompactChildren)
            {
                picker.Width = 180;
                AlignChildToolbarControl(picker);
                Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(picker, T("Период"));
                ToolTipService.SetToolTip(picker, T("Период"));
            }
            picker.SelectionChanged += (_, _) =>
            {
                // An empty selection clears _year, meaning all periods, and reloads from the first
                // page.
                if (!_busy) { _year.Text = (picker.SelectedItem as JObject)?.Value<string>("Year_Name") ?? ""; _page = 0; _ = LoadAsync(); }
            };
            _filters.Children.Add(picker);
        }
        else if (!_center && AlmanacContract.Supports(_profile ?? new JObject(), "yearLifecycleVersion"))
        {
            // Copies the loaded years with Year_Status forced to "1", so the picker offers every
            // year.
            var years = new JArray(_years.OfType<JObject>().Select(y => new JObject { ["Year_Name"] = y["Year_Name"], ["Year_Status"] = "1" }));
            var picker = CenterPeriodDialogs.Selector(years, _year.Text, T("Сите години"), true, false, false, _service!.SelectionScope, false);
            picker.SelectionChanged += (_, _) =>
            {
                if (_busy) return;
                _year.Text = (picker.SelectedItem as JObject)?.Value<string>("Year_Name") ?? "";
                // When the settings report that the selected year changed, the profile is reloaded
                // as well.
                if (picker.SelectedItem is JObject selected && SchoolManagementSettings.SetSelectedYear(selected)) _ = ProfileAsync();
                // Year-independent modules leave through the back path instead of reloading their
                // records for the new year.
                if (_definition?.Value<bool>("yearIndependent") == true) OnBackClick(this, new RoutedEventArgs());
                else { _page = 0; _ = LoadAsync(); }
            };
            _filters.Children.Add(picker);
        }
        else if (!_center) _filters.Children.Add(_year);
        _filters.Children.Add(CompactChildren ? ArchivedLabel() : _archived);
        if (!CompactChildren && _module != "ec_guardians") _filters.Children.Add(new TextBlock { Text = T("Годината и архивата се применуваат со Освежи. Годишниот документ не го користи текстуалното пребарување."), TextWrapping = TextWrapping.WrapWholeWords, MaxWidth = 420 });
        _search.Header = CompactChildren ? null : T("Пребарај во сите вчитани записи");
        if (CompactChildren)
        {
            _search.MinWidth = 140; _search.Width = 150;
            AlignChildToolbarControl(_search);
            _search.PlaceholderText = T("Пребарај");
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(_search, T("Пребарај"));
        }
        _filters.Children.Add(_search);
        // The sort choice is saved before the items are cleared and re-added in the new language,
        // then restored, with 0 (newest) when nothing was selected.
        var sort = _sort.SelectedIndex;
        _sort.Header = CompactChildren ? null : T("Подреди по");
        _sort.Items.Clear();
        if (CompactChildren)
        {
            _sort.MinWidth = 118; _sort.Width = 125;
            AlignChildToolbarControl(_sort);
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(_sort, T("Подреди по"));
            ToolTipService.SetToolTip(_sort, T("Подреди по"));
        }
        foreach (var item in new[] { "Најнови", "Најстари", "Назив" }) _sort.Items.Add(T(item));
        _sort.SelectedIndex = sort < 0 ? 0 : sort;
        _filters.Children.Add(_sort);
        if (_module is "ec_groups" or "ec_group_catalog")
        {
            var back = new Button { Content = T("Назад") };
            back.Click += OnBackClick;
            _tools.Children.Add(back);
        }
        _tools.Children.Add(ToolbarButton("Освежи", "\uE72C", () => _ = LoadAsync()));
        if (_definition?.Value<bool>("readOnly") != true)
        {
            // The add button's label depends on the module: activating a group in a period, a new
            // group, or a generic new record.
            var add = ToolbarButton(_module == "ec_groups" ? "Активирај група во период" : _module == "groups" ? "Нова група" : "Нов запис", "\uE710", () => CreateNew(), true);
            if (!CompactChildren) add.MinHeight = 48;
            if (_module is "groups" or "ec_groups")
            {
                add.Tag = "group-new";
                // Sets the 40% width right away if the toolbar is already measured; otherwise the
                // SizeChanged handler sets it later.
                if (_tools.ActualWidth > 0) add.Width = _tools.ActualWidth * .4;
            }
            _tools.Children.Add(add);
        }
        if (!CompactChildren) _tools.Children.Add(Button("Филтер", ToggleFilters));
        if (_center && !CompactChildren && _module != "ec_guardians") _tools.Children.Add(Button("Периоди", () => _ = ManagePeriodsAsync()));
        _tools.Children.Add(ToolbarButton("Извези CSV", "\uE896", () => _ = ExportAsync()));
        _tools.Children.Add(ToolbarButton("Печати евиденција", "\uE749", () => _ = PrintAsync()));
        // Annual document export and print are offered only to kindergartens, and not on the
        // reports module.
        if (!_center && _module != "reports")
        {
            _tools.Children.Add(Button("Извези годишен документ", () => _ = ExportDocumentAsync()));
            _tools.Children.Add(Button("Печати годишен документ", () => _ = PrintAsync(true)));
        }
        // Previous and Next only move through the rows already loaded.
        _previous = ToolbarButton("Претходна", "\uE76B", () => { _page--; BindRecords(); });
        _next = ToolbarButton("Следна", "\uE76C", NextPage);
        // NaN lets the summary size itself in the normal layout; compact mode pins it to the
        // toolbar height.
        _pageSummaryHost.Height = CompactChildren ? ChildToolbarHeight : double.NaN;
        _paging.Children.Add(_pageSummaryHost); _paging.Children.Add(_previous);
        _paging.Children.Add(_next); UpdatePaging();
        // Rebinding needs a service, so a language change before navigation only rebuilds the
        // controls.
        if (!_busy && _service is not null) BindRecords();
        // Rebuilt controls are enabled by default, so while busy every control in these panels is
        // switched off again.
        if (_busy)
            foreach (var panel in new Panel[] { _tools, _filters, _records, _paging })
                foreach (var control in PagePresentation.Descendants(panel).OfType<Control>())
                    control.IsEnabled = false;
    }
}
