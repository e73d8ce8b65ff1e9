/*
 * Shows the signed-in user's profile and active institution connections as cards, and switches
 * between an overview, a support-tickets view and a guide view hosted in an auxiliary frame.
 * OnNavigatedTo takes the login result and language from the navigation parameter, then
 * ApplyLanguage relabels the page and calls LoadSchools, which rebuilds the cards and picks the
 * visible panel. ShowDashboardSection changes sections, while menu clicks and mouse side buttons
 * move section keys between a back stack and a forward stack. After an institution is created or
 * invitations change, the stored credentials are used to log in again and the page is redrawn from
 * the fresh login result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Input;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.Storage.Streams;
using Windows.System;
using WinRT.Interop;
using root;

namespace Almanac;

public sealed partial class DashboardPage : Page
{
    /// <summary>
    /// Used only to log in again after registration or invitation changes, so the page gets the
    /// updated connection list.
    /// </summary>
    private readonly LoginService _loginService = new();
    /// <summary>
    /// Null until OnNavigatedTo receives a DashboardNavigation; until then ApplyLanguage only
    /// stores the language and LoadSchools shows an empty list.
    /// </summary>
    private Data_Out_Login? _loginResult;
    private LanguageX _language;
    /// <summary>
    /// Non-null while a registration window is open; RegisterSchool_Click refuses to open a second
    /// one, and RegistrationWindow_Closed clears it.
    /// </summary>
    private SchoolRegistrationWindow? _registrationWindow;
    /// <summary>
    /// Non-null while a school window is open; SchoolCard_Click opens at most one, and
    /// SchoolWindow_Closed clears it.
    /// </summary>
    private SchoolWindow? _schoolWindow;
    /// <summary>
    /// Key of the shown section, matched against the string Tag of the navigation items.
    /// </summary>
    private string _dashboardSection = "overview";
    /// <summary>
    /// True for the "support" and "center_guide" sections; LoadSchools then shows AuxiliaryFrame
    /// instead of the school panels.
    /// </summary>
    private bool _showProgress;
    /// <summary>
    /// Guide control currently on screen, kept so ApplyLanguage can relabel it; reset on every
    /// section change.
    /// </summary>
    private CenterHelpControl? _centerHelp;
    private AlmanacFeedbackService? _supportService;
    /// <summary>
    /// Support view reused across visits to the support section; OnNavigatedTo clears it because it
    /// is tied to the previous support service.
    /// </summary>
    private SupportTicketsView? _supportView;
    /// <summary>
    /// History of section keys: a menu navigation pushes the current key here and clears
    /// _dashboardForward, and side buttons move keys between the two stacks.
    /// </summary>
    private readonly Stack<string> _dashboardBack = new();
    private readonly Stack<string> _dashboardForward = new();
    /// <summary>
    /// Sequence number of unread checks; only the most recently started check may update the badge.
    /// </summary>
    private int _supportUnreadCheck;

    public DashboardPage()
    {
        InitializeComponent();
        // Refresh the unread badge once the page is in the visual tree, because
        // RefreshSupportUnreadAsync ignores results while the page is not loaded.
        Loaded += async (_, _) => await RefreshSupportUnreadAsync();
        // Registered with handledEventsToo set to true, so side-button presses still arrive when a
        // child control has already handled the pointer event.
        AddHandler(PointerPressedEvent, new PointerEventHandler((_, args) =>
        {
            var point = args.GetCurrentPoint(this);
            // Only mouse button 1 (back) and button 2 (forward) drive section history; other
            // presses pass through untouched.
            if (!point.Properties.IsXButton1Pressed && !point.Properties.IsXButton2Pressed) return;
            args.Handled = true;
            // Back pops from _dashboardBack and saves the current key on _dashboardForward;
            // forward does the reverse. Example: back holds "overview", current is "support", X1
            // pushes "support" onto forward and shows "overview".
            Stack<string> source = point.Properties.IsXButton2Pressed ? _dashboardForward : _dashboardBack;
            Stack<string> target = point.Properties.IsXButton2Pressed ? _dashboardBack : _dashboardForward;
            // With empty history the press is still marked handled, but the section stays as it
            // is.
            if (source.Count == 0) return;
            target.Push(_dashboardSection);
            ShowDashboardSection(source.Pop());
        }), true);
    }

    protected override void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // Any other parameter leaves the page state from the previous navigation unchanged.
        if (e.Parameter is not DashboardNavigation navigation) return;

        _loginResult = navigation.LoginResult;
        _supportView = null;
        // A support service exists only when the login result has a user; without one the support
        // section shows an empty frame and the badge is never refreshed.
        _supportService = _loginResult.User is { } supportUser
            ? new AlmanacFeedbackService(supportUser, null, "almanac:main-user",
                "Тикети за поддршка", "Almanac / Dashboard")
            : null;
        // Hidden until a refresh reports unread replies for the new service.
        SupportUnreadBadge.Visibility = Visibility.Collapsed;
        _language = navigation.Language;
        ApplyLanguage(_language);
        _ = LoadProfileImageAsync(_loginResult.User?.Image_Data);
    }

    public void ApplyLanguage(LanguageX language)
    {
        // The language is stored even before login data exists, so later calls use it.
        _language = language;
        if (_loginResult == null) return;

        var user = _loginResult.User;
        ProfileNameText.Text = BuildDisplayName(user);
        // Users whose username has the "google_" prefix get no @login line, matching
        // BuildDisplayName, which shows their e-mail instead.
        ProfileLoginText.Text = user == null || user.Username?.StartsWith("google_", StringComparison.OrdinalIgnoreCase) == true
            ? string.Empty
            : $"@{user.Username}";
        ProfileLoginText.Visibility = string.IsNullOrWhiteSpace(ProfileLoginText.Text)
            ? Visibility.Collapsed : Visibility.Visible;
        AutomationProperties.SetName(ProfileButton, LocalizationService.Get(language, "UserProfile"));
        ProfileEmailText.Text = user?.EMail ?? string.Empty;
        _ = LoadProfileImageAsync(user?.Image_Data);

        OverviewMenuItem.Content = LocalizationService.Get(language, "Overview");
        ConnectionsMenuItem.Content = LocalizationService.Get(language, "Connections");
        // Institution texts are passed to KindergartenService.Translate as source text, while menu
        // labels are looked up by key through LocalizationService.
        NoSchoolsTitleText.Text = KindergartenService.Translate("Нема поврзани установи", language);
        NoSchoolsDescriptionText.Text = KindergartenService.Translate(
            "Креирајте установа или пронајдете установа со која сакате да се поврзете.", language);
        RegisterSchoolButtonText.Text = KindergartenService.Translate("Креирај установа", language);
        SearchSchoolButtonText.Text = KindergartenService.Translate("Пребарај установи", language);
        AutomationProperties.SetName(RegisterSchoolButton, RegisterSchoolButtonText.Text);
        AutomationProperties.SetName(SearchSchoolButton, SearchSchoolButtonText.Text);
        InvitationsButton.Content = KindergartenService.Translate("Мои покани", language);
        CenterGuideMenuItem.Content = KindergartenService.Translate("Упатства за образовен центар", language);
        SupportMenuItem.Content = LocalizationService.Get(language, "SupportTickets");
        _centerHelp?.ApplyLanguage(language);
        // Rebuild the cards so their names, roles and locations use the new language.
        LoadSchools();
        // Only a support view that is on screen is relabeled here; a cached one is relabeled when
        // ShowDashboardSection shows it again.
        if (AuxiliaryFrame.Content is SupportTicketsView supportView) supportView.ApplyLanguage(language);
    }

    private void LoadSchools()
    {
        // Uses the user's connection list first, then the login-level list, and an empty list when
        // both are null.
        var connections = _loginResult?.User?.Connections ?? _loginResult?.Connection ?? [];
        var today = AlmanacValues.TodayDateTime;
        // A connection is kept unless it is null, User_OK or Company_OK is explicitly false,
        // Archived is true, or its expiry date is before today. Example: User_OK null with no
        // Expire_Date passes; Archived true is dropped.
        var schools = connections
            .Where(connection => connection != null &&
                connection.User_OK != false &&
                connection.Company_OK != false &&
                connection.Archived != true &&
                (!connection.Expire_Date.HasValue || connection.Expire_Date.Value.Date >= today))
            .Select(connection => new SchoolCardItem(
                connection,
                string.IsNullOrWhiteSpace(connection.Short_Name) ? LocalizationService.Get(_language, "School") : connection.Short_Name,
                BuildLocation(connection),
                LocalizationService.RoleName(connection, _language)))
            .ToList();

        SchoolsItems.ItemsSource = schools;
        // Logos load without being awaited; each card raises PropertyChanged when its image is
        // ready, so the list can appear before the images.
        foreach (var school in schools) _ = school.LoadLogoAsync();
        var hasSchools = schools.Count > 0;
        // At most one of the three areas is visible: the auxiliary frame in support and guide
        // sections, otherwise the school list or the empty-state panel.
        SchoolsPanel.Visibility = !_showProgress && hasSchools ? Visibility.Visible : Visibility.Collapsed;
        EmptySchoolsPanel.Visibility = !_showProgress && !hasSchools ? Visibility.Visible : Visibility.Collapsed;
        AuxiliaryFrame.Visibility = _showProgress ? Visibility.Visible : Visibility.Collapsed;
    }

    private void UserNavigation_ItemInvoked(NavigationView sender, NavigationViewItemInvokedEventArgs args)
    {
        // Ignores items with no string tag and reselection of the current section, so history
        // never gets a duplicate entry for the same key.
        if (args.InvokedItemContainer is not NavigationViewItem { Tag: string key } || string.IsNullOrEmpty(key) || key == _dashboardSection) return;
        _dashboardBack.Push(_dashboardSection);
        // A new menu navigation discards forward history, as a browser does.
        _dashboardForward.Clear();
        ShowDashboardSection(key);
    }

    /// <summary>
    /// Does not record history itself; callers push onto the stacks before calling it.
    /// </summary>
    private void ShowDashboardSection(string key)
    {
        _dashboardSection = key;
        // Searches both the main and footer items; the selection becomes null when no item has
        // this tag.
        UserNavigation.SelectedItem = UserNavigation.MenuItems.OfType<NavigationViewItem>()
            .Concat(UserNavigation.FooterMenuItems.OfType<NavigationViewItem>())
            .FirstOrDefault(item => item.Tag as string == key);
        _showProgress = key is "support" or "center_guide";
        SchoolActions.Visibility = key == "support" ? Visibility.Collapsed : Visibility.Visible;
        // Cleared for every section; only the guide branch sets it again.
        _centerHelp = null;
        // With no support service, "support" falls through to the last branch, so the frame is
        // shown but empty.
        if (key == "support" && _supportService != null)
        {
            if (_supportView == null)
            {
                _supportView = new SupportTicketsView(_supportService, _language);
                // Back from the support view counts as a new navigation to the overview, recorded
                // in history like a menu click.
                _supportView.BackRequested += (_, _) =>
                {
                    _dashboardBack.Push(_dashboardSection);
                    _dashboardForward.Clear();
                    ShowDashboardSection("overview");
                };
                _supportView.UnreadRepliesChanged += async (_, _) => await RefreshSupportUnreadAsync();
            }
            _supportView.ApplyLanguage(_language);
            AuxiliaryFrame.Content = _supportView;
        }
        else if (key == "center_guide")
        {
            // A new guide control is built on each visit and stored in _centerHelp so
            // ApplyLanguage can reach it.
            AuxiliaryFrame.Content = new Page { Content = new ScrollViewer { Content = _centerHelp = new CenterHelpControl(_language, null, null) } };
        }
        else
        {
            AuxiliaryFrame.Content = null;
        }

        // Reapplies panel visibility for the new _showProgress value.
        LoadSchools();
        _ = RefreshSupportUnreadAsync();
    }

    /// <summary>
    /// The service and a check number are captured before the await; the badge changes only if the
    /// page is still loaded, the service is the same one, and no newer check started. Example:
    /// checks 3 and 4 run and 3 finishes last, so its result is dropped. Failures leave the badge
    /// as it was.
    /// </summary>
    private async Task RefreshSupportUnreadAsync()
    {
        var service = _supportService;
        if (service == null) return;
        int check = ++_supportUnreadCheck;
        try
        {
            bool unread = await service.HasUnreadRepliesAsync();
            if (IsLoaded && ReferenceEquals(service, _supportService) && check == _supportUnreadCheck)
                SupportUnreadBadge.Visibility = unread ? Visibility.Visible : Visibility.Collapsed;
        }
        catch (Exception) { }
    }

    private string BuildLocation(User_Connection connection)
    {
        // Joins the non-blank parts with " · ": a city with a blank address gives just the city,
        // and both blank give the localized fallback.
        var location = string.Join(" · ", new[] { connection.City, connection.Address }
            .Where(value => !string.IsNullOrWhiteSpace(value)));
        return string.IsNullOrWhiteSpace(location) ? LocalizationService.Get(_language, "SchoolConnection") : location;
    }

    private async void RegisterSchool_Click(object sender, RoutedEventArgs e)
    {
        var user = _loginResult?.User;
        // Only one registration window at a time, and only for a logged-in user.
        if (user == null || _registrationWindow != null) return;

        try
        {
            var dialog = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = KindergartenService.Translate("Креирај установа", _language),
                RequestedTheme = ActualTheme
            };
            var types = new ListView
            {
                SelectionMode = ListViewSelectionMode.Single,
                MinWidth = 340
            };
            foreach (var (value, text, glyph) in new[] { ("school", "Училиште", "\uE80F"), ("kindergarten", "Детска градинка", "\uE716"), ("education_center", "Образовен центар", "\uE7BE") })
                types.Items.Add(new ListViewItem
                {
                    Content = new StackPanel
                    {
                        Orientation = Orientation.Horizontal,
                        Spacing = 16,
                        Padding = new Thickness(12),
                        Children =
                        {
                            new FontIcon { Glyph = glyph },
                            new TextBlock { Text = KindergartenService.Translate(text, _language), VerticalAlignment = VerticalAlignment.Center }
                        }
                    },
                    Tag = value
                });
            dialog.Content = types;
            dialog.PrimaryButtonText = LocalizationService.Get(_language, "Continue");
            dialog.IsPrimaryButtonEnabled = false;
            dialog.CloseButtonText = LocalizationService.Get(_language, "Cancel");
            types.SelectionChanged += (_, _) => dialog.IsPrimaryButtonEnabled = types.SelectedItem != null;
            // Cancelling leaves _registrationWindow null, so the guard below returns.
            if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;

            // The selected item's Tag is the type key; "school" is used only if no tag can be
            // read.
            _registrationWindow = new SchoolRegistrationWindow(
                user,
                _language,
                ActualTheme,
                (types.SelectedItem as ListViewItem)?.Tag?.ToString() ?? "school");
        }
        catch (Exception ex)
        {
            var error = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = KindergartenService.Translate("Креирај установа", _language),
                Content = ex.Message,
                CloseButtonText = LocalizationService.Get(_language, "Cancel")
            };
            await error.ShowAsync();
            return;
        }
        if (_registrationWindow is null) return;
        // Handlers are attached only once the window exists; SchoolCreated triggers a fresh login
        // and Closed unhooks them and clears the field.
        _registrationWindow.SchoolCreated += RegistrationWindow_SchoolCreated;
        _registrationWindow.Closed += RegistrationWindow_Closed;
        _registrationWindow.Activate();
    }

    private void SchoolCard_Click(object sender, RoutedEventArgs e)
    {
        // The card button's Tag carries its connection; a second school window is never opened
        // while one exists.
        if (sender is not Button { Tag: User_Connection connection } || _loginResult == null || _schoolWindow != null) return;
        var mainAppWindow = App.MainUserAppWindow;
        if (mainAppWindow == null) return;
        _schoolWindow = new SchoolWindow(_loginResult, connection, _language, ActualTheme);
        _schoolWindow.LanguageChanged += SchoolWindow_LanguageChanged;
        _schoolWindow.Closed += SchoolWindow_Closed;
        // The main window stays hidden while the school window is open and is shown again in
        // SchoolWindow_Closed.
        mainAppWindow.AppWindow.Hide();
        _schoolWindow.Activate();
    }

    private void SchoolWindow_Closed(object sender, WindowEventArgs args)
    {
        // Unhooks before clearing the field so a later card click can open a new window cleanly.
        if (_schoolWindow is not null)
        {
            _schoolWindow.LanguageChanged -= SchoolWindow_LanguageChanged;
            _schoolWindow.Closed -= SchoolWindow_Closed;
        }
        _schoolWindow = null;
        var mainAppWindow = App.MainUserAppWindow;
        if (mainAppWindow == null) return;
        mainAppWindow.AppWindow.Show();
        mainAppWindow.Activate();
    }

    /// <summary>
    /// A language picked inside the school window is forwarded to the main window's profile
    /// language.
    /// </summary>
    private void SchoolWindow_LanguageChanged(object? sender, LanguageX language) =>
        App.MainUserAppWindow?.ApplyProfileLanguage(language);

    private async void Invitations_Click(object sender, RoutedEventArgs e)
    {
        var selected = _loginResult?.User;
        if (selected == null) return;
        // Disabled for the whole operation so the dialog and re-login cannot run twice at once.
        InvitationsButton.IsEnabled = false;
        try
        {
            // A false result means nothing changed, so no re-login happens.
            if (!await InstitutionInvitationsDialog.ShowAsync(XamlRoot, selected, null, _language)) return;
            // Logs in again with the stored credentials to fetch the updated connection list.
            var login = await _loginService.LoginAsync(selected.Username, selected.Password);
            if (login?.Success == true)
            {
                _loginResult = login;
                ApplyLanguage(_language);
                return;
            }
            // A failed re-login after a saved change is raised so it appears through the same
            // error dialog as other failures.
            throw new InvalidOperationException(
                "Промената е зачувана, но освежувањето на пристапот не успеа. Најавете се повторно.");
        }
        catch (Exception ex)
        {
            var error = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = KindergartenService.Translate("Мои покани", _language),
                Content = PortalErrorLocalization.Message(ex, _language),
                CloseButtonText = KindergartenService.Translate("Назад", _language)
            };
            await error.ShowAsync();
        }
        finally
        {
            InvitationsButton.IsEnabled = true;
        }
    }

    private async void RegistrationWindow_SchoolCreated(object? sender, EventArgs e)
    {
        var user = _loginResult?.User;
        // Re-login needs a username and, unless AlmanacApiClient.IsGoogle is set, a non-empty
        // password; otherwise the page keeps its old connections.
        if (user == null || string.IsNullOrWhiteSpace(user.Username) ||
            (!AlmanacApiClient.IsGoogle && string.IsNullOrEmpty(user.Password))) return;

        try
        {
            var login = await _loginService.LoginAsync(user.Username, user.Password);
            // An unsuccessful login leaves the current login result and cards as they are.
            if (login?.Success != true) return;

            _loginResult = login;
            // Redrawn only while the page is loaded, since the window can report success after the
            // user has left.
            if (IsLoaded) ApplyLanguage(_language);
        }
        catch (Exception ex)
        {
            // Exceptions are recorded for diagnostics rather than shown to the user.
            DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.UnhandledFailure, ex);
        }
    }

    private void RegistrationWindow_Closed(object sender, WindowEventArgs args)
    {
        // Unhooks both handlers and clears the field so RegisterSchool_Click can open a new
        // window.
        if (_registrationWindow == null) return;
        _registrationWindow.SchoolCreated -= RegistrationWindow_SchoolCreated;
        _registrationWindow.Closed -= RegistrationWindow_Closed;
        _registrationWindow = null;
    }

    private async void SearchSchool_Click(object sender, RoutedEventArgs e)
    {
        if (_loginResult?.User == null) return;

        var typeComboBox = new ComboBox
        {
            Header = KindergartenService.Translate("Тип на установа", _language),
            HorizontalAlignment = HorizontalAlignment.Stretch
        };
        foreach (var (value, text) in new[] { ("school", "Училиште"), ("kindergarten", "Детска градинка"), ("education_center", "Образовен центар") })
            typeComboBox.Items.Add(new ComboBoxItem
            {
                Content = KindergartenService.Translate(text, _language),
                Tag = value
            });
        typeComboBox.SelectedIndex = 0;
        var searchText = new TextBox
        {
            PlaceholderText = KindergartenService.Translate("Пребарај установи", _language),
            MaxLength = 80
        };
        var searchDialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            Title = KindergartenService.Translate("Пребарај установи", _language),
            Content = new StackPanel
            {
                Spacing = 12,
                Children = { typeComboBox, searchText }
            },
            PrimaryButtonText = KindergartenService.Translate("Пребарај установи", _language),
            CloseButtonText = LocalizationService.Get(_language, "Cancel")
        };
        // Cancelling, or search text shorter than two characters after trimming, ends the search
        // with no request.
        if (await searchDialog.ShowAsync() != ContentDialogResult.Primary || searchText.Text.Trim().Length < 2) return;

        try
        {
            var result = await AlmanacApiClient.SendAsync(_loginResult.User, "almanac.school.search",
                new { searchText = searchText.Text.Trim(), type = (typeComboBox.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "school" });
            // A missing "items" array gives an empty list; missing fields become empty strings,
            // and a missing status counts as "available".
            var schools = (result["items"] as JArray)?.OfType<JObject>().Select(item => new SchoolSearchResult(
                item.Value<string>("guid") ?? string.Empty,
                item.Value<string>("shortName") ?? string.Empty,
                item.Value<string>("city"),
                item.Value<string>("connectionStatus") ?? "available")).ToList() ?? [];

            var dialog = new ListView
            {
                ItemsSource = schools,
                SelectionMode = ListViewSelectionMode.Single,
                MinWidth = 420,
                MaxHeight = 420
            };
            var picker = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = KindergartenService.Translate("Пребарај установи", _language),
                Content = dialog,
                PrimaryButtonText = LocalizationService.Get(_language, "RequestConnection"),
                CloseButtonText = LocalizationService.Get(_language, "Cancel")
            };
            // A connection request is sent only for a selected result whose status is exactly
            // "available"; other choices end silently.
            if (await picker.ShowAsync() != ContentDialogResult.Primary || dialog.SelectedItem is not SchoolSearchResult item || item.Status != "available") return;

            await AlmanacApiClient.SendAsync(_loginResult.User, "almanac.school.connection.request", ConnectionRequest(item.Guid));
            var requestSent = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = KindergartenService.Translate("Пребарај установи", _language),
                Content = LocalizationService.Get(_language, "ConnectionRequested"),
                CloseButtonText = LocalizationService.Get(_language, "Continue")
            };
            await requestSent.ShowAsync();
        }
        catch (Exception ex)
        {
            var error = new ContentDialog
            {
                XamlRoot = XamlRoot,
                Title = KindergartenService.Translate("Пребарај установи", _language),
                Content = ex.Message,
                CloseButtonText = LocalizationService.Get(_language, "Cancel")
            };
            await error.ShowAsync();
        }
    }

    /// <summary>The connection request for one institution, named by its GUID as every institution request names it.</summary>
    internal static object ConnectionRequest(string companyGuid) => new { companyGuid };

    private async Task LoadProfileImageAsync(string? rawValue)
    {
        // Resets to the fallback icon first, so an empty or bad value never leaves the previous
        // user's image on screen.
        ProfileImage.Source = null;
        AvatarFallbackGlyph.Visibility = Visibility.Visible;
        if (string.IsNullOrWhiteSpace(rawValue)) return;

        try
        {
            var base64 = rawValue;
            var separator = base64.IndexOf(',');
            // Strips a data-URL header only when the value starts with "data:" and contains a
            // comma, e.g. "data:image/png;base64,AAAA" becomes "AAAA"; plain base64 is used
            // unchanged.
            if (base64.StartsWith("data:", StringComparison.OrdinalIgnoreCase) && separator >= 0)
                base64 = base64[(separator + 1)..];

            var bytes = Convert.FromBase64String(base64);
            using var stream = new InMemoryRandomAccessStream();
            using (var writer = new Windows.Storage.Streams.DataWriter(stream))
            {
                writer.WriteBytes(bytes);
                await writer.StoreAsync();
                await writer.FlushAsync();
                // Detaching keeps the stream open when the writer is disposed at the end of this
                // block.
                writer.DetachStream();
            }
            // Rewinds to the start so the decoder reads the bytes just written.
            stream.Seek(0);
            var image = new BitmapImage();
            await image.SetSourceAsync(stream);
            ProfileImage.Source = image;
            AvatarFallbackGlyph.Visibility = Visibility.Collapsed;
        }
        catch
        {
            ProfileImage.Source = null;
            AvatarFallbackGlyph.Visibility = Visibility.Visible;
        }
    }

    private async void Profile_Click(object sender, RoutedEventArgs e)
    {
        // Needs both a logged-in user and the main window, whose handle and language callback are
        // given to the dialog.
        if (_loginResult?.User is not { } user || App.MainUserAppWindow is not { } mainAppWindow) return;

        ProfileButton.IsEnabled = false;
        try
        {
            var updated = await UserProfileDialog.ShowAsync(user, XamlRoot, ActualTheme, _language,
                WindowNative.GetWindowHandle(mainAppWindow), mainAppWindow.ApplyProfileLanguage);
            // When the dialog reports an update, the app returns to the login screen and nothing
            // else here runs.
            if (updated)
            {
                ((App)Microsoft.UI.Xaml.Application.Current).ReturnToLogin();
                return;
            }

            // Otherwise the current page language is reapplied to the main window and the avatar
            // is reloaded from the user's current image data.
            mainAppWindow.ApplyProfileLanguage(_language);
            await LoadProfileImageAsync(user.Image_Data);
        }
        catch (Exception ex)
        {
            var error = new ContentDialog
            {
                XamlRoot = XamlRoot,
                RequestedTheme = ActualTheme,
                Content = KindergartenService.Translate(ex.Message, _language),
                CloseButtonText = KindergartenService.Translate("Затвори", _language)
            };
            await error.ShowAsync();
        }
        finally
        {
            ProfileButton.IsEnabled = true;
        }
    }

    private static string BuildDisplayName(root.User? user)
    {
        if (user == null) return string.Empty;
        // Joins name and surname and trims, so name "A" with surname null gives "A"; when both are
        // empty, usernames with the "google_" prefix show the e-mail, others the username.
        var fullName = $"{user.Name} {user.Surname}".Trim();
        return string.IsNullOrWhiteSpace(fullName)
            ? user.Username?.StartsWith("google_", StringComparison.OrdinalIgnoreCase) == true
                ? user.EMail ?? string.Empty
                : user.Username ?? string.Empty
            : fullName;
    }
}
