/*
 * Records that a child was handed to an authorised person. The dialog reads one page of
 * authorisation rows for `_child` from `GuardianRightsService.ReadAsync` and lists them in
 * `_person`. Recording is enabled only when all of these hold: the selected row is allowed, the
 * response says `canWrite`, no pickup is recorded yet, and the identity box is ticked. Every
 * button action goes through `Run`, which uses `_busy` to let one action run at a time and
 * disables the body while it works. The service is invalidated when the dialog closes.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Linq;
using System.Threading.Tasks;
using Windows.Foundation;
using TranslateX;

namespace Almanac;

internal sealed class GuardianPickupDialog
{
    private readonly GuardianRightsService _service; private readonly LanguageX _language; private readonly long _child;
    private readonly ContentDialog _dialog = new(); private readonly StackPanel _body = new() { Spacing = 12, MinWidth = 380 };
    private readonly ComboBox _person = new() { HorizontalAlignment = HorizontalAlignment.Stretch };
    private readonly TextBlock _details = new() { TextWrapping = TextWrapping.Wrap };
    private readonly CheckBox _identity = new();
    private readonly Button _record = new(), _refresh = new(), _previous = new(), _next = new();
    private readonly InfoBar _status = new() { IsClosable = true };
    /// <summary>
    /// `_data` is the last page response, and null means nothing usable is loaded, which turns off
    /// paging and recording. `_page` is the zero-based page passed to `ReadAsync`.
    /// </summary>
    private JObject? _data; private bool _busy; private int _page;
    private string T(string text) => KindergartenService.Translate(text, _language);

    private GuardianPickupDialog(User user, User_Connection school, LanguageX language, long child)
    {
        _service = new GuardianRightsService(user, school); _language = language; _child = child;
        // Only LanguageX.Arapski lays the body out right to left; every other language stays left to
        // right.
        _body.FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _body.Children.Add(new TextBlock { Text = school.Short_Name, FontSize = 20, TextWrapping = TextWrapping.Wrap });
        _body.Children.Add(_status); _refresh.Content = T("Освежи"); _body.Children.Add(_refresh);
        _person.Header = T("Лице што го презема детето"); _body.Children.Add(_person); _body.Children.Add(_details);
        _identity.Content = new TextBlock { Text = T("Лично го проверив идентитетот на избраното лице."), TextWrapping = TextWrapping.Wrap }; _body.Children.Add(_identity);
        _record.Content = T("Евидентирај преземање"); _body.Children.Add(_record);
        var navigation = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 12 }; _previous.Content = T("Претходна"); _next.Content = T("Следна"); navigation.Children.Add(_previous); navigation.Children.Add(_next); _body.Children.Add(navigation);
        // Changing the person clears the identity tick, so a check made for one person never
        // carries over to another.
        _person.SelectionChanged += (_, _) => { _identity.IsChecked = false; Selection(); };
        _identity.Checked += (_, _) => Selection(); _identity.Unchecked += (_, _) => Selection();
        _refresh.Click += async (_, _) => await Run(Load);
        _previous.Click += async (_, _) => await Run(async () => { if (_page > 0) { _page--; await Load(); } });
        // Next advances only when the last response had `hasMore` true; for example, page 0 with
        // `hasMore` true loads page 1.
        _next.Click += async (_, _) => await Run(async () => { if (_data?.Value<bool>("hasMore") == true) { _page++; await Load(); } });
        // A missing selection throws `AlmanacValueException`, which `Run` shows in the error bar.
        // After a successful write `_data` is dropped, so only Refresh can load rows again.
        _record.Click += async (_, _) => { if (_record.IsEnabled) await Run(async () => { if (_person.SelectedItem is not ComboBoxItem { Tag: JObject row }) throw new AlmanacValueException(false); await _service.ChangeAsync("pickup_record", row, new JObject { ["identityConfirmed"] = _identity.IsChecked == true }); _data = null; _person.Items.Clear(); _identity.IsChecked = false; _details.Text = ""; _status.Message = T("Преземањето е евидентирано."); _status.Severity = InfoBarSeverity.Success; _status.IsOpen = true; }); };
        _dialog.Title = T("Проверка при преземање"); _dialog.Content = new ScrollViewer { Content = _body, MaxHeight = 550 }; _dialog.CloseButtonText = T("Назад"); _dialog.DefaultButton = ContentDialogButton.Close;
        // Closing is cancelled while `_busy` is set, so the dialog cannot close in the middle of a
        // request.
        _dialog.Closing += (_, e) => { if (_busy) e.Cancel = true; };
    }

    internal static async Task ShowAsync(XamlRoot root, User user, User_Connection school, LanguageX language, long child)
    {
        var view = new GuardianPickupDialog(user, school, language, child); view._dialog.XamlRoot = root;
        // The first read starts on `Opened`, once the dialog is on screen, and goes through `Run`
        // like any other action.
        view._dialog.Opened += async (_, _) => await view.Run(view.Load);
        // The cleanup runs whether the dialog closes normally or `ShowAsync` throws.
        try { await view._dialog.ShowAsync(); } finally { view._service.Invalidate(); view._data = null; }
    }

    private async Task Run(Func<Task> work)
    {
        // A click that arrives while `_busy` is set is dropped, not queued.
        if (_busy) return; _busy = true; _body.IsHitTestVisible = false; foreach (var control in _body.Descendants().OfType<Control>()) control.IsEnabled = false; _status.IsOpen = false;
        // A failure clears the rows and `_data`, so stale rows cannot be recorded after a failed
        // read or write. The finally block first enables every control and then calls `Selection`
        // and resets paging. That order matters, because the blanket enable alone would leave
        // Record and the paging buttons on.
        try { await work(); }
        catch (Exception ex) { _service.Invalidate(); _data = null; _person.Items.Clear(); _identity.IsChecked = false; _details.Text = ""; _status.Message = PortalErrorLocalization.Message(ex, _language); _status.Severity = InfoBarSeverity.Error; _status.IsOpen = true; }
        finally { _busy = false; _body.IsHitTestVisible = true; foreach (var control in _body.Descendants().OfType<Control>()) control.IsEnabled = true; Selection(); _previous.IsEnabled = _data != null && _page > 0; _next.IsEnabled = _data?.Value<bool>("hasMore") == true; }
    }

    private async Task Load()
    {
        // `_data` is cleared before the await, so if `ReadAsync` throws it stays null. Clearing
        // the items also fires `SelectionChanged`.
        _data = null; _person.Items.Clear(); _identity.IsChecked = false; _data = await _service.ReadAsync(_page, _child);
        // Each item keeps its raw row in `Tag`, which `Selection` and the record handler read
        // back. The cast expects `items` to be a JSON array.
        foreach (JObject row in ((JArray)_data["items"]!).OfType<JObject>()) _person.Items.Add(new ComboBoxItem { Content = $"{row["guardianName"]} (#{row["guardianId"]}) → {row["childName"]}", Tag = row });
        // An already recorded pickup takes precedence over the empty-list message.
        if (_data.Value<bool>("pickupRecorded")) { _status.Message = T("Преземањето веќе е евидентирано за денес."); _status.IsOpen = true; _status.Severity = InfoBarSeverity.Informational; }
        else if (_person.Items.Count == 0) { _status.Message = T("Нема поставено овластување."); _status.IsOpen = true; _status.Severity = InfoBarSeverity.Informational; }
    }

    private void Selection()
    {
        JObject? row = (_person.SelectedItem as ComboBoxItem)?.Tag as JObject;
        // `pickupRecorded` must be explicitly false in the loaded page.
        bool ok = row?.Value<bool>("allowed") == true && _data?.Value<bool>("canWrite") == true && _data.Value<bool>("pickupRecorded") == false;
        // Because `_busy` is checked here, ticking the box during a running action cannot enable
        // Record.
        _identity.IsEnabled = ok; _record.IsEnabled = ok && _identity.IsChecked == true && !_busy;
        // With a row selected, the details show the validity verdict followed by `validFrom` and
        // `validTo`.
        _details.Text = row == null ? T("Изберете лице. Овластувањето не е доказ за идентитет.") : T(row.Value<bool>("allowed") ? "Важечко овластување" : "Нема важечко овластување за преземање.") + "\n" + row["validFrom"] + " — " + row["validTo"];
    }
}
