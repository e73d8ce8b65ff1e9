/*
 * Drives installing, repairing, updating and removing Almanac from a single window with its own
 * caption bar. The constructor sizes the window for the monitor, builds the language menu, picks a
 * starting language and hands off to ApplyLanguage. ApplyLanguage pushes the current Labels into
 * the controls and ends with Refresh, which derives the button texts and enabled states from the
 * Installation state and the _busy and _readyToLaunch flags. The button handlers send their work
 * through RunAsync, which runs it off the UI thread and reports the outcome in the ResultInfo bar.
 */
using System.Diagnostics;
using System.IO;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using WinRT.Interop;

namespace AlmanacInstaller;

/// <summary>
/// The Almanac setup window.
///
/// It suppresses the system title bar, extends its content to the top edge
/// and uses a <see cref="Root.WinUI.Controls.RootTitleBox"/> as its caption bar.
/// </summary>
public sealed partial class SetupWindow : Window
{
    /// <summary>
    /// Localised text for one display language.
    /// </summary>
    private sealed record Labels(
        string          Code,
        string          Name,
        string          Subtitle,
        string          Heading,
        string          Description,
        string          ProgramFiles,
        string          UserFiles,
        string          Scope,
        string          Language,
        string          Install,
        string          Repair,
        string          Update,
        string          Remove,
        string          Open,
        string          Minimize,
        string          Close,
        string          NotInstalled,
        string          InstalledVersion,
        string          Installed,
        string          Removed,
        string          Busy,
        string          Running,
        string          Error);

    /// <summary>
    /// The first entry is the fallback when no Code matches the UI culture's two-letter language
    /// name. The Update and InstalledVersion texts carry a {0} placeholder that Refresh fills with
    /// a version.
    /// </summary>
    private static readonly Labels[] Languages =
    [
        new("mk", "Македонски", "Инсталер",                      "Инсталација на Almanac",
            "Инсталирајте, ажурирајте или поправете ја Windows апликацијата Almanac.",
            "Програмски фајлови",                                "Кориснички податоци",
            "Almanac ќе се инсталира само за тековниот корисник.", "Јазик",
            "Инсталирај",                                        "Обнови",
            "Ажурирај со {0}",                                   "Отстрани",
            "Стартувај Almanac",                                "Минимизирај", "Затвори",
            "Almanac не е инсталиран.",                          "Инсталирана верзија: {0}",
            "Almanac е инсталиран.",                            "Almanac е отстранет.",
            "Почекајте…",                                       "Затворете го Almanac и обидете се повторно.",
            "Операцијата не успеа."),
        new("en", "English",    "Installer",                    "Install Almanac",
            "Install, update or repair the Almanac Windows application.",
            "Program files",                                   "User data",
            "Almanac will be installed for the current user only.", "Language",
            "Install",                                         "Repair",
            "Update to {0}",                                   "Uninstall",
            "Start Almanac",                                   "Minimize", "Close",
            "Almanac is not installed.",                       "Installed version: {0}",
            "Almanac was installed.",                          "Almanac was removed.",
            "Please wait…",                                    "Close Almanac and try again.",
            "The operation failed."),
        new("sq", "Shqip",      "Instaluesi",                   "Instaloni Almanac",
            "Instaloni, përditësoni ose riparoni aplikacionin Almanac për Windows.",
            "Skedarët e programit",                            "Të dhënat e përdoruesit",
            "Almanac do të instalohet vetëm për përdoruesin aktual.", "Gjuha",
            "Instalo",                                         "Riparo",
            "Përditëso në {0}",                                "Hiq",
            "Nis Almanac",                                    "Minimizo", "Mbyll",
            "Almanac nuk është instaluar.",                    "Versioni i instaluar: {0}",
            "Almanac u instalua.",                            "Almanac u hoq.",
            "Ju lutemi prisni…",                              "Mbyllni Almanac dhe provoni përsëri.",
            "Veprimi dështoi."),
        new("ro", "Română",     "Program de instalare",         "Instalați Almanac",
            "Instalați, actualizați sau reparați aplicația Almanac pentru Windows.",
            "Fișierele programului",                           "Datele utilizatorului",
            "Almanac va fi instalat doar pentru utilizatorul curent.", "Limbă",
            "Instalează",                                      "Repară",
            "Actualizează la {0}",                             "Elimină",
            "Pornește Almanac",                                "Minimizează", "Închide",
            "Almanac nu este instalat.",                       "Versiune instalată: {0}",
            "Almanac a fost instalat.",                          "Almanac a fost eliminat.",
            "Vă rugăm să așteptați…",                          "Închideți Almanac și încercați din nou.",
            "Operațiunea a eșuat.")
    ];

    /// <summary>
    /// This is null when the file-version attribute is absent or unparsable, and Refresh then never
    /// offers an update.
    /// </summary>
    private static readonly Version? PackageVersion =
        Version.TryParse(typeof(SetupWindow).Assembly
            .GetCustomAttribute<AssemblyFileVersionAttribute>()?.Version, out Version? version)
            ? version : null;

    /// <summary>
    /// This returns the window's DPI, and the constructor divides it by 96 to get a scale factor,
    /// so 144 gives 1.5.
    /// </summary>
    [DllImport("user32.dll")]
    private static extern uint GetDpiForWindow(nint hwnd);

    /// <summary>
    /// This is set when any command-line argument equals "--uninstall" exactly. It hides the
    /// install button and puts the removal text in the heading.
    /// </summary>
    private readonly bool _removal =
        Environment.GetCommandLineArgs().Contains("--uninstall");
    private readonly MenuFlyout _languageMenu = new();
    private Labels _labels = Languages[0];
    /// <summary>
    /// While this is true, closing is cancelled and Refresh disables every button except Minimize.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// This is set by a successful install and cleared by a successful removal. While it is set,
    /// the install button launches Almanac instead of installing.
    /// </summary>
    private bool _readyToLaunch;

    public SetupWindow()
    {
        InitializeComponent();
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(TitleBox.DragRegion);
        TitleBox.UpdateCaptionInset(3 * 52);   // the three caption buttons

        TitleBox.FirstSecondaryButton.Visibility   = Visibility.Collapsed;
        TitleBox.SecondSecondaryButton.Visibility  = Visibility.Collapsed;
        TitleBox.ThirdSecondaryButton.Visibility   = Visibility.Collapsed;
        TitleBox.FullHeightButton.Visibility       = Visibility.Collapsed;

        AppWindow.SetIcon(Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico"));
        if (AppWindow.Presenter is OverlappedPresenter presenter)
        {
            // The border is kept and the system title bar is dropped, because TitleBox draws the
            // caption.
            presenter.SetBorderAndTitleBar(true, false);
            presenter.IsMaximizable = false;
            presenter.IsResizable   = false;
        }
        // Blocking the close here covers every way of closing the window, not only the disabled
        // Close button, so an operation cannot be abandoned midway.
        AppWindow.Closing += (_, args) => args.Cancel = _busy;

        // Scale the window to the monitor's DPI, keep it inside the work area
        // and centre it there.
        double dpi       = GetDpiForWindow(WindowNative.GetWindowHandle(this)) / 96d;
        // At 1.5 scale on a 1920×1040 work area, the client becomes min(1904, 1350) by min(1024,
        // 1020), which is 1350×1020. The window is then centred using its outer size. Max(0, …)
        // pins it to the top-left edge if it is still larger than the area.
        var    workArea  = DisplayArea.GetFromWindowId(
                               AppWindow.Id, DisplayAreaFallback.Primary).WorkArea;
        AppWindow.ResizeClient(new(
            Math.Min(workArea.Width  - 16, (int)(900 * dpi)),
            Math.Min(workArea.Height - 16, (int)(680 * dpi))));
        AppWindow.Move(new(
            workArea.X + Math.Max(0, (workArea.Width  - AppWindow.Size.Width)  / 2),
            workArea.Y + Math.Max(0, (workArea.Height - AppWindow.Size.Height) / 2)));

        foreach (Labels language in Languages)
        {
            // Tag holds the whole Labels record. Language_Click reads it back, and ApplyLanguage
            // compares it by record equality to tick the current item.
            var item = new ToggleMenuFlyoutItem
            {
                Text = language.Name,
                Tag  = language
            };
            item.Click += Language_Click;
            _languageMenu.Items.Add(item);
        }
        LanguageButton.Flyout = _languageMenu;
        // A UI culture of en-US yields "en" and selects English. A language without an entry falls
        // back to Languages[0].
        _labels = Array.Find(Languages, language =>
                      language.Code == CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
                  ?? Languages[0];
        InstallLocationValue.Text = Installation.ProgramDirectory;
        UserDataValue.Text = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Almanac");

        // In removal mode, Uninstall becomes the accented primary action and the install path is
        // unreachable.
        if (_removal)
        {
            InstallButton.Visibility = Visibility.Collapsed;
            UninstallButton.Style    = (Style)Application.Current.Resources["AccentButtonStyle"];
        }
        ApplyLanguage();
    }

    /// <summary>
    /// The open result message is closed because it was written in the previous language and would
    /// not be retranslated.
    /// </summary>
    private void Language_Click(object sender, RoutedEventArgs args)
    {
        if (sender is ToggleMenuFlyoutItem { Tag: Labels labels })
        {
            _labels               = labels;
            ResultInfo.IsOpen     = false;
            ApplyLanguage();
        }
    }

    /// <summary>
    /// Refresh runs last so that the state text and button captions are rebuilt from the newly
    /// chosen labels.
    /// </summary>
    private void ApplyLanguage()
    {
        Title = $"Almanac — {_labels.Subtitle}";
        TitleBox.Title                       = "Almanac";
        TitleBox.Subtitle                    = _labels.Subtitle;
        LanguageButton.Content               = _labels.Code.ToUpperInvariant();
        foreach (ToggleMenuFlyoutItem item in _languageMenu.Items)
            item.IsChecked = Equals(item.Tag, _labels);
        SetCaption(LanguageButton,           _labels.Language);
        SetCaption(MinimizeButton,           _labels.Minimize);
        SetCaption(CloseButton,              _labels.Close);
        LeftSubtitle.Text                    = _labels.Description;
        HeadingText.Text                     = _removal ? _labels.Remove : _labels.Heading;
        DescriptionText.Text                 = _labels.Description;
        InstallLocationLabel.Text            = _labels.ProgramFiles;
        UserDataLabel.Text                   = _labels.UserFiles;
        ScopeInfo.Message                    = _labels.Scope;
        Refresh();
    }

    /// <summary>
    /// The same text serves as the accessible name and the tooltip of the icon-only caption
    /// buttons.
    /// </summary>
    private static void SetCaption(Button button, string text)
    {
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, text);
        ToolTipService.SetToolTip(button, text);
    }

    private void Refresh()
    {
        bool installed = Installation.Installed;
        string? version = installed && File.Exists(Installation.ProgramExe)
            ? FileVersionInfo.GetVersionInfo(Installation.ProgramExe).FileVersion
            : null;
        InstalledStateText.Text = installed
            ? string.Format(CultureInfo.CurrentCulture, _labels.InstalledVersion, version ?? "—")
            : _labels.NotInstalled;
        bool upgrade = PackageVersion is not null
            && Version.TryParse(version, out Version? installedVersion)
            && PackageVersion > installedVersion;
        InstallButton.Content = _readyToLaunch ? _labels.Open
            : upgrade ? string.Format(CultureInfo.CurrentCulture, _labels.Update, PackageVersion)
            : installed ? _labels.Repair : _labels.Install;
        UninstallButton.Content = _labels.Remove;
        UninstallButton.IsEnabled = !_busy && installed;
        InstallButton.IsEnabled = LanguageButton.IsEnabled
            = CloseButton.IsEnabled = !_busy;
        OperationProgress.Visibility = _busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void Minimize_Click(object sender, RoutedEventArgs args)
        => (AppWindow.Presenter as OverlappedPresenter)?.Minimize();

    private void Close_Click(object sender, RoutedEventArgs args) => Close();

    /// <summary>
    /// After a successful install the same button starts Almanac and closes the window. If starting
    /// fails, the window stays open and shows the error.
    /// </summary>
    private async void Install_Click(object sender, RoutedEventArgs args)
    {
        if (_readyToLaunch)
        {
            try
            {
                Installation.OpenProgram();
                Close();
            }
            catch (Exception exception)
            {
                ReportError(exception);
            }

            return;
        }

        // Only a true result from RunAsync arms the launch mode. A warning or error leaves the
        // button as it was.
        _readyToLaunch = await RunAsync(Installation.Install, _labels.Installed);
        Refresh();
    }

    /// <summary>
    /// When Installation reports RunningFromCache, removal is handed to OpenRemovalCopy and this
    /// window closes instead of removing anything itself.
    /// </summary>
    private async void Uninstall_Click(object sender, RoutedEventArgs args)
    {
        if (Installation.RunningFromCache)
        {
            try
            {
                Installation.OpenRemovalCopy();
                Close();
            }
            catch (Exception exception)
            {
                ReportError(exception);
            }

            return;
        }

        // Launch mode is cleared only on success, so a failed removal keeps the Start option.
        if (await RunAsync(Installation.Remove, _labels.Removed))
            _readyToLaunch = false;
        Refresh();
    }

    /// <summary>
    /// The order is deliberate: _busy is set and Refresh disables the controls before the await, so
    /// no second operation can start. The action runs on the thread pool, and execution resumes on
    /// the UI thread to touch the controls. An AlmanacRunningException becomes a warning asking the
    /// user to close Almanac, and any other exception becomes an error. Every exception path
    /// returns false.
    /// </summary>
    private async Task<bool> RunAsync(Action action, string message)
    {
        _busy = true;
        ShowResult(InfoBarSeverity.Informational, _labels.Busy);
        Refresh();
        try
        {
            await Task.Run(action);
            ShowResult(InfoBarSeverity.Success, message);
            return true;
        }
        catch (AlmanacRunningException)
        {
            ShowResult(InfoBarSeverity.Warning, _labels.Running);
            return false;
        }
        catch (Exception exception)
        {
            ReportError(exception);
            return false;
        }
        finally
        {
            // The finally block re-enables the controls on success and failure alike. Without it,
            // an exception would leave the window permanently busy and unclosable.
            _busy = false;
            Refresh();
        }
    }

    /// <summary>
    /// HResult is printed as eight uppercase hex digits, so a negative code such as -2147467259
    /// appears as 0x80004005.
    /// </summary>
    private void ReportError(Exception error)
        => ShowResult(InfoBarSeverity.Error, $"{_labels.Error} (0x{error.HResult:X8})");

    /// <summary>
    /// A single InfoBar is reused, so each call replaces the previous severity and message.
    /// </summary>
    private void ShowResult(InfoBarSeverity severity, string message)
    {
        ResultInfo.Severity = severity;
        ResultInfo.Message  = message;
        ResultInfo.IsOpen   = true;
    }
}
