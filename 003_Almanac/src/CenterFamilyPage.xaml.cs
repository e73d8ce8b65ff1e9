/*
 * Shows a read-only, paged list of center publications for a parent's children or for a student,
 * with the whole interface built in code. Navigation supplies the user, school and language. Load
 * asks the service for one child filter and one page, and Render rebuilds the child picker and one
 * card per returned item from the JSON. The _busy flag, together with an _activityOpen flag that
 * both the activities and notices dialogs set, keeps loads, dialogs and picker changes from
 * overlapping. An epoch counter discards results that arrive after a newer load has started or
 * after the user has left the page.
 */
using System.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;

namespace Almanac;

/// <summary>Read-only center family progress with strict role-specific visibility.</summary>
public sealed partial class CenterFamilyPage : Page
{
    /// <summary>
    /// Activities button; the constructor inserts it into the body at index 2, and it is made
    /// visible only to students.
    /// </summary>
    readonly Button _activityButton = new();
    /// <summary>
    /// True while either the activities dialog or the notices dialog is showing; Load and both
    /// dialog handlers return early while it is set.
    /// </summary>
    bool _activityOpen;
    CenterActivitiesDialog? _activities;
    /// <summary>
    /// Leaving the page is refused while a load is in flight or a dialog is open.
    /// </summary>
    public Task<bool> CanLeaveAsync() => Task.FromResult(!_busy && !_activityOpen);
    void ConfigureActivities()
    {
        _activityButton.Content = CenterActivitiesDialog.Translate("Активности во центарот", _language);
        _activityButton.Visibility = _navigation?.School.Role == User_Role.Student ? Visibility.Visible : Visibility.Collapsed;
    }
    async Task OpenActivities()
    {
        // The role is checked here as well as by hiding the button, so only students can open the
        // dialog.
        if (!_active || _busy || _activityOpen || _navigation is not { School.Role: User_Role.Student }) return;
        _activityOpen = true; _children.IsEnabled = _refresh.IsEnabled = _activityButton.IsEnabled = false;
        var parent = _navigation!;
        var dialog = new CenterActivitiesDialog(parent, _language, XamlRoot, ActualTheme, "", 0L);
        _activities = dialog;
        // The finally block clears _activityOpen before reloading, because Load returns
        // immediately while that flag is set.
        try { await dialog.ShowAsync(); }
        finally { dialog.Invalidate(); _activities = null; _activityOpen = false; _children.IsEnabled = _refresh.IsEnabled = _activityButton.IsEnabled = true; if (_active) await Load(); }
    }
    readonly StackPanel _body = new() { Spacing = 14, Padding = new(28) };
    readonly StackPanel _rows = new() { Spacing = 12 };
    readonly TextBlock _heading = new() { FontSize = 26 };
    readonly TextBlock _intro = new() { TextWrapping = TextWrapping.Wrap };
    readonly ComboBox _children = new() { HorizontalAlignment = HorizontalAlignment.Stretch };
    readonly Button _refresh = new(), _previous = new(), _next = new();
    readonly InfoBar _status = new() { IsClosable = true };
    readonly ProgressRing _loading = new();
    CenterFamilyService? _service;
    SchoolModuleNavigation? _navigation;
    LanguageX _language = LanguageX.Makedonski;
    JObject? _data;
    /// <summary>
    /// _epoch numbers each load and each navigation away from the page; _page is the zero-based
    /// page number sent to the service.
    /// </summary>
    int _epoch, _page;
    /// <summary>
    /// Selected child id; 0 means all permitted children, which matches the Tag of the first picker
    /// item.
    /// </summary>
    long _child;
    /// <summary>
    /// _rendering is set while the picker items are rebuilt, so the SelectionChanged events those
    /// changes raise do not start a load.
    /// </summary>
    bool _active, _busy, _rendering;

    public CenterFamilyPage()
    {
        InitializeComponent();
        Content = new ScrollViewer { Content = _body };
        // The order of these calls sets the on-screen order. The activity and notice buttons are
        // inserted later at indexes 2 and 3, which places them between the intro and the status
        // bar.
        _body.Children.Add(_heading); _body.Children.Add(_intro); _body.Children.Add(_status); _body.Children.Add(_children); _body.Children.Add(_refresh); _body.Children.Add(_loading); _body.Children.Add(_rows);
        var pages = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 }; pages.Children.Add(_previous); pages.Children.Add(_next); _body.Children.Add(pages);
        AutomationProperties.SetAutomationId(_children, "CenterFamilyChild");
        AutomationProperties.SetAutomationId(_refresh, "CenterFamilyRefresh");
        AutomationProperties.SetAutomationId(_previous, "CenterFamilyPrevious");
        AutomationProperties.SetAutomationId(_next, "CenterFamilyNext");
        _refresh.Click += async (_, _) => await Load();
        _previous.Click += async (_, _) => { if (!_busy && _page > 0) { _page--; await Load(); } };
        // Next only advances when the last response reported hasMore.
        _next.Click += async (_, _) => { if (!_busy && (_data?.Value<bool>("hasMore") ?? false)) { _page++; await Load(); } };
        // Choosing a child resets paging to page 0. The Tag is matched as a long, which is why the
        // all-children item uses the literal 0L.
        _children.SelectionChanged += async (_, _) => { if (!_rendering && !_busy && _children.SelectedItem is ComboBoxItem item && item.Tag is long id) { _child = id; _page = 0; await Load(); } };
        _body.Children.Insert(2, _activityButton); AutomationProperties.SetAutomationId(_activityButton, "CenterChildActivities"); _activityButton.Click += async (_, _) => await OpenActivities();
        // Must run after the activity button is inserted, since its index 3 assumes the activity
        // button already sits at index 2.
        ConfigureNoticeButton();
    }

    string T(string s) => KindergartenService.Translate(s, _language);

    public void ApplyLanguage(LanguageX language)
    {
        _language = language;
        // Right-to-left layout is applied only for Arabic.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        // Any role other than Parent, including the case where no navigation has arrived yet, gets
        // the student wording.
        bool parent = _navigation?.School.Role is User_Role.Parent;
        _heading.Text = T(parent ? "Мои деца во центарот" : "Мој напредок во центарот");
        _intro.Text = T(parent ? "Ги гледате само одобрените објави за деца со важечко право за преглед." : "Тука се твоите одобрени постигнувања. Ако ти треба помош, прашај го наставникот.");
        _children.Header = T("Дете");
        _refresh.Content = T("Освежи"); _previous.Content = T("Претходна"); _next.Content = T("Следна");
        ConfigureActivities();
        _noticeButton.Content = T("Известувања за часови");
        // Render rebuilds the picker so its translated all-children entry follows the new
        // language; before any data has arrived it only clears the rows.
        Render();
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolModuleNavigation navigation) return;
        _navigation = navigation;
        _service = new(navigation.User, navigation.School);
        ApplyLanguage(navigation.Language);
        ConfigureActivities();
        _active = true;
        await Load();
    }

    protected override void OnNavigatedFrom(NavigationEventArgs e)
    {
        _active = false;
        // Bumping the epoch makes any Load still awaiting the service drop its result when it
        // resumes.
        System.Threading.Interlocked.Increment(ref _epoch);
        _service?.Invalidate();
        _activities?.Invalidate();
        _notices?.Invalidate();
        Clear();
        base.OnNavigatedFrom(e);
    }

    void Clear()
    {
        _data = null;
        _rows.Children.Clear();
        _rendering = true;
        // Clearing the items raises SelectionChanged, and the flag keeps that event from starting
        // a load.
        try { _children.Items.Clear(); } finally { _rendering = false; }
        _previous.IsEnabled = _next.IsEnabled = false;
    }

    async Task Load()
    {
        if (_busy || _activityOpen || !_active || _service is null) return;
        // Example: a load takes epoch 5. If the user then leaves the page (epoch becomes 6) or a
        // later load begins, the check after the await sees the mismatch and discards the result.
        int epoch = System.Threading.Interlocked.Increment(ref _epoch);
        _busy = true; Clear(); _children.IsEnabled = _refresh.IsEnabled = false; _loading.IsActive = true; _status.IsOpen = false;
        try
        {
            // Copies of the filter and page are sent and then compared after the await, so a
            // changed selection also discards the result.
            long selected = _child; int page = _page;
            var result = await _service.ReadAsync(selected, page);
            if (!_active || epoch != System.Threading.Volatile.Read(ref _epoch) || selected != _child || page != _page) return;
            _data = result;
            Render();
        }
        catch (Exception ex)
        {
            if (_active && epoch == System.Threading.Volatile.Read(ref _epoch))
            {
                // On failure the filter goes back to all children and the first page, so the next
                // refresh starts from a known request. Exceptions thrown by Render land here too,
                // because Render runs inside the try.
                Clear(); _child = 0; _page = 0; _status.Message = PortalErrorLocalization.Message(ex, _language); _status.Severity = InfoBarSeverity.Error; _status.IsOpen = true;
            }
        }
        finally { _busy = false; _children.IsEnabled = _refresh.IsEnabled = true; _loading.IsActive = false; }
    }

    void Render()
    {
        _rows.Children.Clear();
        if (_data is null) return;
        _rendering = true;
        try
        {
            _children.Items.Clear();
            var allItem = new ComboBoxItem { Tag = 0L, Content = T("Сите дозволени деца") };
            _children.Items.Add(allItem);
            if (_child == 0) _children.SelectedItem = allItem;
            // Children are matched by id; if _child matches none of them, the picker is left
            // without a selection.
            foreach (var c in ((JArray)_data["children"]!).OfType<JObject>())
            {
                var item = new ComboBoxItem { Tag = c.Value<long>("id"), Content = c.Value<string>("name") };
                _children.Items.Add(item);
                if (_child == c.Value<long>("id")) _children.SelectedItem = item;
            }
        }
        finally { _rendering = false; }
        // Builds the child names used on the cards. ToDictionary throws on a repeated id, and each
        // item's childId must be present because the indexer below is used.
        var names = ((JArray)_data["children"]!).OfType<JObject>().ToDictionary(c => c.Value<long>("id"), c => c.Value<string>("name")!);
        // An empty children array means no access has been granted; otherwise an empty items array
        // gets a nothing-published message.
        if (names.Count == 0) _rows.Children.Add(new TextBlock { Text = T("Нема одобрен пристап до дете. Обратете се до управата."), TextWrapping = TextWrapping.Wrap });
        else if (((JArray)_data["items"]!).Count == 0) _rows.Children.Add(new TextBlock { Text = T("Нема објавени белешки за овој избор."), TextWrapping = TextWrapping.Wrap });
        foreach (var p in ((JArray)_data["items"]!).OfType<JObject>())
        {
            var stack = new StackPanel { Spacing = 8 };
            stack.Children.Add(new TextBlock { Text = names[p.Value<long>("childId")] + " · " + p.Value<string>("programName"), FontSize = 21, TextWrapping = TextWrapping.Wrap });
            // Dates must be in yyyy-MM-dd form; ParseExact throws on any other form.
            stack.Children.Add(new TextBlock { Text = AlmanacValues.DisplayDate(DateOnly.ParseExact(p.Value<string>("date")!, "yyyy-MM-dd", CultureInfo.InvariantCulture), _language) });
            var achievements = new TextBlock { Text = p.Value<string>("achievements"), TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
            AutomationProperties.SetAutomationId(achievements, "CenterFamilyPublication-" + p.Value<long>("sourceId"));
            stack.Children.Add(achievements);
            // The family note is shown only to parents and only when it is non-empty.
            if (_navigation?.School.Role == User_Role.Parent && (p.Value<string>("familyNote") is { Length: > 0 } note))
                stack.Children.Add(new TextBlock { Text = note, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true });
            var card = new Border { Child = stack, Padding = new(18), Style = (Style)Application.Current.Resources["AlmanacCardStyle"] };
            _rows.Children.Add(card);
        }
        _previous.IsEnabled = _page > 0; _next.IsEnabled = _data.Value<bool>("hasMore");
    }

    readonly Button _noticeButton = new();
    CenterNoticeDialog? _notices;

    void ConfigureNoticeButton()
    {
        // Index 3 places the notice button right after the activity button.
        _body.Children.Insert(3, _noticeButton);
        AutomationProperties.SetAutomationId(_noticeButton, "CenterFamilyNotices");
        _noticeButton.Click += async (_, _) =>
        {
            if (!_active || _busy || _activityOpen || _navigation is null) return;
            // Reuses _activityOpen so that loads and the activities dialog stay blocked while the
            // notices dialog is open.
            _activityOpen = true;
            _children.IsEnabled = _refresh.IsEnabled = _activityButton.IsEnabled = _noticeButton.IsEnabled = false;
            var dialog = new CenterNoticeDialog(_navigation, _language, XamlRoot, ActualTheme);
            _notices = dialog;
            try
            {
                await dialog.ShowAsync();
            }
            catch (Exception ex)
            {
                // Errors from the dialog are shown in the status bar only if the page is still
                // active.
                if (_active)
                {
                    _status.Message = PortalErrorLocalization.Message(ex, _language);
                    _status.Severity = InfoBarSeverity.Error;
                    _status.IsOpen = true;
                }
            }
            finally
            {
                dialog.Invalidate();
                _notices = null;
                _activityOpen = false;
                _children.IsEnabled = _refresh.IsEnabled = _activityButton.IsEnabled = _noticeButton.IsEnabled = true;
                // Reloads after the dialog closes, the same way the activities dialog does.
                if (_active) await Load();
            }
        };
    }
}
