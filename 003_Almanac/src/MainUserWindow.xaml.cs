/*
 * The main window shown after login. It replaces the system title bar with TitleBox, which carries
 * theme, language and profile buttons, and it hosts the dashboard in ContentFrame. The constructor
 * wires the controls and ends with ApplyLanguage, which refreshes every localized caption, the
 * user's name and email, the language checkmarks and the theme menu, and passes the language to
 * the dashboard page. Language changes from the menu or the profile dialog go through
 * ApplyProfileLanguage. The theme mode is one of "system", "light" or "dark"; it is read from and
 * written to a text file under local application data and applied to Surface.
 */
using System;
using System.IO;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml.Controls;
using TranslateX;
using root;
using WinRT.Interop;

namespace Almanac
{
    public sealed partial class MainUserWindow : Window
    {
        private readonly Data_Out_Login _loginResult;
        private readonly DesktopUpdateNotice _updateNotice;
        private readonly MenuFlyout _languageMenu = new MenuFlyout();
        private TranslateX.LanguageX _language;
        /// <summary>
        /// LoadThemeMode reads ThemeSettingsPath, which is declared after this field. It is static,
        /// so it is already set before any instance field initializer runs.
        /// </summary>
        private string _themeMode = LoadThemeMode();
        private static readonly string ThemeSettingsPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Almanac",
            "theme.txt");

        public MainUserWindow(Data_Out_Login loginResult, TranslateX.LanguageX language)
        {
            _loginResult = loginResult;
            _language = language;

            InitializeComponent();
            // DesktopUpdateNotice and ApplyTheme use controls created by InitializeComponent, so
            // they must run after it.
            _updateNotice = new DesktopUpdateNotice(this, UpdateBar, UpdateLabel, UpdateTitleText, UpdateVersionText);
            ApplyTheme();
            AppWindow.SetIcon(Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico"));
            ExtendsContentIntoTitleBar = true;
            SetTitleBar(TitleBox.DragRegion);
            TitleBox.UpdateCaptionInset(138);

            if (AppWindow.Presenter is OverlappedPresenter presenter)
            {
                // Keeps the window border but hides the system title bar, because TitleBox draws
                // the caption area.
                presenter.SetBorderAndTitleBar(true, false);
                presenter.IsResizable = true;
                presenter.IsMaximizable = true;
                presenter.Maximize();
            }

            foreach (LanguageOption option in LocalizationService.LanguageOptions)
            {
                // Tag holds the option's value. Language_Click and ApplyLanguage only react to
                // tags that are LanguageX values.
                var item = new ToggleMenuFlyoutItem { Text = option.Name, Tag = option.Value };
                item.Click += Language_Click;
                _languageMenu.Items.Add(item);
            }

            TitleBox.ThirdSecondaryButton.Flyout = _languageMenu;
            TitleBox.FullHeightButton.Click += async (_, _) =>
            {
                // Without a logged-in user the profile button does nothing.
                if (_loginResult.User is null)
                {
                    return;
                }

                // Disabling the button stops repeated clicks from opening a second dialog. The
                // finally block re-enables it even when the dialog throws.
                TitleBox.FullHeightButton.IsEnabled = false;
                try
                {
                    // ApplyProfileLanguage is passed as a callback so the dialog can switch
                    // language. A true result sends the app back to the login screen. Otherwise
                    // the window's captions are refreshed.
                    if (await UserProfileDialog.ShowAsync(_loginResult.User, Surface.XamlRoot, Surface.ActualTheme, _language, WindowNative.GetWindowHandle(this), ApplyProfileLanguage))
                    {
                        ((App)Application.Current).ReturnToLogin();
                    }
                    else
                    {
                        ApplyLanguage();
                    }
                }
                catch (Exception exception)
                {
                    // Any failure is shown as a dialog with the exception message translated into
                    // the current language.
                    await new ContentDialog
                    {
                        XamlRoot = Surface.XamlRoot,
                        RequestedTheme = Surface.ActualTheme,
                        Content = KindergartenService.Translate(exception.Message, _language),
                        CloseButtonText = KindergartenService.Translate("Затвори", _language)
                    }.ShowAsync();
                }
                finally
                {
                    TitleBox.FullHeightButton.IsEnabled = true;
                }
            };
            // Keeps the maximize or restore button in step when the presenter changes.
            AppWindow.Changed += AppWindow_Changed;
            ContentFrame.Navigate(typeof(DashboardPage), new DashboardNavigation(loginResult, language));
            ApplyLanguage();
        }

        private void ApplyLanguage()
        {
            _updateNotice.ApplyLanguage(_language);
            var user = _loginResult.User;
            // Name "Ana" with no surname gives "Ana " and trims to "Ana". If both parts are null
            // the result is empty, and the username is shown instead.
            var fullName = $"{user?.Name} {user?.Surname}".Trim();
            Title = TitleBox.Title = "Almanac";
            TitleBox.Subtitle = LocalizationService.Get(_language, "Overview");
            TitleUserName.Text = !string.IsNullOrWhiteSpace(fullName) ? fullName : user?.Username ?? string.Empty;
            TitleUserEmail.Text = user?.EMail ?? string.Empty;
            TitleBox.ThirdSecondaryButton.Content = LocalizationService.Get(_language, "LanguageShort");
            foreach (ToggleMenuFlyoutItem item in _languageMenu.Items)
            {
                // Only the item whose tag equals the current language stays checked.
                item.IsChecked = item.Tag is TranslateX.LanguageX language && language == _language;
            }
            // The theme menu is rebuilt here so its item texts follow the new language.
            ConfigureThemeButton();
            SetCaption(TitleBox.ThirdSecondaryButton, LocalizationService.Get(_language, "Language"));
            SetCaption(TitleBox.SecondSecondaryButton, LocalizationService.Get(_language, "Capture"));
            SetCaption(TitleBox.FullHeightButton, LocalizationService.Get(_language, "UserProfile"));
            SetCaption(MinimizeButton, LocalizationService.Get(_language, "Minimize"));
            SetCaption(CloseButton, LocalizationService.Get(_language, "Close"));
            UpdateMaximizeButton();

            // The language reaches the dashboard only when the frame currently shows a
            // DashboardPage.
            if (ContentFrame.Content is DashboardPage page)
            {
                page.ApplyLanguage(_language);
            }
        }

        private void Language_Click(object sender, RoutedEventArgs e)
        {
            if (sender is ToggleMenuFlyoutItem { Tag: TranslateX.LanguageX language })
            {
                ApplyProfileLanguage(language);
            }
        }

        internal void ApplyProfileLanguage(TranslateX.LanguageX language)
        {
            // Records the selection with LocalizationService before refreshing this window.
            LocalizationService.SelectLanguage(language);
            _language = language;
            ApplyLanguage();
        }

        private void ConfigureThemeButton()
        {
            TitleBox.FirstSecondaryButton.Visibility = Visibility.Visible;
            TitleBox.FirstSecondaryButton.Content = new FontIcon { Glyph = "\uE790", FontSize = 15 };
            // A fresh flyout is built on each call, so the checkmarks reflect _themeMode at that
            // moment.
            TitleBox.FirstSecondaryButton.Flyout = BuildThemeMenu();
            SetCaption(TitleBox.FirstSecondaryButton, LocalizationService.Get(_language, "Theme"));
        }

        private MenuFlyout BuildThemeMenu()
        {
            var menu = new MenuFlyout();
            // These values must match the strings accepted by ApplyTheme and LoadThemeMode.
            foreach ((string value, string textKey) in new[] { ("system", "SystemTheme"), ("light", "LightTheme"), ("dark", "DarkTheme") })
            {
                var item = new ToggleMenuFlyoutItem
                {
                    Text = LocalizationService.Get(_language, textKey),
                    Tag = value,
                    IsChecked = string.Equals(_themeMode, value, StringComparison.OrdinalIgnoreCase)
                };
                item.Click += Theme_Click;
                menu.Items.Add(item);
            }
            return menu;
        }

        private void Theme_Click(object sender, RoutedEventArgs e)
        {
            if (sender is ToggleMenuFlyoutItem { Tag: string value })
            {
                // The choice is saved, applied, and then the menu is rebuilt so the checkmark
                // moves to the new item.
                _themeMode = value;
                SaveThemeMode(value);
                ApplyTheme();
                ConfigureThemeButton();
            }
        }

        /// <summary>
        /// Any value other than "light" or "dark", including "system", maps to Default, which
        /// follows the app's theme.
        /// </summary>
        private void ApplyTheme() => Surface.RequestedTheme = _themeMode switch
        {
            "light" => ElementTheme.Light,
            "dark" => ElementTheme.Dark,
            _ => ElementTheme.Default
        };

        private static string LoadThemeMode()
        {
            try
            {
                // Trimming and lower-casing turns " Dark\n" into "dark". A missing file, a read
                // error or any other content falls back to "system".
                string mode = File.ReadAllText(ThemeSettingsPath).Trim().ToLowerInvariant();
                return mode is "light" or "dark" ? mode : "system";
            }
            catch
            {
                return "system";
            }
        }

        /// <summary>
        /// Errors are swallowed. The theme still applies for this session but is not remembered.
        /// </summary>
        private static void SaveThemeMode(string mode)
        {
            try
            {
                string? directory = Path.GetDirectoryName(ThemeSettingsPath);
                // Creates the settings folder if needed, because WriteAllText does not create
                // directories.
                if (!string.IsNullOrWhiteSpace(directory))
                {
                    Directory.CreateDirectory(directory);
                }
                File.WriteAllText(ThemeSettingsPath, mode);
            }
            catch
            {
            }
        }

        private void Minimize_Click(object sender, RoutedEventArgs e) =>
            (AppWindow.Presenter as OverlappedPresenter)?.Minimize();

        private void Maximize_Click(object sender, RoutedEventArgs e)
        {
            if (AppWindow.Presenter is not OverlappedPresenter presenter)
            {
                return;
            }

            // Toggles between maximized and restored, then refreshes the button. Non-overlapped
            // presenters are ignored above.
            if (presenter.State == OverlappedPresenterState.Maximized)
            {
                presenter.Restore();
            }
            else
            {
                presenter.Maximize();
            }

            UpdateMaximizeButton();
        }

        private void Close_Click(object sender, RoutedEventArgs e) => Close();

        private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
        {
            // Other window changes, such as size or position, do not refresh the button.
            if (args.DidPresenterChange)
            {
                UpdateMaximizeButton();
            }
        }

        private void UpdateMaximizeButton()
        {
            // This is false when the presenter is not an OverlappedPresenter.
            bool maximized = AppWindow.Presenter is OverlappedPresenter
            {
                State: OverlappedPresenterState.Maximized
            };
            MaximizeGlyph.Glyph = maximized ? "\uE923" : "\uE922";
            // The caption names the action the button will perform next.
            SetCaption(MaximizeButton, LocalizationService.Get(_language, maximized ? "Restore" : "Maximize"));
        }

        private static void SetCaption(Button button, string text)
        {
            // The same text serves as the accessible name for screen readers and as the hover
            // tooltip.
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, text);
            ToolTipService.SetToolTip(button, text);
        }
    }
}
