/*
 * Runs a dialog for listing, drafting, approving and withdrawing payer records for a child; each
 * record also carries the basis for payment. CenterPayerService supplies the data, and the dialog
 * switches between a list view and a form view that share one set of controls. Every button runs
 * through Run, which sets a busy flag, reports failures in an InfoBar and then recomputes control
 * states in Enable. The last service response is held in _preview, and its permission flags gate
 * editing. When a write's outcome is unknown, WriteRecovery keeps a pending id for this dialog's
 * scope, and writes stay blocked until Status resolves it.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Newtonsoft.Json.Linq;
using System.Globalization;
using System.Text.Json;
using TranslateX;
using Windows.Foundation;
using static System.Linq.Enumerable;

namespace Almanac;
/// <summary>
/// Every async step checks _closed after its await, so a response that arrives after Invalidate is
/// dropped and never touches the UI.
/// </summary>
internal sealed class CenterPayerDialog
{
    private readonly CenterPayerService _service;
    private readonly LanguageX _language;
    private readonly string _scope;
    /// <summary>
    /// Computed once from the school role; every save, approve, withdraw and create path checks it
    /// again.
    /// </summary>
    private readonly bool _writeAllowed;
    private readonly StackPanel _body = new() { Spacing = 12, MinWidth = 500 };
    private readonly StackPanel _rows = new() { Spacing = 10 };
    private readonly StackPanel _form = new() { Spacing = 10 };
    private readonly StackPanel _summary = new() { Spacing = 6 };
    private readonly InfoBar _error = new() { IsClosable = false };
    private readonly ContentDialog _dialog;
    private readonly ComboBox _filter = new(), _child = new(), _kind = new();
    /// <summary>
    /// Keyed by the JSON field names that ReadFields sends and that Apply fills from the saved
    /// item's fields.
    /// </summary>
    private readonly Dictionary<string, TextBox> _fields = new();
    private readonly CalendarDatePicker _from = new(), _until = new();
    private readonly TextBox _reason = new() { MaxLength = 1000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
    private readonly CheckBox _confirm = new();
    private readonly Button _create = new(), _refresh = new(), _back = new(), _save = new(), _approve = new(),
        _withdraw = new(), _history = new(), _status = new();
    /// <summary>
    /// _loading suppresses change handlers while code sets controls. _fresh becomes false after any
    /// failure, which blocks writes until a reload. _creation and _replacement mark a new draft,
    /// and a new draft that revises an approved record. _dirty means the form differs from the
    /// saved fields.
    /// </summary>
    private JObject? _preview; private bool _busy, _closed, _loading, _creation, _replacement, _dirty, _fresh;
    private string _mode = "list", _state = "all"; private long _currentId;

    private string T(string s) => KindergartenService.Translate(s, _language);
    /// <summary>
    /// The service response's "item" object, or null when there is no preview or the response has
    /// no item, as when creating a new payer.
    /// </summary>
    private JObject? Item => _preview?["item"] as JObject;
    /// <summary>
    /// When revising, the approved item being replaced is itself the parent; otherwise the parent
    /// comes from the preview, if the response includes one.
    /// </summary>
    private JObject? Parent => _replacement ? Item : _preview?["parent"] as JObject;
    /// <summary>
    /// Returns an empty string when nothing is selected or the item has no tag.
    /// </summary>
    private static string Tag(ComboBox box) => ((box.SelectedItem as ComboBoxItem)?.Tag?.ToString()) ?? "";

    internal CenterPayerDialog(SchoolModuleNavigation n, LanguageX language, XamlRoot root, ElementTheme theme)
    {
        _language = language; _service = new(n.User, n.School);
        _writeAllowed = SensitiveDataAccess.Allows(n.School.Role, "financial", SensitiveDataAccess.Operation.Write);
        // The scope key ties any pending recovery id to this user, company and status action, so
        // Enable, Save and Status all query the same pending entry.
        _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten", new JObject { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_payer_status" });
        _body.Children.Add(_error);
        Text(_body, T("Плаќачот е одделен од старател и преземач. Овој запис не доделува пристап до детето, не е фактура и не потврдува потпис."));
        _filter.Header = T("Состојба");
        foreach (var s in new (string, string)[] { ("all", "Сите"), ("draft", "Нацрт"), ("approved", "Одобрено"), ("superseded", "Заменето"), ("withdrawn", "Повлечено") })
            Choice(_filter, s.Item1, s.Item2);
        _filter.SelectedIndex = 0; Id(_filter, "PayerFilter"); _body.Children.Add(_filter);
        // Ignores changes made by code (_loading), during another operation, or outside the list
        // view; List itself sets the filter under _loading, so it does not trigger a second load.
        _filter.SelectionChanged += async (_, _) => { if (!_loading && !_busy && _mode == "list") await Run(() => List(Tag(_filter))); };
        Button(_create, "Нов плаќач", "PayerNew", () => New()); Button(_refresh, "Освежи", "PayerRefresh", Refresh);
        Button(_back, "Назад кон плаќачи", "PayerBack", () => List(_state)); Button(_status, "Провери статус", "PayerStatus", Status);
        _body.Children.Add(_rows); _body.Children.Add(_form);
        _form.Children.Add(_summary); Field("code", "Код на плаќач (латиница)", 40); Field("name", "Назив на плаќач", 150);
        _kind.Header = T("Вид на плаќач"); Choice(_kind, "person", "Физичко лице"); Choice(_kind, "legal", "Правно лице");
        Id(_kind, "PayerKind"); _form.Children.Add(_kind);
        _child.Header = T("Дете"); Id(_child, "PayerChild"); _form.Children.Add(_child); Field("address", "Адреса на плаќач", 250);
        Field("city", "Место на плаќач", 100); Field("phone", "Телефон", 60); Field("email", "Е-пошта", 254);
        Field("basisReference", "Референца на основата за плаќање", 250); Field("basisSha256", "SHA-256 на евидентираната основа", 64);
        Text(_form, T("Референцата и отпечатокот се евиденција на основата. Одобрувањето не е криптографска проверка на потпис или законско застапување."));
        _from.Header = T("Важи од"); _until.Header = T("Важи до"); ValueControls.Apply(_from, language); ValueControls.Apply(_until, language);
        Id(_from, "PayerFrom"); Id(_until, "PayerUntil"); _form.Children.Add(_from); _form.Children.Add(_until);
        _reason.Header = T("Причина"); Id(_reason, "PayerReason"); _form.Children.Add(_reason);
        _confirm.Content = T("Ја прегледав основата, плаќачот, детето и важноста"); Id(_confirm, "PayerConfirm"); _form.Children.Add(_confirm);
        _confirm.Checked += (_, _) => Enable(); _confirm.Unchecked += (_, _) => Enable();
        // Editing the reason clears the review checkbox, so approve and withdraw need a fresh
        // confirmation for the reason actually sent.
        _reason.TextChanged += (_, _) => { if (!_loading) _confirm.IsChecked = false; Enable(); };
        InForm(_save, "Зачувај нацрт", "PayerSave", () => Save(_creation ? "create" : "update"));
        InForm(_approve, "Одобри плаќач", "PayerApprove", () => Save("approve"));
        InForm(_withdraw, "Повлечи основа за плаќач", "PayerWithdraw", () => Save("withdraw"));
        InForm(_history, "Историја на плаќачот", "PayerHistory", () => History());
        _child.SelectionChanged += (_, _) => Changed(); _kind.SelectionChanged += (_, _) => Changed();
        _from.DateChanged += (_, _) => Changed(); _until.DateChanged += (_, _) => Changed();
        _dialog = new()
        { Title = T("Плаќачи и основи за плаќање"), XamlRoot = root, RequestedTheme = theme, Content = new ScrollViewer { Content = _body, MaxHeight = 680 }, CloseButtonText = T("Затвори") };
        // Closing is cancelled while a request is running, so the dialog cannot be torn down in
        // the middle of a write.
        _dialog.Closing += (_, args) => { if (_busy) args.Cancel = true; };
    }
    private static void Id(DependencyObject c, string id) => AutomationProperties.SetAutomationId(c, id);
    private void Choice(ComboBox c, string tag, string caption) => c.Items.Add(new ComboBoxItem { Tag = tag, Content = T(caption) });
    private void Field(string key, string caption, int max)
    {
        var box = new TextBox { Header = T(caption), MaxLength = max }; Id(box, "PayerField-" + key);
        _fields.Add(key, box); _form.Children.Add(box); box.TextChanged += (_, _) => Changed();
    }
    private void Button(Button b, string text, string id, Func<Task> action)
    {
        Wire(b, text, id, action); _body.Children.Add(b);
    }
    private void InForm(Button b, string text, string id, Func<Task> action)
    {
        Wire(b, text, id, action); _form.Children.Add(b);
    }
    private void Wire(Button b, string text, string id, Func<Task> action)
    {
        b.Content = T(text); Id(b, id); b.Click += async (_, _) => await Run(action);
    }
    private void Text(StackPanel panel, string text, string? id = null)
    {
        var t = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        if (id != null) Id(t, id);
        panel.Children.Add(t);
    }
    private string State(string? s) => T(s switch { "draft" => "Нацрт", "approved" => "Одобрено", "superseded" => "Заменето", "withdrawn" => "Повлечено", _ => "Непознат статус" });
    /// <summary>
    /// Creating a plain new payer needs only canPrepare. A replacement also needs the source item
    /// to be approved, and editing an existing record needs the server's canEdit flag.
    /// </summary>
    private bool Editable => _fresh && _writeAllowed && _preview?.Value<bool>("canPrepare") == true && (!_creation ? _preview.Value<bool>("canEdit") : (!_replacement || Item?.Value<string>("state") == "approved"));
    private JObject ReadFields()
    {
        // No valid child selection raises AlmanacValueException, so callers treat it as an invalid
        // form.
        if (!long.TryParse(Tag(_child), out long childId)) throw new AlmanacValueException(false);
        var f = new JObject(); foreach (var item in _fields) f[item.Key] = item.Value.Text.Trim();
        // Code and hash are upper-cased so comparisons with saved values and the parent ignore
        // letter case.
        f["code"] = f.Value<string>("code")!.ToUpperInvariant(); f["basisSha256"] = f.Value<string>("basisSha256")!.ToUpperInvariant();
        f["kind"] = Tag(_kind); f["childId"] = childId; f["validFrom"] = AlmanacValues.WireDate(_from.Date);
        f["validUntil"] = AlmanacValues.WireDate(_until.Date);
        // A replacement must keep the parent's child and code, and its validFrom must be strictly
        // later. Dates are compared ordinally as strings, which matches date order for the fixed
        // yyyy-MM-dd form used by the parent's dates.
        var parent = Parent; if (parent != null && (childId != parent["fields"]!.Value<long>("childId") || f.Value<string>("code") != parent["fields"]!.Value<string>("code") || string.CompareOrdinal(f.Value<string>("validFrom"), parent["fields"]!.Value<string>("validFrom")) <= 0))
            throw new AlmanacValueException(false);
        return CenterPayerContract.InputFields(f);
    }
    private void Changed()
    {
        if (_loading) return; var was = _dirty; _dirty = true;
        // For existing records, dirtiness is a comparison with the saved fields. If ReadFields
        // throws, the exception is swallowed and _dirty stays true.
        if (!_creation && Item?["fields"] is JObject saved) { try { _dirty = !CenterPayerContract.SameEditableFields(ReadFields(), saved); } catch { } }
        // Any change after the form was already dirty, or a change that leaves it dirty, clears
        // the confirmation. Returning exactly to the saved values on a clean form keeps it.
        if (_creation || was || _dirty) { _confirm.IsChecked = false; }
        Summary(); Enable();
    }
    private void Enable()
    {
        // A pending recovery id blocks all editing and writing until Status resolves it.
        var pending = WriteRecovery.PendingId(_scope) != null; var editable = !_busy && !_closed && !pending && Editable;
        // parsed stays null when the form is invalid or the list is showing, and that disables
        // save and approve.
        JObject? parsed = null; try { if (_mode == "form") parsed = ReadFields(); } catch { }
        // The code stays read-only when a parent exists, matching the rule in ReadFields.
        foreach (var f in _fields) f.Value.IsReadOnly = !editable || (f.Key == "code" && Parent != null);
        _child.IsEnabled = editable && Parent == null; _kind.IsEnabled = editable; _from.IsEnabled = editable; _until.IsEnabled = editable;
        _reason.IsReadOnly = _busy; _confirm.IsEnabled = !_busy && !pending && _fresh && _writeAllowed;
        // loaded means the review box is checked and a reason is present; approve and withdraw
        // both require it.
        var reason = !string.IsNullOrWhiteSpace(_reason.Text); var loaded = _confirm.IsChecked == true && reason;
        _save.IsEnabled = editable && parsed != null && reason;
        // Approval also needs an unsaved-change-free record and a validFrom on or after the
        // server's business date. For example, a draft starting before that business date cannot
        // be approved until the draft is edited and saved again.
        _approve.IsEnabled = !_busy && !pending && _fresh && !_creation && !_dirty && _writeAllowed &&
            _preview?.Value<bool>("canApproveItem") == true && parsed != null &&
            string.CompareOrdinal(parsed.Value<string>("validFrom"), _preview.Value<string>("businessDate")) >= 0 && loaded;
        _withdraw.IsEnabled = !_busy && !pending && _fresh && !_creation && !_dirty && _writeAllowed && _preview?.Value<bool>("canWithdraw") == true && loaded;
        // History needs a saved record id; new drafts have id 0, or the parent's id when
        // replacing, but _creation still disables it.
        _history.IsEnabled = !_busy && !_creation && _currentId > 0; _create.IsEnabled = !_busy && !pending && _writeAllowed && _preview?.Value<bool>("canPrepare") == true;
        _refresh.IsEnabled = !_busy; _back.IsEnabled = !_busy; _filter.IsEnabled = !_busy && _mode == "list";
        _status.Visibility = pending ? Visibility.Visible : Visibility.Collapsed; _status.IsEnabled = !_busy && pending;
    }
    private async Task Run(Func<Task> work)
    {
        // Re-entry is refused while busy or after closing, so a second click never starts an
        // overlapping request.
        if (_busy || _closed) return; _busy = true; _error.IsOpen = false; Enable();
        try { await work(); }
        catch (Exception exception)
        {
            // A failure marks the data stale, which disables saving, approving and withdrawing
            // until a reload succeeds.
            _fresh = false; DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, exception);
            _error.Message = PortalErrorLocalization.Message(exception, _language); _error.Severity = InfoBarSeverity.Error; _error.IsOpen = true;
        }
        finally { _busy = false; Enable(); }
    }
    internal async Task ShowAsync()
    {
        // The first page loads before the dialog opens. If that load fails, the dialog still opens
        // and shows the error.
        await Run(() => List("all"));
        if (_closed) return;
        try { await _dialog.ShowAsync(); }
        finally { Invalidate(); }
    }
    internal void Invalidate()
    {
        _closed = true; _service.Invalidate(); _preview = null;
    }
    /// <summary>
    /// before is the paging cursor; 0 asks for the first page, and later pages use the server's
    /// nextBeforeId.
    /// </summary>
    private async Task List(string state, long before = 0)
    {
        var page = await _service.PageAsync(state, before);
        if (_closed) return;
        _preview = page; _fresh = true; _mode = "list"; _state = state; _currentId = 0;
        // Returning to the list discards any form state, including creation and replacement flags.
        _creation = false; _replacement = false; _dirty = false;
        _form.Visibility = Visibility.Collapsed; _rows.Visibility = Visibility.Visible; _rows.Children.Clear();
        _refresh.Content = T("Освежи"); _back.Visibility = Visibility.Collapsed;
        _loading = true;
        // Single throws if state has no matching filter tag; callers pass only filter tags, "all"
        // or the stored _state.
        try { _filter.SelectedItem = _filter.Items.OfType<ComboBoxItem>().Single(i => i.Tag?.ToString() == state); }
        finally { _loading = false; }
        var items = (JArray)page["items"]!;
        foreach (var row in items.OfType<JObject>())
        {
            var fields = (JObject)row["fields"]!; var panel = new StackPanel { Spacing = 6 };
            Text(panel, fields.Value<string>("name") + " · " + fields.Value<string>("code"), "PayerRow-" + row.Value<long>("id"));
            Text(panel, T("Дете") + ": " + fields.Value<string>("childName") + " · " + State(row.Value<string>("state")) + " · " + T("Ревизија") + " " + row.Value<int>("revision"));
            Text(panel, fields.Value<string>("validFrom") + " – " + fields.Value<string>("validUntil"));
            var open = new Button();
            Wire(open, "Прегледај плаќач", "PayerOpen-" + row.Value<long>("id"), () => Open(row.Value<long>("id")));
            panel.Children.Add(open);
            // The revise button appears only for approved rows and only when writing and preparing
            // are allowed, matching the approved-state check in New.
            if (_writeAllowed && page.Value<bool>("canPrepare") && row.Value<string>("state") == "approved")
            {
                var revise = new Button();
                Wire(revise, "Нова верзија на основа", "PayerRevise-" + row.Value<long>("id"), () => New(row.Value<long>("id")));
                panel.Children.Add(revise);
            }
            _rows.Children.Add(new Border { Child = panel, Padding = new Thickness(12) });
        }
        if (items.Count == 0) Text(_rows, T("Нема плаќачи за избраната состојба."));
        if (page.Value<bool>("hasMore"))
        {
            var next = new Button();
            // Next replaces the shown rows with the following page instead of appending to them.
            Wire(next, "Следна", "PayerNext", () => List(state, page.Value<long>("nextBeforeId")));
            _rows.Children.Add(next);
        }
        Text(_rows, T("Вчитани плаќачи") + ": " + items.Count, "PayerListLoaded");
    }
    private async Task Open(long id)
    {
        var preview = await _service.GetAsync(id);
        if (_closed) return;
        _preview = preview; _creation = false; _replacement = false; _currentId = id;
        Apply();
    }
    private async Task New(long id = 0)
    {
        // A new payer uses the options response; a revision loads the existing item so its fields
        // prefill the form.
        var preview = id == 0 ? await _service.OptionsAsync() : await _service.GetAsync(id);
        if (_closed) return;
        // Only approved records can be revised; the service response is checked again because the
        // list may be out of date.
        if (id > 0 && preview["item"]!.Value<string>("state") != "approved") throw new AlmanacValueException(false);
        _preview = preview; _creation = true; _replacement = id > 0; _currentId = id;
        Apply();
    }
    private void Apply()
    {
        // Marks the preview as current; Apply runs only after a successful fetch.
        _fresh = true; _mode = "form";
        _rows.Visibility = Visibility.Collapsed; _form.Visibility = Visibility.Visible; _back.Visibility = Visibility.Visible;
        _refresh.Content = T("Освежи и отфрли измени");
        // Filling the controls under _loading keeps their change handlers from marking the form
        // dirty or clearing the checkbox.
        _loading = true;
        try
        {
            var fields = Item?["fields"] as JObject;
            foreach (var f in _fields) f.Value.Text = fields?.Value<string>(f.Key) ?? "";
            // Defaults to the person kind when there are no saved fields.
            _kind.SelectedItem = _kind.Items.OfType<ComboBoxItem>().Single(x => x.Tag?.ToString() == (fields?.Value<string>("kind") ?? "person"));
            _child.Items.Clear();
            foreach (var child in ((JArray)_preview!["children"]!).OfType<JObject>())
                _child.Items.Add(new ComboBoxItem
                {
                    Tag = child.Value<long>("id").ToString(CultureInfo.InvariantCulture),
                    Content = child.Value<string>("name") + " · #" + child.Value<long>("id")
                });
            // A saved child missing from the offered list is still added, disabled, so the record
            // shows its child without letting the user pick it again.
            if (fields != null && !_child.Items.OfType<ComboBoxItem>().Any(c => c.Tag?.ToString() == fields.Value<long>("childId").ToString(CultureInfo.InvariantCulture)))
                _child.Items.Add(new ComboBoxItem
                {
                    Tag = fields.Value<long>("childId").ToString(CultureInfo.InvariantCulture),
                    Content = fields.Value<string>("childName") + " · #" + fields.Value<long>("childId"),
                    IsEnabled = false
                });
            // For a new payer nothing matches, so no child is selected and ReadFields fails until
            // the user picks one.
            _child.SelectedItem = _child.Items.OfType<ComboBoxItem>().FirstOrDefault(c => c.Tag?.ToString() == fields?.Value<long>("childId").ToString(CultureInfo.InvariantCulture));
            var business = DateOnly.ParseExact(_preview.Value<string>("businessDate")!, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None);
            _from.Date = AlmanacValues.PickerDate(fields?.Value<string>("validFrom")) ?? AlmanacValues.ForPicker(business);
            // Without saved dates, validity defaults to the business date through one year later.
            _until.Date = AlmanacValues.PickerDate(fields?.Value<string>("validUntil")) ?? AlmanacValues.ForPicker(business.AddYears(1));
            if (_replacement && fields != null)
            {
                // A replacement starts one day after the parent's start, or on the business date
                // if that is later. For example, a parent starting on day D with an earlier
                // business date gives a start of D+1.
                var next = DateOnly.ParseExact(fields.Value<string>("validFrom")!, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None).AddDays(1);
                _from.Date = AlmanacValues.ForPicker(next > business ? next : business);
            }
            // Clearing the reason here also clears the confirmation through its TextChanged
            // handler, since _loading is set.
            _reason.Text = ""; _confirm.IsChecked = false; _dirty = false;
            Summary();
        }
        finally { _loading = false; }
    }
    private void Summary()
    {
        // Rebuilt after every change, so any committed or recovered note appended later survives
        // only until the next edit.
        _summary.Children.Clear();
        if (_creation) Text(_summary, T(_replacement ? "Нов нацрт од одобрена основа" : "Нов плаќач"), "PayerNewState");
        else if (Item is JObject item)
            Text(_summary, "#" + item.Value<long>("id") + " · " + State(item.Value<string>("state")) + " · " + T("Ревизија") + " " + item.Value<int>("revision"), "PayerItemState");
        if (_dirty && !_creation) Text(_summary, T("Зачувајте го нацртот пред одобрување."));
        if (Item?["fields"] is JObject fields)
            Text(_summary, T("Евидентирано дете") + ": " + fields.Value<string>("childName") + " · " + T("Ревизија") + " " + fields.Value<int>("childRevision"));
        if (Parent is JObject parent)
        {
            var previous = (JObject)parent["fields"]!;
            Text(_summary, T("Претходна основа") + ": #" + parent.Value<long>("id") + " · " + previous.Value<string>("validFrom") + " – " + previous.Value<string>("validUntil"));
            // The cutoff appears only when the new start is after the parent's start. The parent
            // then ends the day before, but never later than its own end. For example, a new start
            // on day 20 gives day 19, unless the parent already ends on day 15.
            if (AlmanacValues.TryWireDate(AlmanacValues.WireDate(_from.Date), out DateOnly from) && AlmanacValues.TryWireDate(previous.Value<string>("validFrom"), out DateOnly previousFrom) && from > previousFrom)
            {
                var cutoff = from.AddDays(-1);
                var until = DateOnly.ParseExact(previous.Value<string>("validUntil")!, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None);
                Text(_summary, T("По одобрување, претходната важност завршува на") + " " + AlmanacValues.WireDate(cutoff < until ? cutoff : until), "PayerParentCutoff");
            }
            Text(_summary, T("Новата основа не менува претходни финансиски документи."));
        }
    }
    /// <summary>
    /// In the form, refresh reloads the record or the new-draft options, and unsaved edits are
    /// lost.
    /// </summary>
    private Task Refresh() => _mode == "list" ? List(_state) : !_creation ? Open(_currentId) : New(_replacement ? _currentId : 0);
    private async Task Save(string command)
    {
        // The checks repeat Enable's conditions, because the state may change between enabling a
        // button and running its click.
        if (_preview == null || !_fresh || !_writeAllowed || WriteRecovery.PendingId(_scope) != null || string.IsNullOrWhiteSpace(_reason.Text))
            throw new AlmanacValueException(false);
        if ((command is "approve" or "withdraw") && (_dirty || _confirm.IsChecked != true || _creation))
            throw new AlmanacValueException(false);
        // Missing server permission raises DesktopAccessException, which is kept apart from
        // invalid input.
        if ((command == "approve" && !_preview.Value<bool>("canApproveItem")) || (command == "withdraw" && !_preview.Value<bool>("canWithdraw")) ||
            ((command is "create" or "update") && !Editable))
            throw new DesktopAccessException();
        var fields = (command is "create" or "update") ? ReadFields() : null;
        // The full preview is passed along with the command, so the service works from the version
        // the user reviewed.
        var result = await _service.SaveAsync(_preview, command, fields, _reason.Text.Trim(), _replacement);
        if (_closed) return;
        // Reopening reloads the saved item and rebuilds the summary, so the commit note is added
        // afterwards or it would be cleared.
        await Open(result["item"]!.Value<long>("id"));
        Text(_summary, T("Плаќачот е зачуван") + " · #" + result.Value<long>("eventId"), "PayerCommitted-" + result.Value<long>("eventId"));
    }
    private async Task History(long before = 0)
    {
        var page = await _service.HistoryAsync(_currentId, before);
        if (_closed) return;
        // History uses the rows panel but leaves _mode as form, so the filter stays disabled and
        // Back returns to the list.
        _rows.Children.Clear(); _rows.Visibility = Visibility.Visible; _form.Visibility = Visibility.Collapsed;
        foreach (var entry in ((JArray)page["items"]!).OfType<JObject>())
        {
            var snapshot = (JObject)entry["snapshot"]!; var fields = (JObject)snapshot["fields"]!;
            Text(_rows, "#" + entry.Value<long>("id") + " · " + State(snapshot.Value<string>("state")) + " · " + T("Ревизија") + " " + snapshot.Value<int>("revision") + " · " + entry.Value<string>("createdAtUtc"), "PayerHistoryEvent-" + entry.Value<long>("id"));
            Text(_rows, fields.Value<string>("name") + " · " + fields.Value<string>("childName") + " · " + fields.Value<string>("validFrom") + " – " + fields.Value<string>("validUntil"));
            Text(_rows, T("Референца на основата за плаќање") + ": " + fields.Value<string>("basisReference"));
            Text(_rows, T("Причина") + ": " + entry.Value<string>("reason"));
        }
        if (page.Value<bool>("hasMore"))
        {
            var next = new Button();
            // Each history page replaces the previous one, paged by the server's nextBeforeId
            // cursor.
            Wire(next, "Следна", "PayerHistoryNext", () => History(page.Value<long>("nextBeforeId")));
            _rows.Children.Add(next);
        }
    }
    private async Task Status()
    {
        var pendingId = WriteRecovery.PendingId(_scope);
        if (pendingId == null) return;
        var status = await _service.StatusAsync(pendingId);
        if (_closed) return;
        // The record opens only when the server reports completion and the pending id has also
        // been cleared. Any other result counts as uncertain.
        if (status.Value<string>("status") == "completed" && WriteRecovery.PendingId(_scope) == null)
        {
            await Open(status["receipt"]!["item"]!.Value<long>("id"));
            Text(_summary, T("Плаќачот е зачуван"), "PayerRecovered");
        }
        else
        {
            // An uncertain outcome marks the data stale and warns against sending another request,
            // so no duplicate write is made.
            _fresh = false;
            _error.Message = T("Исходот е неизвесен. Не испраќај ново барање.");
            _error.Severity = InfoBarSeverity.Warning; _error.IsOpen = true;
        }
    }
}
