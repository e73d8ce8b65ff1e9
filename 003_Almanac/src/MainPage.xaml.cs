/*
 * Sign-in page that logs a user in either with a username and password or through a Google browser
 * flow, then hands the login result to the App to open the main user window. On load it subscribes
 * to the host window's language changes and tries, in order, a remembered Google session and then
 * remembered credentials. All sign-in paths share the _signingIn flag through SetBusy, which
 * disables the inputs and relabels the login button, so only one attempt runs at a time. Errors
 * are shown in the Status info bar after translation into the current language.
 */
using System;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.System;

namespace Almanac;

public sealed partial class MainPage : Page
{
    /// <summary>
    /// Set on Loaded and cleared on Unloaded; it is checked for null before unsubscribing.
    /// </summary>
    private MainWindow _hostWindow;
    private readonly LoginService _loginService = new();
    private LanguageX _language;
    /// <summary>
    /// Re-entrancy guard: each sign-in method returns at once while it is true, so an Enter key
    /// press and a button click cannot start two logins.
    /// </summary>
    private bool _signingIn;

    public MainPage()
    {
        this.InitializeComponent();
        Loaded += MainPage_Loaded;
        Unloaded += MainPage_Unloaded;
    }

    public void FocusUsername() => Username.Focus(FocusState.Programmatic);

    /// <summary>
    /// Restore order matters: a remembered Google session wins; if only a remembered Google account
    /// exists the page stops and waits for the user; stored credentials are used only when neither
    /// Google record is present.
    /// </summary>
    private async void MainPage_Loaded(object sender, RoutedEventArgs e)
    {
        _hostWindow = App.MainAppWindow;
        _language = _hostWindow.SelectedLanguage;
        _hostWindow.LanguageChanged += MainWindow_LanguageChanged;
        ApplyLanguage();
        FocusUsername();
        var session = RememberedGoogleSession.Read();
        if (session is not null)
        {
            await RestoreGoogleAsync(session.Value.Username, session.Value.Session);
            return;
        }
        if (!string.IsNullOrEmpty(GoogleBrowserLogin.RememberedAccount))
        {
            return;
        }
        var credentials = RememberedLogin.Read();
        if (credentials is not null)
        {
            Username.Text = credentials.Value.Username;
            Password.Password = credentials.Value.Password;
            await SignInAsync();
        }
    }

    /// <summary>
    /// Unsubscribing keeps the window's LanguageChanged event from calling into this page after it
    /// leaves the tree.
    /// </summary>
    private void MainPage_Unloaded(object sender, RoutedEventArgs e)
    {
        if (_hostWindow is not null)
        {
            _hostWindow.LanguageChanged -= MainWindow_LanguageChanged;
        }
        _hostWindow = null;
    }

    private void MainWindow_LanguageChanged(object sender, LanguageX language)
    {
        _language = language;
        ApplyLanguage();
    }

    private void ApplyLanguage()
    {
        // Only LanguageX.Arapski switches the page to right-to-left; every other language stays
        // left-to-right.
        FlowDirection = _language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        IntroductionText.Text = LocalizationService.Get(_language, "Hero");
        FeatureStudentsText.Text = LocalizationService.Get(_language, "FeatureStudents");
        FeatureGradesText.Text = LocalizationService.Get(_language, "FeatureGrades");
        FeatureAttendanceText.Text = LocalizationService.Get(_language, "FeatureAttendance");
        HeadingText.Text = LocalizationService.Get(_language, "SignIn");
        GoogleLoginText.Text = KindergartenService.Translate("Најави се со Google", _language);
        GoogleLinkCheck.Content = KindergartenService.Translate("Поврзи го постојниот профил со Google", _language);
        HintText.Text = LocalizationService.Get(_language, "LoginPrompt");
        Username.Header = Username.PlaceholderText = LocalizationService.Get(_language, "Username");
        Password.Header = Password.PlaceholderText = LocalizationService.Get(_language, "Password");
        // Refreshed here so the reveal button's tooltip and accessible name follow the new
        // language.
        UpdatePasswordRevealButton();
        // Reads _signingIn, which is why SetBusy calls this method after changing the flag.
        LoginButton.Content = _signingIn
            ? LocalizationService.Get(_language, "SigningIn")
            : LocalizationService.Get(_language, "SignIn");
    }

    private void Credentials_KeyDown(object sender, Microsoft.UI.Xaml.Input.KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter)
        {
            return;
        }

        e.Handled = true;
        // Enter in the username box only moves focus to the password box; Enter anywhere else
        // submits.
        if (sender == Username)
        {
            Password.Focus(FocusState.Keyboard);
            return;
        }

        // The task is discarded, but SignInAsync catches its own exceptions and reports them
        // through ShowError.
        _ = SignInAsync();
    }

    private async void Login_Click(object sender, RoutedEventArgs e) => await SignInAsync();

    private async void GoogleLogin_Click(object sender, RoutedEventArgs e) => await GoogleSignInAsync();

    private async System.Threading.Tasks.Task RestoreGoogleAsync(string username, string session)
    {
        if (_signingIn)
        {
            return;
        }
        SetBusy(true);
        Status.IsOpen = false;
        try
        {
            // The session is installed on AlmanacApiClient before LoginAsync runs with an empty
            // password.
            AlmanacApiClient.RestoreGoogle(username, session);
            root.Data_Out_Login login = await _loginService.LoginAsync(username, "");
            if (!login.Success)
            {
                throw new InvalidOperationException(login.Message);
            }
            ((App)Application.Current).OpenMainUserWindow(login, _language);
        }
        catch (Exception ex)
        {
            // Drops the Google state from AlmanacApiClient on any failure, so a later password
            // sign-in does not start with it.
            AlmanacApiClient.ClearGoogle();
            ShowError(KindergartenService.Translate(ex.Message, _language));
        }
        finally
        {
            SetBusy(false);
        }
    }

    private async System.Threading.Tasks.Task GoogleSignInAsync()
    {
        if (_signingIn)
        {
            return;
        }
        // When linking is not requested and a remembered Google session exists, that session is
        // restored instead of opening the browser flow.
        bool link = GoogleLinkCheck.IsChecked == true;
        if (!link)
        {
            var remembered = RememberedGoogleSession.Read();
            if (remembered is not null)
            {
                await RestoreGoogleAsync(remembered.Value.Username, remembered.Value.Session);
                return;
            }
        }
        // Linking attaches an existing profile, so both fields must be filled before the browser
        // flow starts.
        if (link && (string.IsNullOrWhiteSpace(Username.Text) || string.IsNullOrEmpty(Password.Password)))
        {
            ShowError(LocalizationService.Get(_language, "LoginPrompt"));
            return;
        }
        SetBusy(true);
        Status.IsOpen = false;
        try
        {
            var (idToken, accessToken) = await GoogleBrowserLogin.SignInAsync(_language);
            JObject profile = await AlmanacApiClient.GoogleLoginAsync(idToken, accessToken, link ? Username.Text.Trim() : "", link ? Password.Password : "", link);
            await AlmanacApiClient.RememberGoogleAsync();
            // The username for the local login comes from the "username" field of the profile the
            // API returns, not from the text box.
            root.Data_Out_Login login = await _loginService.LoginAsync(profile.Value<string>("username"), "");
            if (!login.Success)
            {
                throw new InvalidOperationException(login.Message);
            }
            ((App)Application.Current).OpenMainUserWindow(login, _language);
        }
        catch (Exception ex)
        {
            AlmanacApiClient.ClearGoogle();
            ShowError(KindergartenService.Translate(ex.Message, _language));
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// Focus goes back to the password box because clicking the button takes it away.
    /// </summary>
    private void PasswordReveal_Click(object sender, RoutedEventArgs e)
    {
        Password.PasswordRevealMode = Password.PasswordRevealMode == PasswordRevealMode.Visible
            ? PasswordRevealMode.Hidden
            : PasswordRevealMode.Visible;
        UpdatePasswordRevealButton();
        Password.Focus(FocusState.Programmatic);
    }

    private void UpdatePasswordRevealButton()
    {
        bool visible = Password.PasswordRevealMode == PasswordRevealMode.Visible;
        PasswordRevealGlyph.Glyph = visible ? "\uED1A" : "\uE890";
        string text = LocalizationService.Get(_language, visible ? "HidePassword" : "ShowPassword");
        AutomationProperties.SetName(PasswordRevealButton, text);
        ToolTipService.SetToolTip(PasswordRevealButton, text);
    }

    private async System.Threading.Tasks.Task SignInAsync()
    {
        if (_signingIn)
        {
            return;
        }

        // The username is trimmed but the password is used exactly as typed, so an all-space
        // password still passes the empty check.
        string username = Username.Text.Trim();
        string password = Password.Password;
        if (string.IsNullOrWhiteSpace(username))
        {
            ShowError(LocalizationService.Get(_language, "EnterUsername"));
            Username.Focus(FocusState.Programmatic);
            return;
        }

        if (string.IsNullOrEmpty(password))
        {
            ShowError(LocalizationService.Get(_language, "EnterPassword"));
            Password.Focus(FocusState.Programmatic);
            return;
        }

        SetBusy(true);
        Status.IsOpen = false;
        try
        {
            // Any Google state left on the client is cleared before a password login.
            AlmanacApiClient.ClearGoogle();
            root.Data_Out_Login login = await _loginService.LoginAsync(username, password);
            if (login is not null && login.Success)
            {
                // Persisting the remembered login is wrapped so that any failure there is
                // swallowed and the main window still opens.
                try
                {
                    // A successful password login replaces the remembered Google session, stores
                    // these credentials and forgets the Google browser account, so the next load
                    // takes the credentials path in MainPage_Loaded.
                    RememberedGoogleSession.Clear();
                    RememberedLogin.Save(username, password);
                    GoogleBrowserLogin.Forget();
                }
                catch
                {
                }
                ((App)Application.Current).OpenMainUserWindow(login, _language);
                return;
            }

            // A null result or an empty message falls back to the localized "LoginFailed" text.
            ShowError(string.IsNullOrWhiteSpace(login?.Message)
                ? LocalizationService.Get(_language, "LoginFailed")
                : login.Message);
            // Selecting the username lets the user retype it straight away after a failure.
            Username.SelectAll();
            Username.Focus(FocusState.Programmatic);
        }
        catch (Exception ex)
        {
            ShowError(ex.Message);
            Username.SelectAll();
            Username.Focus(FocusState.Programmatic);
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// The flag is set before ApplyLanguage so the button text switches to "SigningIn" while busy
    /// and back to "SignIn" afterwards.
    /// </summary>
    private void SetBusy(bool value)
    {
        _signingIn = value;
        Username.IsEnabled = Password.IsEnabled = LoginButton.IsEnabled =
            GoogleLoginButton.IsEnabled = GoogleLinkCheck.IsEnabled = !value;
        LoginProgress.IsActive = value;
        LoginProgress.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        ApplyLanguage();
    }

    private void ShowError(string message)
    {
        Status.Severity = InfoBarSeverity.Error;
        // Every message, including ones already localized, passes through
        // KindergartenService.Translate before it is shown.
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }
}
