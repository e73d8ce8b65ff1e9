/*
 * Hosts the main window for one logged-in school session. It wraps a SchoolPage in a frame and
 * keeps the custom title bar in step with it: school name, user, section labels and counts,
 * language and theme. Closing, going back and logging out all run through two flags, so the page
 * can block a close while it has unsaved work. A settings window can replace this window while it
 * is open. The theme choice is stored in a text file under local app data and read back when the
 * window is created.
 */
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Windows.Foundation;
using WinRT.Interop;

namespace Almanac;

public sealed partial class SchoolWindow : Window
{
    /// <summary>
    /// Login data. Its User supplies the name, role and profile image shown in the title bar.
    /// </summary>
    private readonly root.Data_Out_Login _loginResult;
    private readonly root.User_Connection _school;
    private readonly MenuFlyout _languageMenu = new();
    /// <summary>
    /// Static, so it is set before any instance field reads it. For example, `_themeMode` uses it
    /// during construction.
    /// </summary>
    private static readonly string ThemeSettingsPath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Almanac", "theme.txt");
    /// <summary>
    /// Holds "system", "light" or "dark". It is loaded from disk before the constructor body runs.
    /// </summary>
    private string _themeMode = LoadThemeMode();
    private TranslateX.LanguageX _language;
    /// <summary>
    /// Non-null only while a settings window is open. This stops a second one from opening.
    /// </summary>
    private SchoolSettingsWindow? _settingsWindow;
    /// <summary>
    /// Set once leaving has been confirmed, so the next Closing event goes through without another
    /// check.
    /// </summary>
    private bool _closingApproved;
    /// <summary>
    /// Blocks overlapping unsaved-work checks while one is still waiting on the page.
    /// </summary>
    private bool _checkingClose;

    public event EventHandler<TranslateX.LanguageX>? LanguageChanged;

    public SchoolWindow(root.Data_Out_Login loginResult, root.User_Connection school,
        TranslateX.LanguageX language, ElementTheme theme)
    {
        _loginResult = loginResult;
        _school = school;
        _language = language;

        InitializeComponent();
        // With "system" saved, the window takes the theme passed in by the caller. Otherwise it
        // applies the stored choice.
        if (_themeMode == "system") Surface.RequestedTheme = theme;
        else ApplyTheme();
        AppWindow.SetIcon(Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico"));
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(TitleBox.DragRegion);
        TitleBox.UpdateCaptionInset(360 - 222);
        // The name falls back from Short_Name (if not blank) to Database, then to the localized
        // "School" text.
        Title = $"Almanac · {(string.IsNullOrWhiteSpace(school.Short_Name) ? school.Database ?? LocalizationService.Get(language, "School") : school.Short_Name)}";

        if (AppWindow.Presenter is OverlappedPresenter presenter)
        {
            presenter.SetBorderAndTitleBar(true, false);
            presenter.IsResizable = true;
            presenter.IsMaximizable = true;
            presenter.Maximize();
        }
        // On every activation except deactivation, the hosted page refreshes its notifications.
        Activated += async (_, args) =>
        {
            if (args.WindowActivationState != WindowActivationState.Deactivated &&
                SchoolFrame.Content is SchoolPage schoolPageContent)
                await schoolPageContent.RefreshNotificationsAsync();
        };
        AppWindow.Changed += AppWindow_Changed;
        // The handler is async, so Cancel must be set before the first await. After that await the
        // event has already returned. A later Close() then passes the `_closingApproved` check.
        AppWindow.Closing += async (_, args) =>
        {
            if (_closingApproved) return;
            args.Cancel = true;
            if (_checkingClose) return;
            _checkingClose = true;
            try
            {
                // If the page refuses to leave, the close stays cancelled. The finally block still
                // clears `_checkingClose`, so a later attempt can ask again.
                if (SchoolFrame.Content is SchoolPage page && !await page.CanLeaveAsync()) return;
                _closingApproved = true;
                Close();
            }
            finally
            {
                _checkingClose = false;
            }
        };
        // Subscriptions are made only if navigation actually produced a SchoolPage. Without one,
        // the title bar shows labels but never counts.
        SchoolFrame.Navigate(typeof(SchoolPage), new SchoolNavigation(loginResult, school, language, WindowNative.GetWindowHandle(this)));
        if (SchoolFrame.Content is SchoolPage schoolPage)
        {
            schoolPage.CountsChanged += (_, counts) => UpdateTitleCounts(counts);
            schoolPage.BackRequested += SchoolPage_BackRequested;
            schoolPage.SchoolSettingsRequested += SchoolPage_SchoolSettingsRequested;
            schoolPage.SchoolIdentityChanged += (_, _) => ApplyLanguage();
            // Logout sets the approved flag first, so the Closing handler skips the unsaved-work
            // check. Control then returns to the login flow.
            schoolPage.LogoutRequested += (_, _) => { _closingApproved = true; Close(); ((App)Application.Current).ReturnToLogin(); };
        }
        foreach (var option in LocalizationService.LanguageOptions)
        {
            // The Tag holds the language enum value, which Language_Click and ApplyLanguage match
            // against `_language`.
            ToggleMenuFlyoutItem item = new() { Text = option.Name, Tag = option.Value };
            item.Click += Language_Click;
            _languageMenu.Items.Add(item);
        }
        TitleBox.ThirdSecondaryButton.Flyout = _languageMenu;
        ApplyLanguage();
        // This call is not awaited. LoadProfileImageAsync catches its own failures and shows the
        // fallback glyph.
        _ = LoadProfileImageAsync(_loginResult.User?.Image_Data);
    }

    /// <summary>
    /// Rebuilds every text that depends on the language. It runs again after a language change, a
    /// school identity change or closing the settings window, and it ends by passing the language
    /// to the page.
    /// </summary>
    private void ApplyLanguage()
    {
        Surface.FlowDirection = _language == TranslateX.LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        var user = _loginResult.User;
        // With both parts null this becomes " ", which trims to "". The display then falls back to
        // Username, and to "" if that is null too.
        string name = (user?.Name + " " + user?.Surname).Trim();
        TitleBox.Title = string.IsNullOrWhiteSpace(_school.Short_Name)
        ? (_school.Database ?? LocalizationService.Get(_language, "School"))
        : _school.Short_Name;
        // Only non-blank parts are joined. City and address give "City · Address"; with a blank
        // address, only the city remains.
        TitleBox.Subtitle = string.Join(" · ", new[] { _school.City, _school.Address }.Where(value => !string.IsNullOrWhiteSpace(value)));
        TitleUserName.Text = string.IsNullOrWhiteSpace(name) ? user?.Username ?? "" : name;
        TitleUserRole.Text = LocalizationService.RoleName(_school, _language);
        TitleBox.ThirdSecondaryButton.Content = LocalizationService.Get(_language, "LanguageShort");
        foreach (ToggleMenuFlyoutItem item in _languageMenu.Items) item.IsChecked = item.Tag is TranslateX.LanguageX x && x == _language;
        UpdateTitleLabels();
        ConfigureThemeButton();
        SetCaption(TitleBox.ThirdSecondaryButton, LocalizationService.Get(_language, "Language"));
        SetCaption(TitleBox.SecondSecondaryButton, LocalizationService.Get(_language, "Capture"));
        SetCaption(MinimizeButton, LocalizationService.Get(_language, "Minimize"));
        SetCaption(CloseButton, LocalizationService.Get(_language, "Close"));
        UpdateMaximizeButton();
        if (SchoolFrame.Content is SchoolPage page) page.ApplyLanguage(_language);
    }

    /// <summary>
    /// All three key sets have six entries. Six labels get text, but only the first five have
    /// buttons to caption.
    /// </summary>
    private void UpdateTitleLabels()
    {
        TextBlock[] labels = { TitleLabel1Text, TitleLabel2Text, TitleLabel3Text, TitleLabel4Text, TitleLabel5Text, TitleLabel6Text };
        string[] baseKeys = { "Учебни години", "Паралелки", "Предмети", "Ученици", "Вработени", "Известувања" };
        if (KindergartenService.IsKindergarten(_school.Company_ID))
            baseKeys = new[] { "Деца", "Групи", "Прием и испис", "Родители", "Портфолија", "Известувања" };
        // This check comes second, so if both checks were true the education-center keys would
        // win.
        if (KindergartenService.IsEducationCenter(_school.Company_ID))
            baseKeys = new[] { "Деца", "Наставни групи", "Запишувања", "Родители / старатели", "Наставници", "Известувања" };
        Button[] buttons = { TitleLabel1, TitleLabel2, TitleLabel3, TitleLabel4, TitleLabel5 };
        for (int index = 0; index < labels.Length; index++)
        {
            labels[index].Text = KindergartenService.Translate(baseKeys[index], _language);
            if (index < buttons.Length) SetCaption(buttons[index], labels[index].Text);
        }
    }
    /// <summary>
    /// Labels are refreshed first so counts land under the current headings. Only min(5,
    /// counts.Count) entries are written. For example, 3 counts update the first three labels and
    /// the rest keep their earlier text.
    /// </summary>
    private void UpdateTitleCounts(IReadOnlyList<SchoolCount> counts)
    {
        UpdateTitleLabels();
        TextBlock[] labels = { TitleLabel1Count, TitleLabel2Count, TitleLabel3Count, TitleLabel4Count, TitleLabel5Count };
        for (int index = 0; index < Math.Min(labels.Length, counts.Count); index++)
            labels[index].Text = counts[index].Count;
    }
    /// <summary>
    /// Clicking a toggle item flips its own check mark. On every path the marks are therefore reset
    /// to match `_language`.
    /// </summary>
    private async void Language_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not ToggleMenuFlyoutItem { Tag: TranslateX.LanguageX selectedLanguage })
            return;

        // Re-picking the current language, or a page that declines the change, only restores the
        // check marks. Nothing else changes.
        if (selectedLanguage == _language
            || (SchoolFrame.Content is SchoolPage page
            && !await page.PrepareLanguageChangeAsync()))
        {
            foreach (ToggleMenuFlyoutItem item in _languageMenu.Items)
                item.IsChecked = item.Tag is TranslateX.LanguageX current && current == _language;
            return;
        }

        _language = selectedLanguage;
        ApplyLanguage();
        // Raised after this window has been updated, so listeners see the new language already
        // applied.
        LanguageChanged?.Invoke(this, _language);
    }

    /// <summary>
    /// Called on every language or theme change. The menu is rebuilt each time so its texts and
    /// check mark stay current.
    /// </summary>
    private void ConfigureThemeButton()
    {
        TitleBox.FirstSecondaryButton.Visibility = Visibility.Visible;
        TitleBox.FirstSecondaryButton.Content = new FontIcon { Glyph = "\uE790", FontSize = 15 };
        TitleBox.FirstSecondaryButton.Flyout = BuildThemeMenu();
        SetCaption(TitleBox.FirstSecondaryButton, LocalizationService.Get(_language, "Theme"));
    }
    private MenuFlyout BuildThemeMenu()
    {
        MenuFlyout menu = new();
        foreach ((string mode, string key) in new[] { ("system", "SystemTheme"), ("light", "LightTheme"), ("dark", "DarkTheme") })
        {
            ToggleMenuFlyoutItem item = new()
            {
                Text = LocalizationService.Get(_language, key),
                Tag = mode,
                IsChecked = string.Equals(_themeMode, mode, StringComparison.OrdinalIgnoreCase)
            };
            item.Click += Theme_Click;
            menu.Items.Add(item);
        }
        return menu;
    }
    /// <summary>
    /// The order is save, apply, then rebuild. The rebuilt menu shows the new mode as checked.
    /// </summary>
    private void Theme_Click(object sender, RoutedEventArgs e)
    {
        if (sender is not ToggleMenuFlyoutItem { Tag: string mode }) return;
        _themeMode = mode;
        SaveThemeMode(mode);
        ApplyTheme();
        ConfigureThemeButton();
    }
    /// <summary>
    /// Any value other than "light" or "dark", including "system", maps to Default.
    /// </summary>
    private void ApplyTheme() => Surface.RequestedTheme = _themeMode switch
    {
        "light" => ElementTheme.Light,
        "dark" => ElementTheme.Dark,
        _ => ElementTheme.Default
    };
    /// <summary>
    /// A missing file, a read error or any unexpected content all give "system". Case and
    /// surrounding whitespace are ignored.
    /// </summary>
    private static string LoadThemeMode()
    {
        try
        {
            string value = File.ReadAllText(ThemeSettingsPath).Trim().ToLowerInvariant();
            return value is "light" or "dark" ? value : "system";
        }
        catch { return "system"; }
    }
    /// <summary>
    /// Write failures are ignored. The new mode still applies for this session but is not kept on
    /// disk.
    /// </summary>
    private static void SaveThemeMode(string mode)
    {
        try
        {
            string directory = Path.GetDirectoryName(ThemeSettingsPath)!;
            if (!string.IsNullOrWhiteSpace(directory)) Directory.CreateDirectory(directory);
            File.WriteAllText(ThemeSettingsPath, mode);
        }
        catch { }
    }
    /// <summary>
    /// Accepts plain base64 or a data URL. For example, "data:image/png;base64,AAAA" becomes
    /// "AAAA". A blank value leaves the default picture in place.
    /// </summary>
    private async Task LoadProfileImageAsync(string? rawValue)
    {
        if (string.IsNullOrWhiteSpace(rawValue)) return;
        try
        {
            string value = rawValue;
            int commaIndex = value.IndexOf(',');
            if (value.StartsWith("data:", StringComparison.OrdinalIgnoreCase) && commaIndex >= 0)
                value = value[(commaIndex + 1)..];
            // Invalid base64 throws here. Like a decode failure in SetSourceAsync, it lands in the
            // catch block, which shows the fallback glyph.
            byte[] bytes = Convert.FromBase64String(value);
            using Windows.Storage.Streams.InMemoryRandomAccessStream stream = new();
            using Windows.Storage.Streams.DataWriter writer = new(stream);
            writer.WriteBytes(bytes);
            await writer.StoreAsync();
            await writer.FlushAsync();
            // Detaching keeps the stream open when the writer is disposed, so the image can still
            // read it.
            writer.DetachStream();
            // The writer left the position at the end. Rewinding to 0 lets SetSourceAsync read the
            // bytes from the start.
            stream.Seek(0);
            BitmapImage image = new();
            await image.SetSourceAsync(stream);
            TitleUserImage.Source = image;
            TitleUserFallbackGlyph.Visibility = Visibility.Collapsed;
        }
        catch
        {
            TitleUserImage.Source = null;
            TitleUserFallbackGlyph.Visibility = Visibility.Visible;
        }
    }
    /// <summary>
    /// This goes through the same unsaved-work check as the Closing handler, so unsaved work is still confirmed.
    /// </summary>
    private void SchoolPage_BackRequested(object sender, EventArgs e) => RequestClose();
    /// <summary>
    /// Used by the Close button and the page's back request. Unlike the Closing handler, there is
    /// no event to cancel here, so a refusal from the page just returns.
    /// </summary>
    private async void RequestClose()
    {
        if (_checkingClose) return;
        _checkingClose = true;
        try
        {
            if (SchoolFrame.Content is SchoolPage page && !await page.CanLeaveAsync()) return;
            _closingApproved = true;
            Close();
        }
        finally
        {
            _checkingClose = false;
        }
    }
    /// <summary>
    /// Requires a logged-in User. This window is hidden rather than closed, so it keeps its state
    /// while settings are open.
    /// </summary>
    private void SchoolPage_SchoolSettingsRequested(object sender, EventArgs e)
    {
        if (_settingsWindow is not null) return;
        if (_loginResult.User is not { } user) return;
        _settingsWindow = new SchoolSettingsWindow(user, _school, _language, Surface.ActualTheme);
        _settingsWindow.Closed += SchoolSettingsWindow_Closed;
        AppWindow.Hide();
        _settingsWindow.Activate();
    }
    /// <summary>
    /// Clears the field so settings can open again. It then reapplies labels and refreshes the
    /// page's school identity before showing this window.
    /// </summary>
    private void SchoolSettingsWindow_Closed(object sender, WindowEventArgs args)
    {
        if (_settingsWindow is not null) _settingsWindow.Closed -= SchoolSettingsWindow_Closed;
        _settingsWindow = null;
        ApplyLanguage();
        if (SchoolFrame.Content is SchoolPage page) page.RefreshSchoolIdentity();
        AppWindow.Show();
        Activate();
    }

    private void Minimize_Click(object sender, RoutedEventArgs e)
        => (AppWindow.Presenter as OverlappedPresenter)?.Minimize();

    /// <summary>
    /// Toggles between maximized and restored. The button is updated right away rather than waiting
    /// for a presenter change.
    /// </summary>
    private void Maximize_Click(object sender, RoutedEventArgs e)
    {
        if (AppWindow.Presenter is not OverlappedPresenter presenter)
            return;

        if (presenter.State == OverlappedPresenterState.Maximized)
            presenter.Restore();
        else
            presenter.Maximize();
        UpdateMaximizeButton();
    }

    private void Close_Click(object sender, RoutedEventArgs e) => RequestClose();

    /// <summary>
    /// Only presenter changes trigger a button update here.
    /// </summary>
    private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
    {
        if (args.DidPresenterChange)
            UpdateMaximizeButton();
    }

    /// <summary>
    /// Chooses the glyph and the Restore or Maximize caption from the presenter's current state.
    /// </summary>
    private void UpdateMaximizeButton()
    {
        bool isMaximized = AppWindow.Presenter is OverlappedPresenter presenter
            && presenter.State == OverlappedPresenterState.Maximized;
        MaximizeGlyph.Glyph = isMaximized ? "\uE923" : "\uE922";
        SetCaption(MaximizeButton, LocalizationService.Get(_language, isMaximized ? "Restore" : "Maximize"));
    }

    /// <summary>
    /// The same localized text serves as both the accessible name and the tooltip.
    /// </summary>
    private static void SetCaption(Button button, string text)
    {
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, text);
        ToolTipService.SetToolTip(button, text);
    }
}
