/*
 * Lists, opens and creates finance records in the dialog, and decides which of its controls are
 * usable. Async work goes through Run, which sets _busy, calls Enable before and after, and on
 * failure marks the view stale and shows a localized error. List fills one page of record cards;
 * each card's button calls Open. Open and New load the data they need, then hand the record input,
 * or null, to Render. Invalidate sets _closed, and the async methods check that flag after
 * awaiting so late results never touch a closed dialog.
 */
using System.Globalization;
using Microsoft.UI;
using System.Net.Http;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.ApplicationModel.DataTransfer;
using Windows.Storage.Pickers;

namespace Almanac;

internal sealed partial class CenterFinanceDialog
{
    /// <summary>
    /// Rebuilds every control's enabled and visible state from the shared flags. Nothing can be
    /// edited while the dialog is busy, closed, stale or write-restricted, or while a recovery
    /// write is pending for the scope.
    /// </summary>
    private void Enable()
    {
        bool recovery = WriteRecovery.PendingId(_scope) is not null;
        bool editable = !_busy && !_closed && !recovery && _fresh && _writeAllowed;
        JObject? draft = null;
        // ReadFields may throw on bad input; the error is swallowed so draft stays null, which
        // turns off both preview and save.
        try { if (_mode == "form") draft = ReadFields(); } catch { }
        // New records (_id 0) and the procedure commands are always editable when the dialog
        // allows it; existing records also need the server view's canEdit flag.
        bool canEdit = editable && (_id == 0 || _command is "allocate" or "reverse" or "refund" or "match" or "unmatch" or "recover_refund" || (bool?)_view?["canEdit"] == true);
        foreach (Control field in _fields.Values) if (field is TextBox text) text.IsReadOnly = !canEdit; else field.IsEnabled = canEdit;
        foreach (Part part in _parts) { part.Amount.IsReadOnly = !canEdit; part.Date.IsEnabled = canEdit; }
        _chargesHost.IsHitTestVisible = canEdit; foreach (CheckBox box in _chargesHost.Children.OfType<CheckBox>()) box.IsEnabled = canEdit;
        _previewButton.IsEnabled = canEdit && draft is not null;
        _save.Content = T(_command is "allocate" or "reverse" or "refund" or "match" or "unmatch" or "recover_refund" ? "Потврди финансиска постапка" : "Зачувај финансиски нацрт");
        bool destructive = _confirm.IsChecked == true && !string.IsNullOrWhiteSpace(_reason.Text);
        // Save needs a staged preview whose field snapshot deeply equals the current draft, so any
        // edit after previewing disables save until a new preview is made. A reason is always
        // required, and procedure commands also need the confirmation box checked.
        _save.IsEnabled = editable && ((_staged && _preview is not null && _pendingFields is not null && draft is not null && JToken.DeepEquals(draft, _pendingFields) && !string.IsNullOrWhiteSpace(_reason.Text) && (_command is "create" or "update" || destructive)));
        // Record actions are only offered for a saved record being updated in form mode that also
        // passes the Clean check.
        bool clean = editable && _mode == "form" && _id > 0 && _command == "update" && Clean;
        _issue.Content = T(_entity is "tax_profile" or "concession" or "staff_rate" or "billing_policy" or "bank_statement" or "package" or "usage" ? "Одобри поставеност" : "Издај / евидентирај");
        // Issue and withdraw also require the confirmation box and a reason; the other actions
        // depend only on the server flags.
        _issue.IsEnabled = (clean && _view?.Value<bool?>("canIssue") == true) && destructive;
        _withdraw.IsEnabled = clean && _view?.Value<bool?>("canWithdraw") == true && destructive;
        _allocate.IsEnabled = clean && _view?.Value<bool?>("canAllocate") == true;
        _reverse.IsEnabled = clean && _view?.Value<bool?>("canReverse") == true;
        _refund.IsEnabled = clean && _view?.Value<bool?>("canRefund") == true;
        _match.IsEnabled = clean && _view?.Value<bool?>("canMatch") == true;
        // Unmatch also needs at least one entry in the view's matches array.
        _unmatch.IsEnabled = clean && _view?.Value<bool?>("canUnmatch") == true && _view?["matches"] is JArray matches && matches.Count > 0;
        _recover.Visibility = _entity == "refund" && _view is not null && AlmanacContract.Supports(_view, "centerRefundRecoveryVersion") ? Visibility.Visible : Visibility.Collapsed;
        _recover.IsEnabled = clean && _view?.Value<bool?>("canRecoverRefund") == true;
        _history.IsEnabled = !_busy && _id > 0;
        _print.Content = T(_entity == "credit_note" ? "Печати кредитен документ" : "Печати фактура");
        // Printing is limited to issued invoices or credit notes, for roles allowed to export
        // financial data; in print mode a printer must also be selected.
        _print.IsEnabled = !_busy && _fresh && Item?.Value<string>("entity") is "invoice" or "credit_note" && Item.Value<string>("state") == "issued" && SensitiveDataAccess.Allows(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Export) && (_mode != "print" || _printer?.SelectedItem is string);
        _confirm.IsEnabled = !_busy && !recovery && _fresh;
        _reason.IsReadOnly = _busy;
        _new.IsEnabled = !_busy && !recovery && _writeAllowed && _entity != "refund";
        _back.IsEnabled = !_busy;
        _refresh.IsEnabled = !_busy;
        _kind.IsEnabled = !_busy && _mode == "list";
        _status.Visibility = recovery ? Visibility.Visible : Visibility.Collapsed;
        _status.IsEnabled = !_busy && recovery;
        _export.Visibility = _exportAvailable && ExportAllowed ? Visibility.Visible : Visibility.Collapsed;
        _export.IsEnabled = !_busy && !recovery && _exportAvailable && ExportAllowed;
        EnableManagementReport();
    }

    private async Task Run(Func<Task> work)
    {
        // A call made while busy or closed is dropped, not queued.
        if (_busy || _closed) return;
        _busy = true; _error.IsOpen = false; Enable();
        try { await work(); }
        catch (Exception ex)
        {
            // After a failure the data is treated as stale and the staged preview is discarded, so
            // editing and saving stay off until a reload.
            _fresh = false; _staged = false;
            DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, ex);
            _error.Message = PortalErrorLocalization.Message(ex, _language); _error.Severity = InfoBarSeverity.Error; _error.IsOpen = true;
        }
        finally { _busy = false; Enable(); }
    }

    internal void Invalidate()
    {
        _closed = true;
        _service.Invalidate();
        _locationService?.Invalidate();
        _view = null; _preview = null; _options = null; _managementResult = null;
        _managementRows.Children.Clear();
    }

    private async Task List(string entity, long before = 0)
    {
        JObject result = await _service.PageAsync(entity, "all", before);
        // The dialog may have closed while the page was loading.
        if (_closed) return;
        _businessDay = result.Value<string>("businessDate")!;
        _entity = entity; _mode = "list"; _id = 0; _view = null; _preview = null; _fresh = true; _staged = false; _rows.Children.Clear(); _form.Visibility = Visibility.Collapsed; _rows.Visibility = Visibility.Visible;
        // Single throws if the entity tag matches no kind item, or more than one.
        _loading = true; try { _kind.SelectedItem = _kind.Items.OfType<ComboBoxItem>().Single(x => x.Tag?.ToString() == entity); } finally { _loading = false; if (_mode == "form") { _uiBaseline = FormFingerprint(true); _fieldBaseline = FormFingerprint(false); } }
        foreach (JObject item in ((JArray)result["items"]!).OfType<JObject>())
        {
            StackPanel card = new() { Spacing = 6 };
            string label = RecordValue(item);
            // A record without a number is shown by id, so id 42 in state issued reads "#42 · "
            // followed by the localized state.
            Text(card, (item.Value<string>("number") is { Length: > 0 } number ? number : "#" + item.Value<long>("id")) + " · " + State(item.Value<string>("state")) + (label.Length == 0 ? "" : " · " + label), "FinanceRow-" + item.Value<long>("id"));
            string? balance = RecordBalance(item);
            if (balance is not null) Text(card, balance, null);
            Button open = new(); Wire(open, "Прегледај финансиски запис", "FinanceOpen-" + item.Value<long>("id"), () => Open(item.Value<long>("id"))); card.Children.Add(open); _rows.Children.Add(new Border { Child = card, Padding = new Thickness(12) });
        }
        if (result.Value<bool>("hasMore"))
        {
            // Paging is cursor-based: the next page passes nextBeforeId as before, and the first
            // page uses 0.
            Button next = new(); Wire(next, "Следна", "FinanceNext", () => List(entity, result.Value<long>("nextBeforeId"))); _rows.Children.Add(next);
        }
        Text(_rows, T("Вчитани финансиски записи") + ": " + ((JArray)result["items"]!).Count, "FinanceListLoaded");
    }
    /// <summary>
    /// Parses an invariant-culture amount and formats it with two decimals in the UI culture, so
    /// "1234.5" can appear as "1234,50 MKD".
    /// </summary>
    private string Display(string value) => decimal.Parse(value, CultureInfo.InvariantCulture).ToString("0.00", AlmanacValues.Culture(_language)) + " MKD";

    private async Task New()
    {
        _options = await _service.OptionsAsync(); if (_closed) return;
        _id = 0; _view = null; _command = "create"; Render(null);
    }

    private async Task Open(long id)
    {
        // The record and the options are fetched one after the other; if either call fails, the
        // exception reaches Run.
        JObject result = await _service.GetAsync(id);
        JObject options = await _service.OptionsAsync(); if (_closed) return;
        _view = result; _options = options; _id = id; _entity = result["item"]!.Value<string>("entity")!; _command = "update";
        Render((JObject)result["item"]!["payload"]!["input"]!);
    }

    private void ResetFields()
    {
        // Clears every piece of per-form state so nothing from the previous record leaks into
        // Render.
        _uiBaseline = null; _fieldBaseline = null; _fields.Clear(); _parts.Clear();
        _invoiceCharges.Clear(); _usageIds.Clear(); _fieldsHost.Children.Clear();
        _fieldsHost.Visibility = Visibility.Visible; _printer = null; _partManual = false;
        _allocationIds.Clear(); _partsHost.Children.Clear(); _chargesHost.Children.Clear(); _baseline = null; _preview = null; _pendingFields = null;
        _staged = false;
        _mode = "form"; _fresh = true;
        _form.Visibility = Visibility.Visible; _rows.Visibility = Visibility.Collapsed; _reason.Text = ""; _confirm.IsChecked = false;
    }

    /// <summary>
    /// Uses the invariant id string as the key and builds the label as name · child name · #id; it
    /// throws if the options are not loaded.
    /// </summary>
    private IEnumerable<(string Id, string Label)> Payers() => ((JArray)_options!["payers"]!).OfType<JObject>().Select(p => (p.Value<long>("id").ToString(CultureInfo.InvariantCulture), p.Value<string>("name") + " · " + p.Value<string>("childName") + " · #" + p.Value<long>("id")));
}
