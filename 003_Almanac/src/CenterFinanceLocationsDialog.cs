/*
 * Builds a modal dialog where a user picks a finance source record and a location, previews the
 * allocation between them through the service, and then approves it or withdraws it with a reason
 * and a confirmation. Every button click goes through Run, which lets only one action run at a
 * time using the _busy flag, shows localized errors and then recomputes which controls are
 * enabled. Server JObjects drive the state: _view holds the latest preview or detail, _canWrite is
 * refreshed from each response, and hasMore/nextBeforeId set the cursors behind the "next"
 * buttons. A pending write found under _scope blocks approve and withdraw until Recover settles
 * it. ShowAsync loads the register, shows the dialog and then calls Invalidate.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Threading.Tasks;
using Windows.Foundation;

namespace Almanac
{
    internal sealed class CenterFinanceLocationsDialog
    {
        private readonly CenterFinanceLocationService _service;
        private readonly TranslateX.LanguageX _language;
        private readonly ContentDialog _dialog;
        /// <summary>
        /// Key passed to WriteRecovery.PendingId, built from the username, the module name, the
        /// company id and the action, so pending writes are looked up per user and company.
        /// </summary>
        private readonly string _scope;
        private readonly StackPanel _body = new StackPanel() { Spacing = 10, MinWidth = 600d };
        private readonly StackPanel _items = new StackPanel() { Spacing = 8 };
        private readonly StackPanel _summary = new StackPanel() { Spacing = 8 };
        private readonly TextBlock _error = new TextBlock() { TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        private readonly ComboBox _source = new ComboBox() { MinWidth = 400d };
        private readonly ComboBox _location = new ComboBox() { MinWidth = 400d };
        private readonly TextBox _basis = new TextBox() { MaxLength = 250 };
        private readonly TextBox _sha = new TextBox() { MaxLength = 64 };
        private readonly TextBox _reason = new TextBox() { MaxLength = 1000 };
        private readonly CheckBox _confirm = new CheckBox();
        private readonly Button _sources = new Button(), _nextSource = new Button(), _list = new Button(), _nextList = new Button(), _preview = new Button(), _approve = new Button(), _withdraw = new Button(), _history = new Button(), _nextHistory = new Button(), _recover = new Button();
        /// <summary>
        /// _loading mutes Changed and the reason handler while code fills inputs itself; _closed is
        /// set by Invalidate, and every async step checks it after its await.
        /// </summary>
        private bool _busy, _closed, _loading, _canWrite;
        /// <summary>
        /// A cursor of 0 means there is no further page, which keeps the matching "next" button
        /// disabled.
        /// </summary>
        private long _sourceCursor, _listCursor, _historyCursor;
        /// <summary>
        /// Latest preview or detail response; Save sends it as is, its top-level "source" enables
        /// approve, and an "item" whose state is "approved" enables withdraw.
        /// </summary>
        private JObject _view;
        private string T(string text) { return KindergartenService.Translate(text, _language); }
        private static void Id(DependencyObject c, string id) { Microsoft.UI.Xaml.Automation.AutomationProperties.SetAutomationId(c, id); }
        internal CenterFinanceLocationsDialog(SchoolModuleNavigation n, TranslateX.LanguageX language, XamlRoot root, ElementTheme theme)
        {
            _language = language;
            _service = new CenterFinanceLocationService(n.User, n.School);
            _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten", new JObject() { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_finance_location_status" });
            _body.Children.Add(_error);
            Text(_body, T("Финансиски локации"));
            Text(_body, T("Одобрената финансиска локација е аналитичка распределба, а не доказ за присуство. Финансискиот документ останува непроменет. За исправка повлечете ја распределбата и одобрете нова."));
            Button(_sources, "Нов преглед на извори", "FinanceLocationSources", () => Sources());
            Button(_nextSource, "Следни извори", "FinanceLocationNextSources", () => Sources(_sourceCursor));
            Button(_list, "Регистар на распределби", "FinanceLocationList", () => List());
            Button(_nextList, "Следни распределби", "FinanceLocationNextList", () => List(_listCursor));
            _source.Header = T("Финансиски извор"); Id(_source, "FinanceLocationSource"); _body.Children.Add(_source);
            _location.Header = T("Локација"); Id(_location, "FinanceLocationChoice"); _body.Children.Add(_location);
            Field(_basis, "Референца на основата за плаќање", "FinanceLocationBasis");
            Field(_sha, "SHA-256 на евидентираната основа", "FinanceLocationSha");
            Field(_reason, "Причина", "FinanceLocationReason");
            _confirm.Content = T("Ја прегледав финансиската локација и основата"); Id(_confirm, "FinanceLocationConfirm"); _body.Children.Add(_confirm);
            Button(_preview, "Прегледај распределба", "FinanceLocationPreview", Preview);
            Button(_approve, "Одобри финансиска локација", "FinanceLocationApprove", () => Save("approve"));
            Button(_withdraw, "Повлечи финансиска локација", "FinanceLocationWithdraw", () => Save("withdraw"));
            Button(_history, "Историја на распределбата", "FinanceLocationHistory", () => History());
            Button(_nextHistory, "Следна историја", "FinanceLocationNextHistory", () => History(_historyCursor));
            Button(_recover, "Провери незавршено барање", "FinanceLocationRecover", Recover);
            _body.Children.Add(_summary); _body.Children.Add(_items);
            // Changing the source, location, basis or SHA drops the preview, so approving always
            // needs a fresh Preview of the current inputs.
            _source.SelectionChanged += (_, _) => Changed(); _location.SelectionChanged += (_, _) => Changed();
            _basis.TextChanged += (_, _) => Changed(); _sha.TextChanged += (_, _) => Changed();
            // The reason is not part of Fields, so editing it keeps _view and only clears the
            // confirmation.
            _reason.TextChanged += (_, _) => { if (!_loading) _confirm.IsChecked = false; Enable(); };
            _confirm.Checked += (_, _) => Enable(); _confirm.Unchecked += (_, _) => Enable();
            _dialog = new ContentDialog() { Title = T("Финансиски локации"), XamlRoot = root, RequestedTheme = theme, Content = new ScrollViewer() { Content = _body, MaxHeight = 680d }, CloseButtonText = T("Затвори") };
            // Closing is cancelled while an action runs, so the dialog cannot close in the middle
            // of a request.
            _dialog.Closing += (_, a) => { if (_busy) a.Cancel = true; };
            Enable();
        }
        private void Field(TextBox box, string caption, string id) { box.Header = T(caption); Id(box, id); _body.Children.Add(box); }
        /// <summary>
        /// Each button routes its action through Run, so busy handling and error display are the
        /// same for every command.
        /// </summary>
        private void Button(Button b, string text, string id, Func<Task> action) { b.Content = T(text); Id(b, id); b.Click += async (_, _) => await Run(action); _body.Children.Add(b); }
        private static void Text(StackPanel panel, string text, string id = null)
        {
            TextBlock block = new TextBlock() { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
            if (id != null) Id(block, id);
            panel.Children.Add(block);
        }
        /// <summary>
        /// Ignored while _loading, so refilling the combos in Sources does not count as a user
        /// edit.
        /// </summary>
        private void Changed() { if (_loading) return; _view = null; _confirm.IsChecked = false; _summary.Children.Clear(); Enable(); }
        private void Enable()
        {
            bool idle = !_busy && !_closed;
            foreach (Button b in new[] { _sources, _list }) b.IsEnabled = idle;
            _nextSource.IsEnabled = idle && _sourceCursor > 0;
            _nextList.IsEnabled = idle && _listCursor > 0;
            _preview.IsEnabled = idle && _source.SelectedItem is ComboBoxItem && _location.SelectedItem is ComboBoxItem;
            string pending = WriteRecovery.PendingId(_scope);
            // Approve needs all of these: idle, no pending write, write permission, a preview with
            // a source object, a ticked confirmation and a non-blank reason.
            _approve.IsEnabled = idle && pending == null && _canWrite && _view?["source"] is JObject && _confirm.IsChecked == true && !string.IsNullOrWhiteSpace(_reason.Text);
            // Withdraw depends on _view["item"], which Get sets; a preview response enables it
            // only if it also carries an approved item.
            _withdraw.IsEnabled = idle && pending == null && _canWrite && _view?["item"]?.Value<string>("state") == "approved" && _confirm.IsChecked == true && !string.IsNullOrWhiteSpace(_reason.Text);
            _history.IsEnabled = idle && _view?["item"] is JObject;
            _nextHistory.IsEnabled = idle && _view?["item"] is JObject && _historyCursor > 0;
            // Recover is the only write-related button left enabled while a pending request id
            // exists.
            _recover.IsEnabled = idle && pending != null;
            foreach (Control c in new Control[] { _source, _location, _basis, _sha, _reason, _confirm })
                c.IsEnabled = idle;
        }
        private async Task Run(Func<Task> action)
        {
            // Returns at once if another action is running or the dialog is closed, so a double
            // click cannot start two requests.
            if (_busy || _closed) return; _busy = true; _error.Text = ""; Enable();
            // On failure the preview and summary are cleared, so approve stays disabled until the
            // user previews again.
            try { await action(); } catch (Exception e) { _error.Text = PortalErrorLocalization.Message(e, _language); _view = null; _summary.Children.Clear(); } finally { _busy = false; Enable(); }
        }
        /// <summary>
        /// Resets only the history cursor; the source and list cursors survive so their "next"
        /// buttons keep working.
        /// </summary>
        private void Clear() { _view = null; _confirm.IsChecked = false; _summary.Children.Clear(); _items.Children.Clear(); _historyCursor = 0; }
        /// <summary>
        /// before = 0 asks for the first page; _sourceCursor is then passed in to fetch the
        /// following one.
        /// </summary>
        private async Task Sources(long before = 0)
        {
            Clear();
            JObject page = await _service.SourcesAsync(before);
            if (_closed) return;
            // Read before the combos are rebuilt, so permission reflects this page even if filling
            // them throws.
            _canWrite = page.Value<bool>("canWrite");
            _loading = true;
            try
            {
                _source.Items.Clear(); _location.Items.Clear();
                foreach (JObject item in ((JArray)page["items"]).OfType<JObject>())
                    _source.Items.Add(new ComboBoxItem() { Content = item.Value<string>("number") + " · " + item.Value<string>("amount") + " MKD · r" + item.Value<int>("revision"), DataContext = item });
                foreach (JObject item in ((JArray)page["locations"]).OfType<JObject>())
                    _location.Items.Add(new ComboBoxItem() { Content = item.Value<string>("name") + " · #" + item.Value<long>("id") + " · r" + item.Value<int>("revision"), DataContext = item });
                // Example: hasMore true with nextBeforeId 57 stores 57 and enables "next"; hasMore
                // false stores 0.
                _sourceCursor = page.Value<bool>("hasMore") ? page.Value<long>("nextBeforeId") : 0;
                // Clearing these inside the _loading block keeps Changed from firing.
                _basis.Text = ""; _sha.Text = "";
            }
            finally { _loading = false; }
            Text(_summary, T("Изберете извор и локација, внесете основа и прво прегледајте ја распределбата."));
        }
        private async Task List(long before = 0)
        {
            Clear();
            JObject page = await _service.PageAsync(before);
            if (_closed) return;
            _canWrite = page.Value<bool>("canWrite"); _listCursor = page.Value<bool>("hasMore") ? page.Value<long>("nextBeforeId") : 0;
            foreach (JObject item in ((JArray)page["items"]).OfType<JObject>())
            {
                // Copied into a local so each Open button's lambda loads its own record.
                long id = item.Value<long>("id");
                Text(_items, Describe(item));
                Button open = new Button() { Content = T("Отвори") };
                Id(open, "FinanceLocationOpen-" + id);
                // Open runs Get through Run, so it obeys the same busy guard as the fixed buttons.
                open.Click += async (_, _) => await Run(() => Get(id));
                _items.Children.Add(open);
            }
            if (((JArray)page["items"]).Count == 0) Text(_items, T("Нема записи."));
        }
        private static string Describe(JObject item) { return "#" + item.Value<long>("id") + " · r" + item.Value<int>("revision") + " · " + item["source"]["record"].Value<string>("number") + " → " + item["source"]["location"].Value<string>("name"); }
        /// <summary>
        /// Replaces _view with the server detail, which is what the withdraw and history buttons
        /// check.
        /// </summary>
        private async Task Get(long id)
        {
            Clear();
            JObject detail = await _service.GetAsync(id); if (_closed) return;
            _view = detail; _canWrite = detail.Value<bool>("canWrite");
            JObject item = (JObject)detail["item"];
            Text(_summary, Describe(item), "FinanceLocationItem");
            // Any state other than "approved" is shown with the withdrawn label.
            Text(_summary, T(item.Value<string>("state") == "approved" ? "Одобрено" : "Повлечено"), "FinanceLocationState");
            Text(_summary, item["fields"].Value<string>("basisReference") + " · SHA-256: " + item["fields"].Value<string>("basisSha256"));
            Text(_summary, T("Одобрено") + ": " + item.Value<string>("approvedAtUtc") + " · #" + item.Value<int>("approvedBy"));
        }
        private JObject Fields()
        {
            // Both values come from the DataContext set in Sources, not from the visible label
            // text.
            JObject source = (_source.SelectedItem as ComboBoxItem)?.DataContext as JObject, location = (_location.SelectedItem as ComboBoxItem)?.DataContext as JObject;
            // Throws when either selection is missing, which Run then reports as an error.
            if (source == null || location == null) throw new AlmanacValueException(false);
            // Sends the revisions read when the list was loaded as the expected revisions; the
            // basis is trimmed, and the SHA is trimmed and upper-cased, so " ab12 " becomes
            // "AB12".
            return CenterFinanceContract.LocationFields(new JObject() { ["recordId"] = source.Value<long>("id"), ["expectedRecordRevision"] = source.Value<int>("revision"), ["locationId"] = location.Value<long>("id"), ["expectedLocationRevision"] = location.Value<int>("revision"), ["basisReference"] = _basis.Text.Trim(), ["basisSha256"] = _sha.Text.Trim().ToUpperInvariant() });
        }
        private async Task Preview()
        {
            // Clear also unticks the confirmation, so the user must tick it again after seeing the
            // preview.
            Clear();
            JObject preview = await _service.PreviewAsync(Fields()); if (_closed) return;
            _view = preview; _canWrite = preview.Value<bool>("canWrite");
            Text(_summary, preview["source"]["record"].Value<string>("number") + " → " + preview["source"]["location"].Value<string>("name"), "FinanceLocationPreviewReady");
            Text(_summary, preview["fields"].Value<string>("basisReference") + " · SHA-256: " + preview["fields"].Value<string>("basisSha256"));
        }
        private async Task Save(string command)
        {
            // Repeats the preview, confirmation and pending-write checks from Enable, in case
            // state changed after the button was enabled.
            if (_view == null || _confirm.IsChecked != true || WriteRecovery.PendingId(_scope) != null) throw new AlmanacValueException(false);
            JObject saved = await _service.SaveAsync(_view, command, _reason.Text.Trim(), true); if (_closed) return;
            // Reloads the saved item so _view and the buttons show the server's new state; Get is
            // awaited directly because Save already runs inside Run.
            await Get(saved["item"].Value<long>("id"));
        }
        private async Task History(long before = 0)
        {
            JObject item = _view?["item"] as JObject;
            if (item == null) throw new AlmanacValueException(false);
            JObject page = await _service.HistoryAsync(item.Value<long>("id"), before); if (_closed) return;
            // Replaces only the list area and keeps _view, so the history buttons stay usable for
            // paging.
            _items.Children.Clear(); _historyCursor = page.Value<bool>("hasMore") ? page.Value<long>("nextBeforeId") : 0;
            foreach (JObject entry in ((JArray)page["items"]).OfType<JObject>())
            {
                // Any command other than "approve" is shown with the withdrawn label.
                Text(_items, "#" + entry.Value<long>("id") + " · r" + entry.Value<int>("revision") + " · " + T(entry.Value<string>("command") == "approve" ? "Одобрено" : "Повлечено") + " · " + entry.Value<string>("createdAtUtc"));
                Text(_items, entry.Value<string>("reason") ?? "");
            }
        }
        private async Task Recover()
        {
            // Does nothing if no pending request is recorded for this scope.
            string id = WriteRecovery.PendingId(_scope); if (id == null) return;
            JObject status = await _service.StatusAsync(id); if (_closed) return;
            // A completed request is shown through its receipt's item; any other status only shows
            // a warning not to send a new request.
            if (status.Value<string>("status") == "completed") await Get(status["receipt"]["item"].Value<long>("id"));
            else { Clear(); Text(_summary, T("Исходот сè уште не е потврден. Не испраќајте ново барање.")); }
        }
        internal async Task ShowAsync()
        {
            // The first register page loads through Run, so a failure shows up in _error inside
            // the dialog instead of escaping.
            await Run(() => List());
            if (!_closed)
                await _dialog.ShowAsync();
            // Runs after the dialog closes, and also when loading left it closed, so later async
            // steps and the service stop.
            Invalidate();
        }
        /// <summary>
        /// Setting _closed makes pending steps return after their awaits, and Enable then turns
        /// every control off.
        /// </summary>
        internal void Invalidate() { _closed = true; _service.Invalidate(); _view = null; _summary.Children.Clear(); _items.Children.Clear(); Enable(); }
    }
}
