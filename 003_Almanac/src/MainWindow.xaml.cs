/*
 * Main window code-behind: it sets up the custom title bar and language menu, hosts MainPage in
 * RootFrame, and starts an update check. Clicking a language calls
 * LocalizationService.SelectLanguage, relabels every visible caption through ApplyLanguage, and
 * then raises LanguageChanged. The caption buttons drive the window's OverlappedPresenter
 * directly. UpdateMaximizeButton keeps the maximize glyph and its tooltip in step with the
 * presenter state after clicks and after presenter changes.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Root.WinUI;
using Root.WinUI.Support;
using TranslateX;
using WinRT;

namespace Almanac;

public sealed partial class MainWindow : Window
{
    /// <summary>
    /// The language flyout is shared with the title bar's third secondary button. It is filled
    /// once, in BuildLanguageMenu.
    /// </summary>
    private readonly MenuFlyout _languageMenu = new();
    private readonly DesktopUpdateNotice _updateNotice;
    [DllImport("user32.dll", EntryPoint = "GetDpiForWindow")]
    private static extern uint GetDpiForWindow(nint hwnd);
    public event EventHandler<LanguageX>? LanguageChanged;
    /// <summary>
    /// Makedonski is the starting language until the user picks another from the menu.
    /// </summary>
    public LanguageX SelectedLanguage { get; private set; } = LanguageX.Makedonski;
    public MainWindow()
    {
        InitializeComponent();
        AppWindow.SetIcon(DesktopUpdateNotice.GetIconPath());
        RootShell.Apply(this, TitleBox, IntPtr.Zero);
        TitleBox.ThirdSecondaryButton.Foreground = Controls.Brush(Controls.Dark);
        TitleBox.FullHeightButton.Foreground = Controls.Brush(Controls.Dark);
        // The full-height title button is shown with the login prompt caption and moves focus to
        // the page's username box.
        TitleBox.FullHeightButton.Click += (_, _) => FocusUsername();
        // The update notice has to exist before ApplyLanguage runs, because ApplyLanguage calls
        // into it first.
        _updateNotice = new DesktopUpdateNotice(this, UpdateBar, UpdateLabel, UpdateTitleText, UpdateVersionText);
        AppWindow.Changed += AppWindow_Changed;
        // The menu is built before ApplyLanguage so that the first pass can tick the item for the
        // current language.
        BuildLanguageMenu();
        ApplyLanguage();
        RootFrame.Content = new MainPage();
        // The update check runs fire-and-forget. The constructor does not wait for it, and the
        // task it returns is discarded.
        _ = _updateNotice.CheckAsync();
    }
    private void Language_Click(object sender, RoutedEventArgs e)
    {
        // Ignores clicks from any item whose Tag is not a LanguageX.
        if (sender is not ToggleMenuFlyoutItem { Tag: LanguageX language })
            return;
        SelectedLanguage = language;
        LocalizationService.SelectLanguage(language);
        ApplyLanguage();
        // Subscribers are notified only after the window's own text has been relabelled.
        LanguageChanged?.Invoke(this, SelectedLanguage);
    }
    private void ApplyLanguage()
    {
        _updateNotice.ApplyLanguage(SelectedLanguage);
        TitleBox.Subtitle = LocalizationService.Get(SelectedLanguage, "SignIn");
        UserState.Text = LocalizationService.Get(SelectedLanguage, "Guest");
        UserHint.Text = LocalizationService.Get(SelectedLanguage, "LoginPrompt");
        TitleBox.ThirdSecondaryButton.Content = LocalizationService.Get(
            SelectedLanguage,
            "LanguageShort");
        // The loop casts every item to ToggleMenuFlyoutItem, which holds because BuildLanguageMenu
        // adds only that type. Exactly the item matching SelectedLanguage ends up checked.
        foreach (ToggleMenuFlyoutItem item in _languageMenu.Items)
        {
            item.IsChecked = item.Tag is LanguageX language && language == SelectedLanguage;
        }
        SetCaption(
            TitleBox.ThirdSecondaryButton,
            LocalizationService.Get(SelectedLanguage, "Language"));
        SetCaption(
            TitleBox.FullHeightButton,
            LocalizationService.Get(SelectedLanguage, "LoginPrompt"));
        SetCaption(
            MinimizeButton,
            LocalizationService.Get(SelectedLanguage, "Minimize"));
        SetCaption(
            CloseButton,
            LocalizationService.Get(SelectedLanguage, "Close"));
        // Relabels the maximize button too, since its caption depends on the window state as well
        // as the language.
        UpdateMaximizeButton();
    }
    private void BuildLanguageMenu()
    {
        foreach (LanguageOption option in LocalizationService.LanguageOptions)
        {
            var item = new ToggleMenuFlyoutItem { Text = option.Name, Tag = option.Value };
            item.Click += Language_Click;
            _languageMenu.Items.Add(item);
        }
        TitleBox.ThirdSecondaryButton.Flyout = _languageMenu;
    }
    private void FocusUsername()
    {
        // Does nothing if the frame holds any content other than MainPage.
        if (RootFrame.Content is MainPage page)
        {
            page.FocusUsername();
        }
    }
    private void Minimize_Click(object sender, RoutedEventArgs e)
    {
        if (AppWindow.Presenter is OverlappedPresenter presenter)
        {
            presenter.Minimize();
        }
    }
    private void Maximize_Click(object sender, RoutedEventArgs e)
    {
        // Non-overlapped presenters, such as full-screen, have no maximize toggle, so the click is
        // ignored.
        if (AppWindow.Presenter is not OverlappedPresenter presenter)
        {
            return;
        }
        if (presenter.State == OverlappedPresenterState.Maximized)
        {
            presenter.Restore();
        }
        else
        {
            presenter.Maximize();
        }
        // Refreshes the glyph right away rather than waiting for the AppWindow.Changed event.
        UpdateMaximizeButton();
    }
    private void Close_Click(object sender, RoutedEventArgs e)
    {
        Close();
    }
    private void AppWindow_Changed(AppWindow sender, AppWindowChangedEventArgs args)
    {
        // Other changes, such as size or position, leave the button alone.
        if (args.DidPresenterChange)
        {
            UpdateMaximizeButton();
        }
    }
    private void UpdateMaximizeButton()
    {
        var isMaximized = AppWindow.Presenter is OverlappedPresenter presenter
            && presenter.State == OverlappedPresenterState.Maximized;
        // One glyph is used while maximized and the other otherwise, with the caption switching
        // between "Restore" and "Maximize" to match.
        MaximizeGlyph.Glyph = isMaximized ? "\uE923" : "\uE922";
        SetCaption(
            MaximizeButton,
            LocalizationService.Get(
                SelectedLanguage,
                isMaximized ? "Restore" : "Maximize"));
    }
    /// <summary>
    /// Sets the same text as the accessibility name and the tooltip, so screen readers and mouse
    /// hover show the same caption.
    /// </summary>
    private static void SetCaption(Button button, string text)
    {
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, text);
        ToolTipService.SetToolTip(button, text);
    }
}
