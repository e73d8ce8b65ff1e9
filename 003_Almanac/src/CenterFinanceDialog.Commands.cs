/*
 * Turns the finance dialog's form into command payloads and runs the preview, save,
 * direct-command, history, status-check and print steps against `_service`. `ReadFields` builds
 * the input object for the current entity or command. `Preview` stages that object with the
 * server's proposal, and `Save` sends it only while the form still yields the same object. The
 * steps share dialog state: `_command`, `_preview`, `_pendingFields`, `_staged`, `_editEpoch` and
 * `_closed`. Each awaited step checks `_closed` before touching the UI again, except `Save`,
 * `Direct` and `Status`.
 */
using System;
using System.Linq;
using System.Drawing.Printing;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

internal sealed partial class CenterFinanceDialog
{
    /// <summary>
    /// Builds the input object for the current entity or command and ends with
    /// `CenterFinanceContract.InputFields`, either at the last line or inside the specialised
    /// readers' early returns.
    /// </summary>
    private JObject ReadFields()
    {
        // Updating a non-draft item ignores the form and resends the item's stored input. The
        // `Item is not null` test is needed because the `?.` comparison is also true when `Item`
        // is null.
        if (_command == "update" && Item?.Value<string>("state") != "draft" && Item is not null)
        {
            return CenterFinanceContract.InputFields(_entity, Item!["payload"]!["input"] as JObject);
        }
        // For a draft whose sources are invalid, an untouched form resends the stored input. The
        // form counts as untouched when `FormFingerprint(false)` still equals the baseline taken
        // when the form was built.
        if (_command == "update" && Item?.Value<string>("state") == "draft"
            && _view?.Value<bool>("sourceValid") == false && _fieldBaseline is not null
            && FormFingerprint(false) == _fieldBaseline)
        {
            return CenterFinanceContract.InputFields(_entity, Item!["payload"]!["input"] as JObject);
        }
        // These commands replace the entity as the dispatch key; for example, `_command`
        // "allocate" reads the allocation fields whatever `_entity` is. The checks below run in
        // order, so the first match decides the reader.
        var entity = _command is "allocate" or "reverse" or "refund" or "match" or "unmatch" or "recover_refund"
            ? _command : _entity;
        var fields = new JObject();
        if (CenterFinanceContract.StaffEntity(entity)) return ReadStaffFinance();
        if (entity == "contract_closure") return ReadContractClosure();
        if (entity == "package_closure") return ReadPackageClosure();
        if (entity == "recover_refund") return ReadRecoveryFields();
        if (entity == "refund_correction") return ReadRefundCorrection();
        if (entity == "credit_note") return ReadCredit();
        if (entity is "bank_statement" or "match" or "unmatch" or "recover_refund") return ReadBank();
        if (BillingEntity(entity)) return ReadBillingFields();
        switch (entity)
        {
            case "charge":
                // `Single` throws unless exactly one contract option has the chosen `contractId`;
                // the enrollment comes from that option, not from a form field.
                var contract = _options["contracts"]!.OfType<JObject>().Single(c => c.Value<long>("id") == Number("contractId", false));
                foreach (var name in new[] { "payerId", "contractId", "priceId", "quantity" })
                    fields[name] = Number(name, false);
                fields["concessionId"] = Number("concessionId", true);
                fields["enrollmentId"] = contract["enrollmentId"]!.DeepClone();
                foreach (var name in new[] { "serviceFrom", "serviceUntil", "dueDate", "billingKey" })
                    fields[name] = Value(name);
                // One entry per installment row: the picker's date without its time part,
                // converted by `WireDate`, and the amount text parsed by `Amount` with `true`.
                fields["installments"] = new JArray(_parts.Select(p => new JObject
                {
                    ["dueDate"] = AlmanacValues.WireDate(p.Date.Date),
                    ["amount"] = CenterFinanceContract.Amount(p.Amount.Text, true)
                }));
                // `usageIds` is left out entirely when no usages are selected, rather than sent as
                // an empty array.
                if (_usageIds.Count > 0) fields["usageIds"] = new JArray(_usageIds);
                break;
            case "payment":
            case "refund":
                // Payment and refund share this layout, but only a payment carries a payer.
                if (entity == "payment") fields["payerId"] = Number("payerId", false);
                fields["date"] = Value("date");
                fields["amount"] = CenterFinanceContract.Amount(Value("amount"), false);
                foreach (var name in new[] { "method", "bankAccount", "reference" })
                    fields[name] = Value(name);
                break;
            case "invoice":
                fields["taxProfileId"] = Number("taxProfileId", false);
                fields["dueDate"] = Value("dueDate");
                fields["chargeIds"] = new JArray(_invoiceCharges);
                break;
            case "concession":
                foreach (var name in new[] { "code", "category", "calculation", "validFrom", "validUntil", "basisReference" })
                    fields[name] = Value(name);
                fields["basisSha256"] = Value("basisSha256").ToUpperInvariant();
                foreach (var name in new[] { "payerId", "programId" })
                    fields[name] = Number(name, false);
                // The rate text goes through `Amount` and then `Money`, both with `true`, before
                // it is stored as `rateBps`.
                fields["rateBps"] = CenterFinanceContract.Money(CenterFinanceContract.Amount(Value("rateBps"), true), true);
                fields["amount"] = CenterFinanceContract.Amount(Value("amount"), true);
                break;
            case "tax_profile":
                foreach (var name in new[] { "issuerName", "issuerAddress", "registration", "taxNumber", "bankAccount", "mode", "basisReference", "basisSha256" })
                    fields[name] = Value(name);
                // Overwrites the raw `basisSha256` copied by the loop above with its upper-case
                // form.
                fields["basisSha256"] = Value("basisSha256").ToUpperInvariant();
                var rate = CenterFinanceContract.Amount(Value("rateBps"), true);
                fields["rateBps"] = CenterFinanceContract.Money(rate, true);
                fields["priceBasis"] = "gross";
                break;
            case "allocate":
                var id = Number("chargeId", false);
                // Finds the charge item whose `Tag` holds the same invariant-culture id text, and
                // reads the charge JObject stored in its `DataContext` by `LoadAllocationCharges`.
                // That charge's revision is sent as the expected revision.
                var selected = (JObject)((ComboBox)_fields["chargeId"]).Items.OfType<ComboBoxItem>()
                    .Single(c => c.Tag?.ToString() == id.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    .DataContext;
                fields["chargeId"] = id;
                fields["expectedChargeRevision"] = selected.Value<int>("revision");
                fields["amount"] = CenterFinanceContract.Amount(Value("amount"), false);
                break;
            case "reverse":
                fields["allocationId"] = Number("allocationId", false);
                break;
        }
        // An entity not matched above reaches this line with an empty object.
        return CenterFinanceContract.InputFields(entity, fields);
    }

    private async Task CommandForm(string command)
    {
        // Commands apply only to a saved item (`_id` of 1 or more) whose view is loaded.
        if (_id < 1 || _view is null) throw new AlmanacValueException(false);
        _command = command;
        // `_loading` stays true while the fields are rebuilt, and the finally block clears it even
        // when loading charges fails.
        _loading = true;
        try
        {
            ResetFields();
            if (command == "recover_refund") RecoveryFields();
            else if (command == "refund") PaymentFields(null);
            else if (command == "reverse")
                Choice("allocationId", "Активна распределба", ((JArray)_view["allocations"]!).OfType<JObject>().Where(a => a.Value<bool>("active"))
                    .Select(a => (a.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture), "#" + a.Value<long>("id") + " · " + Display(a.Value<string>("amount")))), "");
            else
            {
                // Any other command gets an empty charge picker, which `LoadAllocationCharges`
                // fills, plus an amount field.
                var combo = Choice("chargeId", "Задолжување", Array.Empty<(string Tag, string Text)>(), "");
                await LoadAllocationCharges(combo);
                Field("amount", "Износ (ден.)", 12, "");
            }
            Summary();
        }
        finally
        {
            _loading = false;
            if (_mode == "form")
            {
                // Records the baselines only in form mode; `ReadFields` compares `_fieldBaseline`
                // with the current fingerprint.
                _uiBaseline = FormFingerprint(true);
                _fieldBaseline = FormFingerprint(false);
            }
        }
    }

    private async Task LoadAllocationCharges(ComboBox combo, long before = 0)
    {
        // `before` of 0 requests the first page of issued charges; later pages pass the previous
        // page's `nextBeforeId`.
        var page = await _service.PageAsync("charge", "issued", before);
        if (_closed) return;
        // Keeps only charges for the same payer as the open item that still have an outstanding
        // amount above zero.
        foreach (var item in ((JArray)page["items"]!).OfType<JObject>().Where(p =>
            p["payload"]!["input"]!.Value<long>("payerId") == Item!["payload"]!["input"]!.Value<long>("payerId")
            && CenterFinanceContract.Money(p["balance"]!.Value<string>("outstanding"), true) > 0))
        {
            // `HashSet.Add` returns false for an id already added, so a charge seen on an earlier
            // page is not listed twice.
            if (!_allocationIds.Add(item.Value<long>("id"))) continue;
            combo.Items.Add(new ComboBoxItem
            {
                Tag = item.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),
                Content = item.Value<string>("number") + " · " + Display(item["balance"]!.Value<string>("outstanding")),
                DataContext = item
            });
        }
        if (page.Value<bool>("hasMore"))
        {
            // Each page that reports more adds its own "next" button to `_fieldsHost`; that button
            // loads into the same picker.
            var more = new Button();
            Wire(more, "Следна", "FinanceNextAllocationCharges", () => LoadAllocationCharges(combo, page.Value<long>("nextBeforeId")));
            _fieldsHost.Children.Add(more);
        }
    }

    private void DiscountSummary(JObject payload)
    {
        // Shows nothing without a gross base; a missing discount is displayed as 0.00.
        if (string.IsNullOrEmpty(payload.Value<string>("grossBase"))) return;
        Text(_summary, T("Пред намалување") + ": " + Display(payload.Value<string>("grossBase"))
            + " · " + T("Намалување") + ": " + Display(payload.Value<string>("discount") ?? "0.00"));
    }

    private void Summary()
    {
        // Rebuilds the summary from scratch: item header and balances first, then the staged
        // preview's proposal, if any.
        _summary.Children.Clear();
        if (Item is not null)
        {
            // Falls back to "#id" when the item has no number yet.
            Text(_summary, (string.IsNullOrEmpty(Item.Value<string>("number")) ? "#" + Item.Value<long>("id") : Item.Value<string>("number")) + " · "
                + State(Item.Value<string>("state")) + " · " + T("Ревизија") + " " + Item.Value<int>("revision"), "FinanceItemState");
            if (HasMoneyTotal(_entity)) Text(_summary, T("Вкупно") + ": " + Display(Item["payload"]!.Value<string>("amount")));
            StaffFinanceSummary(Item["payload"]! as JObject, _view?["balance"] as JObject);
            ContractClosureSummary(Item["payload"]! as JObject);
            PackageClosureSummary(Item["payload"]! as JObject);
            RecoverySummary(Item, _view?["balance"] as JObject);
            BankSummary(Item["payload"]! as JObject, _view?["balance"] as JObject);
            BillingSummary(Item["payload"]! as JObject, _view?["balance"] as JObject);
            DiscountSummary(Item["payload"]! as JObject);
            // The credited line appears only when the credited balance is above zero; a missing
            // value counts as 0.00.
            if (_view?["balance"] is JObject b && CenterFinanceContract.Money(b.Value<string>("credited") ?? "0.00", true) > 0)
                Text(_summary, T("Кредитирано") + ": "
                    + Display(b.Value<string>("credited")));
            // Payments show the available balance, while charges and invoices show the outstanding
            // balance.
            if (_entity is "charge" or "invoice" or "payment" && _view?["balance"] is JObject finance)
                Text(_summary, T("Распределено") + ": " + Display(finance.Value<string>("allocated")) + " · "
                    + T("Салдо") + ": " + Display(finance.Value<string>(_entity == "payment" ? "available" : "outstanding")));
            if (_view?.Value<bool>("sourceMatches") == false && Item.Value<string>("state") == "draft")
                Text(_summary, T("Изворите се променети. Прегледајте и зачувајте нов нацрт пред издавање."));
        }
        else Text(_summary, T("Нов финансиски нацрт"), "FinanceNewState");
        // Proposal sections get a null balance because a preview has no posted balance.
        if (_preview?["proposal"] is JObject proposal)
        {
            if (HasMoneyTotal(_entity) && !string.IsNullOrEmpty(proposal.Value<string>("amount")))
                Text(_summary, T("Пресметан износ") + ": " + Display(proposal.Value<string>("amount")), "FinancePreviewAmount");
            StaffFinanceSummary(proposal, null);
            ContractClosureSummary(proposal);
            PackageClosureSummary(proposal);
            DiscountSummary(proposal);
            BankSummary(proposal, null);
            BillingSummary(proposal, null);
            if (!string.IsNullOrEmpty(proposal.Value<string>("net")))
                Text(_summary, T("Нето") + ": " + Display(proposal.Value<string>("net")) + " · "
                    + T("Данок") + ": " + Display(proposal.Value<string>("tax")));
            Text(_summary, T("Пресметката е за преглед. Зачувувањето е одделна постапка."), "FinancePreviewReady");
        }
    }
    private async Task Preview()
    {
        var fields = ReadFields();
        // The epoch is captured before the await; if editing changed it meanwhile, the stale
        // result is dropped instead of being staged.
        var epoch = _editEpoch;
        var result = await _service.PreviewAsync(_entity, _command, fields, _id);
        if (_closed || epoch != _editEpoch) return;
        _preview = result;
        // Stages the exact fields that were previewed so `Save` can detect any later edit.
        _pendingFields = fields;
        _staged = true;
        _fresh = true;
        // Clears the confirmation so the user must confirm again against the new preview.
        _confirm.IsChecked = false;
        Summary();
    }
    private async Task Save()
    {
        // Saving needs a staged preview and fields deep-equal to what the form yields now. Any
        // edit after the preview throws here and forces a new preview.
        if (!_staged || _preview is null || _pendingFields is null || !JToken.DeepEquals(_pendingFields, ReadFields()))
            throw new AlmanacValueException(false);
        var result = await _service.SaveAsync(_preview, _entity, _command, _pendingFields, _reason.Text.Trim(), _confirm.IsChecked == true);
        // Reopens the saved record by the id the server returns, then adds the commit line to the
        // reopened summary.
        await Open(result["item"]!.Value<long>("id"));
        Text(_summary, T("Финансискиот запис е зачуван") + " · #" + result.Value<long>("eventId"),
            "FinanceCommitted-" + result.Value<long>("eventId"));
        // For a refund recovery, the first effect's item is the new payment whose number is shown.
        if (result.Value<string>("command") == "recover_refund")
            Text(_summary, T("Нова уплата") + ": " + result["effects"]![0]!["item"]!.Value<string>("number"));
    }

    private async Task Direct(string command)
    {
        // Direct commands send no fields and pass the loaded view in the preview position. They
        // need a clean form and a ticked confirmation.
        if (_view is null || !Clean || _confirm.IsChecked != true) throw new AlmanacValueException(false);
        var result = await _service.SaveAsync(_view, _entity, command, null, _reason.Text.Trim(), true);
        await Open(result["item"]!.Value<long>("id"));
        Text(_summary, T("Финансискиот запис е зачуван") + " · #" + result.Value<long>("eventId"),
            "FinanceCommitted-" + result.Value<long>("eventId"));
    }
    /// <summary>
    /// Reloads whatever the current mode shows; outside report and list modes, a saved id reopens
    /// the item and otherwise a new draft starts.
    /// </summary>
    private Task Refresh() => _mode switch
    {
        "management_report" => ManagementReport(),
        "list" => List(_entity),
        _ => _id > 0 ? Open(_id) : New()
    };

    private async Task History(long before = 0)
    {
        var result = await _service.HistoryAsync(_id, before);
        if (_closed) return;
        // Switches the dialog to history mode: fields are hidden and rows are shown. Each call
        // clears the rows, so the next page replaces the current one.
        _mode = "history";
        _fieldsHost.Visibility = Visibility.Collapsed;
        _rows.Visibility = Visibility.Visible;
        _rows.Children.Clear();
        foreach (var item in ((JArray)result["items"]!).OfType<JObject>())
        {
            Text(_rows, "#" + item.Value<long>("id") + " · " + CommandTitle(item.Value<string>("command")) + " · "
                + State(item["snapshot"]!.Value<string>("state")) + " · " + T("Ревизија") + " "
                + item.Value<int>("revision") + " · " + item.Value<string>("createdAtUtc"),
                "FinanceHistoryEvent-" + item.Value<long>("id"));
            Text(_rows, T("Причина") + ": " + item.Value<string>("reason"));
            // The amount line appears only for events whose details carry an amount.
            if (item["details"] is JObject detail && !string.IsNullOrEmpty(detail.Value<string>("amount")))
                Text(_rows, T("Износ (ден.)") + ": " + Display(detail.Value<string>("amount")));
        }
        if (result.Value<bool>("hasMore"))
        {
            var more = new Button();
            Wire(more, "Следна", "FinanceHistoryNext", () => History(result.Value<long>("nextBeforeId")));
            _rows.Children.Add(more);
        }
    }

    private async Task Status()
    {
        // Checks only when a write for this scope is recorded as pending.
        var id = WriteRecovery.PendingId(_scope);
        if (id is null) return;
        var result = await _service.StatusAsync(id);
        // The receipt is opened only if the server reports completion and no pending id remains
        // afterwards. Any other outcome keeps the form stale and warns against sending a new
        // request.
        if (result.Value<string>("status") == "completed"
            && WriteRecovery.PendingId(_scope) is null)
            await Open(result["receipt"]!["item"]!.Value<long>("id"));
        else
        {
            _fresh = false;
            _error.Message = T("Исходот е неизвесен. Не испраќај ново барање.");
            _error.IsOpen = true;
        }
    }

    private async Task Print()
    {
        // The export permission is checked before the item is fetched.
        SensitiveDataAccess.Require(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Export);
        var result = await _service.GetAsync(_id);
        // Only issued invoices and credit notes, re-read from the server, can be printed.
        if (_closed || result["item"]!.Value<string>("entity") is not ("invoice" or "credit_note")
            || result["item"]!.Value<string>("state") != "issued")
            throw new DesktopAccessException();
        // The first call only builds the printer picker and returns; a later call with a chosen
        // printer sends the document.
        if (_printer is null)
        {
            _mode = "print";
            _fieldsHost.Visibility = Visibility.Visible;
            _fieldsHost.Children.Clear();
            _printer = new ComboBox { Header = T("Печатач"), MinWidth = 300 };
            foreach (string name in PrinterSettings.InstalledPrinters) _printer.Items.Add(name);
            Id(_printer, "FinancePrinter");
            // Changing the selection re-evaluates which actions are enabled.
            _printer.SelectionChanged += (_, _) => Enable();
            _fieldsHost.Children.Add(_printer);
            Text(_fieldsHost, T(_entity == "credit_note"
                ? "Изберете печатач и изречно потврдете печатење на кредитниот документ."
                : "Изберете печатач и изречно потврдете печатење на фактурата."));
            return;
        }
        // Printing without a selected printer throws.
        if (_printer.SelectedItem is not string printer) throw new AlmanacValueException(false);
        await DesktopDocumentPrint.PrintSnapshotAsync(CenterFinancePrint.Document((JObject)result["item"]!, _language), printer);
        Text(_summary, T(_entity == "credit_note"
            ? "Кредитниот документ е испратен кон избраниот печатач."
            : "Фактурата е испратена кон избраниот печатач."));
    }

    /// <summary>
    /// Export needs both an Owner or Direktor role and the financial export permission.
    /// </summary>
    private bool ExportAllowed => _navigation.School.Role is global::root.User_Role.Owner or global::root.User_Role.Direktor
        && SensitiveDataAccess.Allows(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Export);
}
