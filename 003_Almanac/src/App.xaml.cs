/*
 * Starts the app on MainWindow and swaps the single tracked window between the login and user
 * windows, and it records unhandled and startup failures through DiagnosticPrivacy.
 */
using root;
using System;
using Microsoft.UI.Xaml;
using TranslateX;

namespace Almanac;

public partial class App : Application
{
    private Window? _window;

    public App()
    {
        UnhandledException += (_, e) =>
            DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.UnhandledFailure, e.Exception);
        InitializeComponent();
    }

    protected override void OnLaunched(LaunchActivatedEventArgs args)
    {
        try
        {
            _window = new MainWindow();
            _window.Activate();
        }
        catch (Exception exception)
        {
            // The failure is recorded and then rethrown, so startup still fails.
            LogStartupFailure(exception);
            throw;
        }
    }

    public void OpenMainUserWindow(Data_Out_Login loginResult, LanguageX language)
    {
        // The new window is activated before the old one is closed, so a window stays open
        // throughout the swap.
        var previousWindow = _window;
        _window = new MainUserWindow(loginResult,
            LocalizationService.PreferredLanguage ?? LocalizationService.ProfileLanguage(loginResult.User?.Language_ID) ?? language);
        _window.Activate();
        previousWindow?.Close();
    }

    public void ReturnToLogin()
    {
        var previousWindow = _window;
        _window = new MainWindow();
        _window.Activate();
        previousWindow?.Close();
    }

    public static MainWindow MainAppWindow =>
        (MainWindow)((App)Current)._window!;

    /// <summary>
    /// This is null when the current window is not a MainUserWindow.
    /// </summary>
    public static MainUserWindow? MainUserAppWindow =>
        ((App)Current)._window as MainUserWindow;

    private static void LogStartupFailure(Exception exception) =>
        DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.StartupFailure, exception);
}
