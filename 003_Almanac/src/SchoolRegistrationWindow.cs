/*
 * Collects a short name, full name, city and address for a new institution and sends them, with
 * the institution type, to SchoolService.CreateAsync for the signed-in user. Only the short name
 * is required; the other fields are trimmed and sent even when empty. A busy flag and disabled
 * inputs keep a second request from starting while one is running. On success SchoolCreated is
 * raised and the window closes; otherwise the server's message or the caught exception is shown in
 * the status bar and the form is enabled again.
 */
using System;
using System.IO;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using root;
using TranslateX;

namespace Almanac;

/// <summary>
/// Registers a new institution of the type chosen on the dashboard through SchoolService.CreateAsync;
/// the signed-in user becomes its director. SchoolCreated tells the dashboard to log in again for
/// the new connection; the window then closes.
/// </summary>
public sealed class SchoolRegistrationWindow : Window
{
    private readonly User _user;
    private readonly LanguageX _language;
    private readonly string _institutionType;
    private readonly TextBox _shortName = new();
    private readonly TextBox _wholeName = new();
    private readonly TextBox _city = new();
    private readonly TextBox _address = new();
    private readonly InfoBar _status = new() { IsOpen = false };
    private readonly Button _create = new() { Style = (Style)Application.Current.Resources["AccentButtonStyle"] };
    private readonly ProgressRing _progress = new() { IsActive = false, Visibility = Visibility.Collapsed };
    /// <summary>
    /// Set only through SetBusy; Create_Click checks it first, so a click that arrives while a
    /// request is running is ignored.
    /// </summary>
    private bool _busy;

    /// <summary>
    /// Raised only after a successful result and before Close, so handlers run while the window
    /// still exists.
    /// </summary>
    public event EventHandler? SchoolCreated;

    public SchoolRegistrationWindow(User user, LanguageX language, ElementTheme theme, string institutionType)
    {
        _user = user;
        _language = language;
        _institutionType = institutionType;
        Title = T("Креирај установа");
        AppWindow.SetIcon(Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico"));
        AppWindow.Resize(new Windows.Graphics.SizeInt32 { Width = 560, Height = 640 });
        // The type string goes to CreateAsync unchanged. Only "kindergarten" and
        // "education_center" get their own title; any other value shows the school title.
        var type = institutionType switch { "kindergarten" => "Детска градинка", "education_center" => "Образовен центар", _ => "Училиште" };
        _shortName.Header = LocalizationService.Get(language, "ShortName");
        _shortName.MaxLength = 120;
        _wholeName.Header = LocalizationService.Get(language, "WholeName");
        _wholeName.MaxLength = 250;
        _city.Header = LocalizationService.Get(language, "City");
        _city.MaxLength = 120;
        _address.Header = LocalizationService.Get(language, "Address");
        _address.MaxLength = 250;
        _create.Content = T("Креирај установа");
        _create.Click += Create_Click;
        var cancel = new Button { Content = LocalizationService.Get(language, "Cancel") };
        cancel.Click += (_, _) => Close();
        Content = new Grid
        {
            RequestedTheme = theme,
            FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight,
            Children =
            {
                new ScrollViewer
                {
                    Content = new StackPanel
                    {
                        Padding = new Thickness(32),
                        Spacing = 12,
                        Children =
                        {
                            new TextBlock { Text = T(type), Style = (Style)Application.Current.Resources["TitleTextBlockStyle"] },
                            new TextBlock { Text = LocalizationService.Get(language, "CreateSchoolDescription"), TextWrapping = TextWrapping.Wrap },
                            new TextBlock { Text = T("Регистрацијата на сите установи е бесплатна."), TextWrapping = TextWrapping.Wrap, Opacity = 0.8 },
                            _status, _shortName, _wholeName, _city, _address,
                            new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, Children = { _create, cancel, _progress } }
                        }
                    }
                }
            }
        };
    }

    private string T(string text) => KindergartenService.Translate(text, _language);

    private async void Create_Click(object sender, RoutedEventArgs e)
    {
        if (_busy) return;
        // Only the short name is checked. A whitespace-only entry such as "   " trims to "" and
        // counts as empty, so the warning is shown and focus returns to that field.
        var shortName = _shortName.Text.Trim();
        if (shortName.Length == 0)
        {
            Show(LocalizationService.Get(_language, "EnterSchoolShortName"), InfoBarSeverity.Warning);
            _shortName.Focus(FocusState.Programmatic);
            return;
        }
        // Inputs are disabled before the request is awaited, so the text cannot be edited while it
        // is being sent.
        SetBusy(true);
        Show(LocalizationService.Get(_language, "CreatingSchool"), InfoBarSeverity.Informational);
        try
        {
            var result = await new SchoolService().CreateAsync(_user, shortName, _wholeName.Text.Trim(), _city.Text.Trim(), _address.Text.Trim(), _institutionType);
            if (result.Success)
            {
                SchoolCreated?.Invoke(this, EventArgs.Empty);
                Close();
                return;
            }
            // A blank server message falls back to the localized "SchoolNotCreated" text; any
            // other message goes through the translator.
            Show(string.IsNullOrWhiteSpace(result.Message) ? LocalizationService.Get(_language, "SchoolNotCreated") : T(result.Message), InfoBarSeverity.Error);
        }
        catch (Exception ex)
        {
            Show(PortalErrorLocalization.Message(ex, _language), InfoBarSeverity.Error);
        }
        finally
        {
            // Runs on every path, including after a failure or an exception, so the user can
            // correct the form and try again.
            SetBusy(false);
        }
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        // The create button and the four text boxes share one enabled state; the cancel button
        // stays enabled.
        _create.IsEnabled = _shortName.IsEnabled = _wholeName.IsEnabled = _city.IsEnabled = _address.IsEnabled = !busy;
        _progress.IsActive = busy;
        _progress.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    /// <summary>
    /// The form has a single InfoBar, so each message replaces the previous one along with its
    /// severity.
    /// </summary>
    private void Show(string message, InfoBarSeverity severity)
    {
        _status.Message = message;
        _status.Severity = severity;
        _status.IsOpen = true;
    }
}
