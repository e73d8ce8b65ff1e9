/*
 * Shows one school's access records as a paged list of either link requests or linked members,
 * filtered by state, and lets the user approve, reject, change the role of, or revoke each entry.
 * Every button and filter change goes through Run, which allows one operation at a time, blocks
 * input while it runs and turns failures into an error bar. Load fetches a page from
 * InstitutionAccessService into _data, and Render rebuilds the cards from it. _changing mutes the
 * combo box handlers while they are refilled in code. _loadEpoch and _active make replies that
 * arrive after a newer load or after leaving the page get dropped.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using TranslateX;
using Page = Microsoft.UI.Xaml.Controls.Page;

namespace Almanac;

public sealed partial class InstitutionAccessPage : Page
{
    private readonly StackPanel _body = new StackPanel { Spacing = 14, Padding = new Thickness(28) };
    private readonly StackPanel _rows = new StackPanel { Spacing = 12 };
    private readonly StackPanel _filters = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12 };
    private readonly ComboBox _kind = new ComboBox { MinWidth = 240 };
    private readonly ComboBox _state = new ComboBox { MinWidth = 180 };
    private readonly InfoBar _status = new InfoBar { IsClosable = true };
    private readonly ProgressRing _loading = new ProgressRing { Width = 32, Height = 32 };
    private readonly TextBlock _heading = new TextBlock { FontSize = 28 };
    private readonly TextBlock _pageLabel = new TextBlock();
    private readonly TextBlock _institution = new TextBlock { FontSize = 20, TextWrapping = TextWrapping.Wrap };
    private readonly Button _refresh = new Button();
    private readonly Button _previous = new Button();
    private readonly Button _next = new Button();
    private readonly Button _invitations = new Button();
    private InstitutionAccessService _service;
    private SchoolModuleNavigation _navigation;
    private LanguageX _language;
    /// <summary>
    /// Last page reply; the code reads its "hasMore", "canWrite", "items" and "assignableRoles"
    /// fields, and it is null while loading or after a failure.
    /// </summary>
    private JObject _data;
    private string _kindKey = "requests";
    private string _stateKey = "pending";
    /// <summary>
    /// Zero-based page index; the label shows it plus one.
    /// </summary>
    private int _page;
    /// <summary>
    /// Bumped by every Load and by leaving the page, so a reply is applied only if no other bump
    /// happened while it was awaited.
    /// </summary>
    private int _loadEpoch;
    /// <summary>
    /// True while Run is executing work; it stops a second operation from starting and disables
    /// paging.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// While true, both SelectionChanged handlers return at once, so refilling the combo boxes in
    /// code does not start loads.
    /// </summary>
    private bool _changing;
    /// <summary>
    /// True between navigating to and from the page; Run, Load and Decide check it after awaits so
    /// they don't touch a page the user has left.
    /// </summary>
    private bool _active;

    private string T(string text) => KindergartenService.Translate(text, _language);

    public InstitutionAccessPage()
    {
        AutomationProperties.SetAutomationId(_kind, "AccessKind");
        AutomationProperties.SetAutomationId(_state, "AccessState");
        Content = new ScrollViewer { Content = _body };
        _body.Children.Add(_institution);
        _body.Children.Add(_heading);
        _body.Children.Add(_status);
        _filters.Children.Add(_kind);
        _filters.Children.Add(_state);
        _filters.Children.Add(_refresh);
        _body.Children.Add(_filters);
        _body.Children.Add(_loading);
        _body.Children.Add(_rows);
        var paging = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 14 };
        paging.Children.Add(_previous);
        paging.Children.Add(_pageLabel);
        paging.Children.Add(_next);
        _body.Children.Add(paging);
        // Each click handler wraps its work in Run, so the busy guard, the input lock and the
        // error handling apply to all of them.
        _refresh.Click += async (_, _) => await Run(Load);
        _filters.Children.Add(_invitations);
        _invitations.Click += async (_, _) => await Run(async () =>
        {
            var navigation = _navigation;
            if (navigation is not null)
            {
                await InstitutionInvitationsDialog.ShowAsync(XamlRoot, navigation.User, navigation.School, _language);
                // The dialog is awaited, so the user may have left meanwhile; the list is reloaded
                // only if the page is still active.
                if (_active)
                    await Load();
            }
        });
        _previous.Click += async (_, _) => await Run(async () => { if (_page > 0) { _page--; await Load(); } });
        // hasMore is checked again here, not only through the button's enabled state.
        _next.Click += async (_, _) => await Run(async () => { if (_data?.Value<bool>("hasMore") == true) { _page++; await Load(); } });
        _kind.SelectionChanged += async (_, _) =>
        {
            if (_changing || _busy || _kind.SelectedItem is not ComboBoxItem item || item.Tag is not string value)
                return;
            _kindKey = value;
            // The state is reset to this kind's default before ConfigureStates, because that
            // method selects the item whose tag equals _stateKey and First throws if the old
            // state, such as "pending", is not among the new kind's states.
            _stateKey = value == "requests" ? "pending" : "active";
            _page = 0;
            // Clearing _data before Render shows an empty list and disables Next until the new
            // kind's first page arrives.
            _data = null;
            ConfigureStates();
            Render();
            await Run(Load);
        };
        _state.SelectionChanged += async (_, _) =>
        {
            if (_changing || _busy || _state.SelectedItem is not ComboBoxItem item || item.Tag is not string value)
                return;
            _stateKey = value;
            _page = 0;
            await Run(Load);
        };
    }

    /// <summary>
    /// Reports false while an operation is running, so navigation can be held until it finishes.
    /// </summary>
    public Task<bool> CanLeaveAsync() => Task.FromResult(!_busy);

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        // Without a SchoolModuleNavigation parameter _active stays false, so Run does nothing and
        // the page stays empty.
        if (e.Parameter is not SchoolModuleNavigation navigation)
            return;
        // Must be set before Run, which returns without calling Load while the page is inactive.
        _active = true;
        _navigation = navigation;
        _institution.Text = navigation.School.Short_Name;
        _service = new InstitutionAccessService(navigation.User, navigation.School);
        ApplyLanguage(navigation.Language);
        await Run(Load);
    }

    protected override void OnNavigatedFrom(NavigationEventArgs e)
    {
        _active = false;
        // Any load still awaiting its reply will now see a different epoch and discard that reply.
        Interlocked.Increment(ref _loadEpoch);
        _service?.Invalidate();
        _data = null;
        _rows.Children.Clear();
        base.OnNavigatedFrom(e);
    }

    public void ApplyLanguage(LanguageX language)
    {
        _language = language;
        // Only LanguageX.Arapski flips the layout to right-to-left.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _heading.Text = T("Пристап и улоги");
        _refresh.Content = T("Освежи");
        _previous.Content = T("Претходна");
        _next.Content = T("Следна");
        _invitations.Content = T("Покани за родители и кадар");
        // Suppresses _kind's SelectionChanged while its items are replaced; ConfigureStates keeps
        // the flag set because it restores the value it found.
        _changing = true;
        _kind.Items.Clear();
        foreach (var (value, label) in new[] { ("requests", "Барања за поврзување"), ("members", "Поврзани корисници") })
            _kind.Items.Add(new ComboBoxItem { Tag = value, Content = T(label) });
        // Keeps the current kind selected after the items are rebuilt in the new language.
        _kind.SelectedItem = _kind.Items.OfType<ComboBoxItem>().First(x => (string)x.Tag == _kindKey);
        ConfigureStates();
        _changing = false;
        Render();
    }

    private void ConfigureStates()
    {
        // Saves the caller's flag instead of clearing it, so a call made from ApplyLanguage does
        // not end that caller's suppression early.
        var restore = _changing;
        _changing = true;
        try
        {
            _state.Items.Clear();
            foreach (var value in _kindKey == "requests"
                ? new[] { "pending", "approved", "rejected", "all" }
                : new[] { "active", "revoked", "all" })
                _state.Items.Add(new ComboBoxItem { Tag = value, Content = Status(value) });
            _state.SelectedItem = _state.Items.OfType<ComboBoxItem>().First(x => (string)x.Tag == _stateKey);
        }
        finally
        {
            _changing = restore;
        }
    }

    /// <summary>
    /// "all" and any unknown key fall through to the last label.
    /// </summary>
    private string Status(string key) => T(key switch
    {
        "pending" => "Чека одлука", "approved" => "Одобрено", "rejected" => "Одбиено",
        "active" => "Активна врска", "revoked" => "Повлечена врска", _ => "Сите"
    });

    /// <summary>
    /// Role codes outside the six listed, such as 4, map to the unsupported-role label.
    /// </summary>
    private string Role(int code) => T(code switch
    {
        1 => "Основач", 2 => "Директор", 3 => "Менаџер",
        23 => "Наставник", 24 => "Ученик", 25 => "Родител", _ => "Неподдржана улога"
    });

    /// <summary>
    /// Returns without running anything if another operation is in progress or the page is
    /// inactive. A failure clears the list and invalidates the service so the next read does not
    /// rely on it, and the error is shown only if the page is still active.
    /// </summary>
    private async Task Run(Func<Task> work)
    {
        if (_busy || !_active)
            return;
        _busy = true;
        _loading.IsActive = true;
        _body.IsHitTestVisible = false;
        _status.IsOpen = false;
        try
        {
            await work();
        }
        catch (Exception exception)
        {
            _data = null;
            _rows.Children.Clear();
            _service?.Invalidate();
            if (_active)
            {
                _status.Message = PortalErrorLocalization.Message(exception, _language);
                _status.Severity = InfoBarSeverity.Error;
                _status.IsOpen = true;
            }
        }
        finally
        {
            _busy = false;
            _loading.IsActive = false;
            _body.IsHitTestVisible = true;
            // Runs after _busy is cleared, so Previous and Next become usable again according to
            // _page and hasMore.
            Paging();
        }
    }

    private async Task Load()
    {
        if (!_active)
            return;
        // Interlocked.Increment returns the new value, which this call keeps as its own epoch for
        // the check below.
        var epoch = Interlocked.Increment(ref _loadEpoch);
        _data = null;
        _rows.Children.Clear();
        Paging();
        var data = await _service.ReadAsync(_kindKey, _stateKey, _page);
        // Drops the reply if the user left or a newer load or navigation bumped the epoch while it
        // was awaited.
        if (!_active || epoch != Volatile.Read(ref _loadEpoch))
            return;
        _data = data;
        Render();
    }

    private TextBlock Text(string text) => new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };

    private void Paging()
    {
        _previous.IsEnabled = !_busy && _page > 0;
        _next.IsEnabled = !_busy && _data?.Value<bool>("hasMore") == true;
        // Formats the one-based page number with the culture for the current language, so _page 0
        // shows "1".
        _pageLabel.Text = (_page + 1).ToString(AlmanacValues.Culture(_language));
    }

    private void Render()
    {
        _rows.Children.Clear();
        Paging();
        if (_data is null)
            return;
        // Shows a read-only notice when the reply's canWrite is false.
        if (!_data.Value<bool>("canWrite"))
            _rows.Children.Add(Text(T("Дозволен е само преглед.")));
        // Entries in items that are not JSON objects are skipped.
        var items = ((JArray)_data["items"]).OfType<JObject>().ToArray();
        if (items.Length == 0)
            _rows.Children.Add(Text(T("Нема записи.")));
        foreach (var row in items)
        {
            var panel = new StackPanel { Spacing = 10 };
            var name = row.Value<string>("name");
            var username = row.Value<string>("username");
            panel.Children.Add(new TextBlock { Text = String.IsNullOrWhiteSpace(name) ? T("Сметката не е достапна.") : name, FontSize = 20, TextWrapping = TextWrapping.Wrap });
            if (!String.IsNullOrEmpty(username))
                panel.Children.Add(Text(username));
            panel.Children.Add(Text("XNet ID: " + row["userId"] + " · ID: " + row["id"]));
            panel.Children.Add(Text(Status(row.Value<string>("status"))));
            // Member cards show the role; request cards show the creation time instead.
            if (_kindKey == "members")
                panel.Children.Add(Text(Role(row.Value<int>("role"))));
            else
                panel.Children.Add(Text(AlmanacValues.DisplayInstant(row.Value<string>("createdAt"), _language)));
            var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 };
            // Adds a button only when the row's flag is true, giving it an automation id such as
            // "Access-approve-42" for userId 42.
            void add(string flag, string label, string action)
            {
                if (!row.Value<bool>(flag))
                    return;
                var button = new Button { Content = T(label) };
                AutomationProperties.SetAutomationId(button, $"Access-{action}-{row.Value<int>("userId")}");
                // Decide runs inside Run, so while its dialog is open the page counts as busy.
                button.Click += async (_, _) => await Run(() => Decide(action, row));
                actions.Children.Add(button);
            }
            add("canApprove", "Одобри", "approve");
            add("canReject", "Одбиј", "reject");
            add("canChangeRole", "Промени улога", "role");
            add("canRevoke", "Повлечи пристап", "revoke");
            panel.Children.Add(actions);
            _rows.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(18), Child = panel });
        }
    }

    /// <summary>
    /// Confirms one action on one row in a dialog, sends it through ChangeAsync, then reloads and
    /// reports the outcome in the status bar.
    /// </summary>
    private async Task Decide(string action, JObject row)
    {
        if (_data is null)
            return;
        var panel = new StackPanel { Spacing = 12, MinWidth = 320 };
        panel.Children.Add(Text(_institution.Text));
        panel.Children.Add(Text($"{row.Value<string>("name")} ({row.Value<string>("username")})"));
        panel.Children.Add(Text("XNet ID: " + row["userId"] + " · ID: " + row["id"]));
        panel.Children.Add(Text(T("Одлуката важи само за избраната установа.")));
        var role = new ComboBox { Header = T("Улога"), HorizontalAlignment = HorizontalAlignment.Stretch };
        var choosesRole = action == "approve" || action == "role";
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = T(action == "approve" ? "Одобри" : action == "reject" ? "Одбиј" : action == "role" ? "Промени улога" : "Повлечи пристап"),
            Content = panel,
            PrimaryButtonText = T("Потврди"),
            CloseButtonText = T("Назад"),
            DefaultButton = ContentDialogButton.Close
        };
        if (choosesRole)
        {
            foreach (var value in ((JArray)_data["assignableRoles"]).Values<int>())
                role.Items.Add(new ComboBoxItem { Tag = value, Content = Role(value) });
            panel.Children.Add(role);
            // For approve and role changes, Confirm stays disabled until the handler below allows
            // it.
            dialog.IsPrimaryButtonEnabled = false;
            role.SelectionChanged += (_, _) =>
            {
                var selected = role.SelectedItem as ComboBoxItem;
                // Approve accepts any chosen role; a role change needs a role different from the
                // current one, so with current role 23, choosing 23 keeps Confirm disabled and
                // choosing 25 enables it.
                dialog.IsPrimaryButtonEnabled = selected is not null && (action == "approve" || (int)selected.Tag != row.Value<int>("role"));
            };
            if (action == "role")
                role.SelectedItem = role.Items.OfType<ComboBoxItem>().FirstOrDefault(i => (int)i.Tag == row.Value<int>("role"));
        }
        if (await dialog.ShowAsync() != ContentDialogResult.Primary)
            return;
        // Reject and revoke send no role; if ChangeAsync throws, Run shows the error.
        var response = await _service.ChangeAsync(action, row, choosesRole ? (int)(role.SelectedItem as ComboBoxItem).Tag : null);
        if (!_active)
            return;
        try
        {
            // The change is already stored here, so a failed reload is caught locally and shown as
            // a saved-with-warning message instead of reaching Run's error handling.
            await Load();
        }
        catch (Exception exception)
        {
            _data = null;
            _rows.Children.Clear();
            _status.Message = T("Промената е зачувана.") + " " + PortalErrorLocalization.Message(exception, _language);
            _status.Severity = InfoBarSeverity.Warning;
            _status.IsOpen = true;
            return;
        }
        // A "failed" cacheRefresh value turns the success message into a warning that the cache
        // was not refreshed.
        _status.Message = T(response.Value<string>("cacheRefresh") == "failed" ? "Промената е зачувана, но кешот не е освежен." : "Промената е зачувана.");
        _status.Severity = response.Value<string>("cacheRefresh") == "failed" ? InfoBarSeverity.Warning : InfoBarSeverity.Success;
        _status.IsOpen = true;
    }
}
