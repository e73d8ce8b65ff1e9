/*
 * Shows a content dialog that lists institution invitations one page at a time, and lets the user
 * send, accept, resend or revoke them through InstitutionInvitationService. When a school is
 * given, it shows that school's invitations to parents and staff; with no school, it shows the
 * user's own invitations. Every button action goes through Run, which allows only one operation at
 * a time and refreshes the paging controls when the operation ends. Load fetches the current page
 * into _data and Render rebuilds the rows from it. After a change, the list is reloaded so the
 * rows match what the service returns.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;
using root;
namespace Almanac;
internal sealed class InstitutionInvitationsDialog
{
    private readonly InstitutionInvitationService _service;
    private readonly User_Connection _school;
    private readonly LanguageX _language;
    private readonly ContentDialog _dialog = new();
    private readonly StackPanel _body = new() { Spacing = 12, MinWidth = 380 };
    private readonly StackPanel _rows = new() { Spacing = 14 };
    private readonly InfoBar _status = new() { IsClosable = true };
    private readonly Button _refresh = new();
    private readonly Button _previous = new();
    private readonly Button _next = new();
    private readonly TextBlock _pageText = new();
    /// <summary>
    /// Holds the last page response. It is null while a page is loading or after a failure, so
    /// paging stays disabled and Render draws nothing.
    /// </summary>
    private JObject _data;
    /// <summary>
    /// _busy blocks new operations and closing the dialog while one runs. _accepted records that an
    /// accept succeeded, so ShowAsync can report it.
    /// </summary>
    private bool _busy, _accepted;
    /// <summary>
    /// Zero-based page index. It is shown to the user as _page + 1.
    /// </summary>
    private int _page;
    private InstitutionInvitationsDialog(User user, User_Connection school, LanguageX language)
    {
        _service = new(user, school);
        _school = school;
        _language = language;
        // Only the Arapski language switches the layout to right-to-left.
        _body.FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        if (school is not null) _body.Children.Add(new TextBlock { Text = school.Short_Name, FontSize = 20, TextWrapping = TextWrapping.Wrap });
        _body.Children.Add(new TextBlock { Text = T("Поканите се доставуваат во XNet сандачето на постојната сметка."), TextWrapping = TextWrapping.Wrap });
        _body.Children.Add(_status); _refresh.Content = T("Освежи"); _body.Children.Add(_refresh); _body.Children.Add(_rows);
        var pages = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12 };
        _previous.Content = T("Претходна"); _next.Content = T("Следна");
        pages.Children.Add(_previous); pages.Children.Add(_pageText); pages.Children.Add(_next); _body.Children.Add(pages);
        _refresh.Click += async (_, _) => await Run(Load);
        // Previous does nothing on page 0, so the index never goes negative.
        _previous.Click += async (_, _) => await Run(async () => { if (_page > 0) { _page--; await Load(); } });
        // Next only moves forward when the last response set hasMore to true.
        _next.Click += async (_, _) => await Run(async () => { if (_data?.Value<bool>("hasMore") == true) { _page++; await Load(); } });
        _dialog.Title = T(school is null ? "Мои покани" : "Покани за родители и кадар");
        _dialog.Content = new ScrollViewer { Content = _body, MaxHeight = 600 };
        _dialog.CloseButtonText = T("Назад"); _dialog.DefaultButton = ContentDialogButton.Close;
        // Closing is cancelled while an operation is running, so a pending request cannot outlive
        // its dialog.
        _dialog.Closing += (_, args) => { if (_busy) args.Cancel = true; };
    }
    internal static async Task<bool> ShowAsync(XamlRoot root, User user, User_Connection school, LanguageX language)
    {
        var view = new InstitutionInvitationsDialog(user, school, language);
        view._dialog.XamlRoot = root;
        // The first page is loaded when the dialog opens, through Run like every other action.
        view._dialog.Opened += async (_, _) => await view.Run(view.Load);
        // Returns true only if an accept succeeded during this session. The finally block drops
        // the service cache and the page data whether the dialog ends normally or throws.
        try { await view._dialog.ShowAsync(); return view._accepted; }
        finally
        {
            view._service.Invalidate();
            view._data = null;
        }
    }
    private async Task Run(Func<Task> work)
    {
        // A call made while another is running returns at once and is not queued. Input is blocked
        // and the old status is hidden until the work ends.
        if (_busy) return; _busy = true; _body.IsHitTestVisible = false; _status.IsOpen = false;
        try { await work(); }
        catch (Exception exception) { _service.Invalidate(); _data = null; _rows.Children.Clear(); _status.Message = PortalErrorLocalization.Message(exception, _language); _status.Severity = InfoBarSeverity.Error; _status.IsOpen = true; }
        finally { _busy = false; _body.IsHitTestVisible = true; _previous.IsEnabled = _data is not null && _page > 0; _next.IsEnabled = _data?.Value<bool>("hasMore") == true; _pageText.Text = (_page + 1).ToString(); }
    }
    /// <summary>
    /// _data is cleared before the read, so a failed read leaves null rather than the previous
    /// page.
    /// </summary>
    private async Task Load() { _data = null; _rows.Children.Clear(); _data = await _service.ReadAsync(_page); Render(); }
    private ComboBox Days()
    {
        var box = new ComboBox { Header = T("Важност на поканата (денови)"), HorizontalAlignment = HorizontalAlignment.Stretch };
        // Each item's Tag holds the day count as an int, which the click handlers read back.
        foreach (var value in new[] { 1, 3, 7, 14, 30 }) box.Items.Add(new ComboBoxItem { Content = value.ToString(), Tag = value });
        return box;
    }
    private void Add(Panel parent, string text) => parent.Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap });
    private void Render()
    {
        if (_data is null) return;
        // The send form appears only in the school view and only when the response sets canWrite.
        if (_school is not null && _data.Value<bool>("canWrite"))
        {
            var form = new StackPanel { Spacing = 8 };
            Add(form, T("Испрати покана"));
            var username = new TextBox { Header = T("Точно XNet корисничко име"), MaxLength = 160 };
            var role = new ComboBox { Header = T("Улога"), HorizontalAlignment = HorizontalAlignment.Stretch };
            foreach (var item in new[] { (int)User_Role.Teacher, (int)User_Role.Parent }) role.Items.Add(new ComboBoxItem { Tag = item, Content = Role(item) });
            var days = Days();
            var confirm = new CheckBox { Content = T("Потврди") };
            var send = new Button { Content = T("Испрати покана"), IsEnabled = false };
            // Sending needs a non-blank username, a role, a day count and a ticked confirmation.
            void Update() => send.IsEnabled = !string.IsNullOrWhiteSpace(username.Text) && role.SelectedItem is ComboBoxItem && days.SelectedItem is ComboBoxItem && confirm.IsChecked == true;
            // Any edit to the username, role or days unticks the confirmation, so the user must
            // confirm again after each change.
            void Changed(object _, object __) { confirm.IsChecked = false; Update(); }
            username.TextChanged += Changed;
            role.SelectionChanged += Changed;
            days.SelectionChanged += Changed;
            confirm.Checked += (_, _) => Update();
            confirm.Unchecked += (_, _) => Update();
            // IsEnabled is checked again on click before the create request is made.
            send.Click += async (_, _) => { if (send.IsEnabled) await Run(() => Change("create", null, username.Text, (int)(((ComboBoxItem)role.SelectedItem).Tag), (int)((ComboBoxItem)days.SelectedItem).Tag)); };
            form.Children.Add(username); form.Children.Add(role); form.Children.Add(days); form.Children.Add(confirm); form.Children.Add(send);
            _rows.Children.Add(form);
        }
        // The response must contain an items array. An empty one shows the no-invitations text.
        var items = (JArray)_data["items"];
        if (items.Count == 0) Add(_rows, T("Нема покани."));
        foreach (JObject row in items.OfType<JObject>())
        {
            var panel = new StackPanel { Spacing = 8 };
            Add(panel, $"{row["companyName"]} · {row["name"]} (@{row["username"]}, #{row["userId"]})");
            Add(panel, $"{Role(row.Value<int>("role"))} · {Status(row.Value<string>("status"))} · #{row["id"]}");
            Add(panel, T("Доставена") + ": " + Stamp(row, "deliveredAt") + " · " + T("Истекува") + ": " + Stamp(row, "expiresAt"));
            Add(panel, T("Број на доставувања") + ": " + row["deliveryCount"]);
            if (row.Value<string>("status") == "accepted") Add(panel, T("Прифатена") + ": " + Stamp(row, "acceptedAt"));
            // A row gets action controls only when at least one of its three flags is true.
            if (new[] { "canAccept", "canResend", "canRevoke" }.Any(f => row.Value<bool>(f)))
            {
                var days = Days();
                // The days box is always created but is shown only for resend. Other actions pass
                // its selection, or 0.
                if (row.Value<bool>("canResend")) panel.Children.Add(days);
                var confirm = new CheckBox { Content = T("Потврди") };
                panel.Children.Add(confirm);
                foreach (var action in new[] { ("canAccept", "accept", "Прифати покана"), ("canResend", "resend", "Испрати повторно"), ("canRevoke", "revoke", "Повлечи покана") })
                {
                    if (!row.Value<bool>(action.Item1)) continue;
                    var button = new Button { Content = T(action.Item3), IsEnabled = false };
                    // Resend also needs a day count. With confirm ticked and no day chosen, accept
                    // and revoke are enabled but resend is not.
                    void Changed(object _, object __) => button.IsEnabled = confirm.IsChecked == true && (action.Item2 != "resend" || days.SelectedItem is ComboBoxItem);
                    // Changing the day count unticks the confirmation and re-evaluates this
                    // button.
                    confirm.Checked += Changed; confirm.Unchecked += Changed; days.SelectionChanged += (_, _) => { confirm.IsChecked = false; Changed(null, null); };
                    // Row actions pass an empty username and role 0, because the row identifies
                    // the invitation.
                    button.Click += async (_, _) => { if (button.IsEnabled) await Run(() => Change(action.Item2, row, "", 0, days.SelectedItem is ComboBoxItem selected ? (int)selected.Tag : 0)); };
                    panel.Children.Add(button);
                }
            }
            _rows.Children.Add(new Border { Padding = new Thickness(14), Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Child = panel });
        }
    }
    private async Task Change(string action, JObject row, string username, int role, int days)
    {
        var result = await _service.ChangeAsync(action, row, username, role, days);
        // The flag is set only after ChangeAsync returns without throwing.
        if (action == "accept") _accepted = true;
        // The status is set after the reload, because a failing reload goes to Run's error handler
        // instead.
        await Load();
        // A cacheRefresh value of "failed" gives a warning saying the change was saved but access
        // was not refreshed. Any other value gives a success message.
        _status.Message = T(result.Value<string>("cacheRefresh") == "failed" ? "Промената е зачувана, но освежувањето на пристапот не успеа. Најавете се повторно." : "Поканата е ажурирана.");
        _status.Severity = result.Value<string>("cacheRefresh") == "failed" ? InfoBarSeverity.Warning : InfoBarSeverity.Success;
        _status.IsOpen = true;
    }
    private string T(string value) => KindergartenService.Translate(value, _language);
    private string Role(int value) => T(value == (int)User_Role.Teacher ? "Кадар" : "Родител");
    /// <summary>
    /// Any status other than pending, expired or accepted falls through to the fourth message.
    /// </summary>
    private string Status(string value) => T(value switch { "pending" => "Поканата чека прифаќање", "expired" => "Поканата е истечена", "accepted" => "Поканата е прифатена", _ => "Поканата е повлечена" });
    /// <summary>
    /// A missing or unparsable value shows a dash. A parsed value is converted to local time and
    /// formatted with the short "g" pattern in the language's culture.
    /// </summary>
    private string Stamp(JObject row, string key) => DateTimeOffset.TryParse(row.Value<string>(key), out var value) ? value.ToLocalTime().ToString("g", AlmanacValues.Culture(_language)) : "—";
}
