using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using TranslateX;

namespace Almanac;

/// <summary>
/// Rooty's notice in the school pane: the count of unread support replies for the institution
/// ("almanac.feedback.unread", checked by PublicResponsePrivacy.Feedback), opening the support
/// tickets, and for an education centre's administrators the Rooty assistant. A chosen entry is
/// raised as a module key through OpenRequested.
/// </summary>
public sealed class RootyNotificationControl : UserControl
{
    private readonly Button _button = new() { HorizontalAlignment = HorizontalAlignment.Stretch, HorizontalContentAlignment = HorizontalAlignment.Left };
    private readonly TextBlock _text = new() { Text = "Rooty", VerticalAlignment = VerticalAlignment.Center };
    private readonly InfoBadge _badge = new() { Visibility = Visibility.Collapsed, VerticalAlignment = VerticalAlignment.Center };
    private readonly MenuFlyoutItem _support = new() { Tag = "feedback_tickets", Icon = new FontIcon { Glyph = "\uE8F2" } };
    private readonly MenuFlyoutItem _rooty = new() { Tag = "desktop_rooty", Icon = new FontIcon { Glyph = "\uE8BD" } };
    private root.User? _user;
    private string? _company;
    private LanguageX _language;
    private long _unread;
    private int _check;

    public event EventHandler<string>? OpenRequested;

    public RootyNotificationControl()
    {
        var content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
        content.Children.Add(new FontIcon { Glyph = "\uEA8F" });
        content.Children.Add(_text);
        content.Children.Add(_badge);
        _button.Content = content;
        var menu = new MenuFlyout();
        menu.Items.Add(_support);
        menu.Items.Add(_rooty);
        _button.Flyout = menu;
        _support.Click += (_, _) => OpenRequested?.Invoke(this, "feedback_tickets");
        _rooty.Click += (_, _) => OpenRequested?.Invoke(this, "desktop_rooty");
        Content = _button;
        Configure(null, null, LanguageX.Makedonski, false, false);
    }

    /// <summary>
    /// A new user or institution clears the count and reads it again; a language change only
    /// translates. The assistant entry is shown to an education centre's administrators only.
    /// </summary>
    public void Configure(root.User? user, string? companyGuid, LanguageX language, bool educationCenter, bool administrator)
    {
        bool changed = !ReferenceEquals(user, _user) || companyGuid != _company;
        _user = user;
        _company = companyGuid;
        _language = language;
        _rooty.Visibility = educationCenter && administrator ? Visibility.Visible : Visibility.Collapsed;
        if (changed) Show(0);
        else Show(_unread);
        if (changed && user is not null && !string.IsNullOrWhiteSpace(companyGuid)) _ = RefreshAsync();
    }

    public async Task RefreshAsync()
    {
        if (_user is not { } user || string.IsNullOrWhiteSpace(_company)) return;
        string company = _company;
        // Only the newest check may set the badge, and only while the same user and institution
        // are configured.
        int check = ++_check;
        try
        {
            var result = await AlmanacApiClient.SendAsync(user, "almanac.feedback.unread", new { companyGuid = company });
            var row = PublicResponsePrivacy.Feedback(result, company);
            if (check == _check && ReferenceEquals(user, _user) && company == _company)
                Show(row?.Value<long>("unreadReplies") ?? 0);
        }
        catch (Exception) { }
    }

    private void Show(long unread)
    {
        _unread = unread;
        _badge.Value = (int)Math.Min(unread, 99);
        _badge.Visibility = unread > 0 ? Visibility.Visible : Visibility.Collapsed;
        string support = KindergartenService.Translate("Поддршка и тикети", _language);
        _support.Text = unread > 0 ? $"{support} ({unread})" : support;
        _rooty.Text = KindergartenService.Translate("Прашај го Rooty", _language);
        FlowDirection = _language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        AutomationProperties.SetName(_button, unread > 0 ? $"Rooty · {support} ({unread})" : "Rooty");
    }
}
