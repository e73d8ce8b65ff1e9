/*
 * Builds the finance dialog's form from a stored input object: saved non-draft records become
 * read-only text lines, while new records and drafts get editable controls chosen by the entity
 * kind. Render keeps _loading set while it fills controls, so installment text handlers do not
 * treat loaded values as user edits. Afterwards it captures _baseline from ReadFields and, in form
 * mode, two fingerprints for later change comparison. Charge forms keep installment rows in
 * _parts, and AutoPart fills a single untouched row from the chosen price, quantity and
 * concession. Invoice forms keep selected charge ids in _invoiceCharges, which saved input fills
 * and paged checkboxes from LoadInvoiceCharges toggle.
 */
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;

namespace Almanac;

internal sealed partial class CenterFinanceDialog
{
    private void Render(JObject input)
    {
        // Returns "" for a null input or a missing key, so new forms start from empty values
        // instead of nulls.
        string Committed(string key) => input?.Value<string>(key) ?? "";
        // The finally block clears this flag even when building a control throws, so later edits
        // are still detected.
        _loading = true;
        try
        {
            ResetFields();
            // A null input means a new record and falls through to the editable branches, as does
            // a draft; any other state shows text only.
            if (input != null && Item?.Value<string>("state") != "draft")
            {
                // An opened saved financial document remains immutable.
                _baseline = (JObject)input.DeepClone();
                Summary();
                var payload = (JObject)Item["payload"];
                if (payload["source"]?["payer"]?["fields"] is JObject payerFields)
                    Text(_fieldsHost, T("Плаќач") + ": " + payerFields.Value<string>("name") + " · "
                        + payerFields.Value<string>("childName"));
                if (_entity is "payment" or "refund")
                    Text(_fieldsHost, T("Банкарска / документна референца") + ": " + input.Value<string>("reference"));
                if (_entity == "charge")
                    Text(_fieldsHost, T("Договор") + ": " + (payload["source"]?["contract"]?.Value<string>("number") ?? "")
                        + " · " + input.Value<string>("serviceFrom") + " – " + input.Value<string>("serviceUntil"));
                // Any mode other than taxable or exempt, including a missing one, is shown with
                // the not-registered label.
                if (_entity == "tax_profile")
                    Text(_fieldsHost, T("Назив на издавач") + ": " + input.Value<string>("issuerName")
                        + " · " + T(input.Value<string>("mode") switch
                        {
                            "taxable" => "Оданочиво",
                            "exempt" => "Ослободено со основа",
                            _ => "Нерегистриран за ДДВ со основа"
                        }));
                if (_entity == "concession")
                {
                    Text(_fieldsHost, T("Код на поволност") + ": " + input.Value<string>("code"));
                    Text(_fieldsHost, T("Важи од") + ": " + input.Value<string>("validFrom")
                        + " · " + T("Важи до") + ": " + input.Value<string>("validUntil"));
                    Text(_fieldsHost, T("Основа за поволност") + ": " + input.Value<string>("basisReference"));
                    // rateBps holds basis points, so a stored 1250 is divided by 100 and shown as
                    // 12.50 in the UI culture.
                    Text(_fieldsHost, T("Намалување (%)") + ": " + (input.Value<long>("rateBps") / 100m)
                        .ToString("0.00", AlmanacValues.Culture(_language)) + " · "
                        + T("Фиксно намалување (ден.)") + ": " + Display(input.Value<string>("amount")));
                }
                RefundCorrectionReadOnly(payload, input);
                CreditReadOnly(payload, input);
                BankReadOnly(input);
                BillingReadOnly(payload, input);
                // Payload lines are listed after the entity-specific text for every read-only
                // entity that has a lines array.
                if (payload["lines"] is JArray lines)
                    foreach (var line in lines.OfType<JObject>())
                        Text(_fieldsHost, line.Value<string>("description") + " · " + Display(line.Value<string>("gross")));
                // Returning here skips the ReadFields baseline and the trailing Summary; the
                // finally block still resets _loading and takes the fingerprints.
                return;
            }
            // Staff entities are checked before the named kinds, so the staff test decides first
            // when both could match.
            if (CenterFinanceContract.StaffEntity(_entity))
                RenderStaffFinance(input);
            else if (_entity == "contract_closure")
                RenderContractClosure(input);
            else if (_entity == "package_closure")
                RenderPackageClosure(input);
            else if (_entity == "refund_correction")
                RenderRefundCorrection(input);
            else if (_entity == "credit_note")
                RenderCredit(input);
            else if (_entity == "bank_statement")
                RenderBank(input);
            else if (BillingEntity(_entity))
                RenderBilling(input);
            else if (_entity == "charge")
            {
                Choice("payerId", "Плаќач", Payers(), Committed("payerId"));
                Choice("contractId", "Договор", ((JArray)_options["contracts"]).OfType<JObject>()
                    .Select(c => (c.Value<long>("id").ToString(CultureInfo.InvariantCulture), c.Value<string>("number") + " · #" + c.Value<long>("enrollmentId"))),
                    Committed("contractId"));
                Choice("priceId", "Ценовник", ((JArray)_options["prices"]).OfType<JObject>()
                    .Select(p => (p.Value<long>("id").ToString(CultureInfo.InvariantCulture), p.Value<string>("number") + " · "
                        + Display(p["fields"].Value<string>("amount")))), Committed("priceId"));
                // The "0" option stands for no concession, and an empty committed value maps to
                // it; AutoPart applies a discount only for ids above zero.
                Choice("concessionId", "Одобрена поволност", new[] { ("0", T("Без поволност")) }.Concat(
                    ((JArray)_options["concessions"]).OfType<JObject>().Select(c => (c.Value<long>("id").ToString(CultureInfo.InvariantCulture),
                    c["input"].Value<string>("code") + " · " + c.Value<string>("number")))), Committed("concessionId") == "" ? "0" : Committed("concessionId"));
                // A new charge starts with quantity 1, so AutoPart can compute a total as soon as
                // a price is picked.
                Field("quantity", "Количина", 5, Committed("quantity") == "" ? "1" : Committed("quantity"));
                DateField("serviceFrom", "Услуга од", Committed("serviceFrom"));
                DateField("serviceUntil", "Услуга до", Committed("serviceUntil"));
                DateField("dueDate", "Рок на плаќање", Committed("dueDate"));
                Field("billingKey", "Деловен код на задолжување", 80, Committed("billingKey"));
                Text(_fieldsHost, T("Збирот на ратите мора да биде точниот договорен износ од избраниот ценовник и количина."));
                // The parts host goes in after the hint text, so installment rows appear beneath
                // it and above the add button.
                _fieldsHost.Children.Add(_partsHost);
                // Saved installments are restored and marked manual so AutoPart never overwrites
                // them; otherwise one zero row is added for AutoPart to fill.
                if (input?["installments"] is JArray installments)
                {
                    foreach (var installment in installments.OfType<JObject>())
                        AddPart(installment.Value<string>("dueDate"), installment.Value<string>("amount") ?? "0.00");
                    _partManual = true;
                }
                else
                    AddPart(null, "0.00");
                var add = new Button();
                // Each added row starts at 0.00, and once there are two or more rows AutoPart
                // stops filling amounts.
                Wire(add, "Додај рата", "FinanceAddPart", () => { AddPart(null, "0.00"); Changed(); return Task.CompletedTask; });
                _fieldsHost.Children.Add(add);
                RenderChargeUsages(input);
            }
            else if (_entity == "payment")
            {
                Choice("payerId", "Плаќач", Payers(), Committed("payerId"));
                PaymentFields(input);
            }
            else if (_entity == "concession")
            {
                Text(_fieldsHost, T("Поволноста бара изречна основа и директорско одобрување. Не се утврдува семеен или правен статус автоматски."));
                Field("code", "Код на поволност", 80, Committed("code"));
                Choice("payerId", "Плаќач", Payers(), Committed("payerId"));
                Choice("programId", "Програма", ((JArray)_options["programs"]).OfType<JObject>()
                    .Select(p => (p.Value<long>("id").ToString(CultureInfo.InvariantCulture), p.Value<string>("name"))), Committed("programId"));
                Choice("category", "Вид на поволност", new[] { ("family_discount", T("Семеен попуст")),
                    ("scholarship", T("Стипендија")), ("waiver", T("Целосно ослободување")) }, Committed("category"));
                Choice("calculation", "Начин на намалување", new[] { ("percent", T("Процент")),
                    ("fixed", T("Фиксен износ")), ("full", T("Целосно ослободување")) }, Committed("calculation"));
                // A new concession shows 0.00, while a stored rate goes from basis points to
                // percent, for example 500 becomes 5.00.
                Field("rateBps", "Намалување (%)", 6, input == null ? "0.00" : (input.Value<long>("rateBps") / 100m)
                    .ToString("0.00", AlmanacValues.Culture(_language)));
                Field("amount", "Фиксно намалување (ден.)", 12, input == null ? "0.00"
                    : decimal.Parse(Committed("amount"), CultureInfo.InvariantCulture).ToString("0.00", AlmanacValues.Culture(_language)));
                DateField("validFrom", "Важи од", Committed("validFrom"));
                DateField("validUntil", "Важи до", Committed("validUntil"));
                Field("basisReference", "Основа за поволност", 250, Committed("basisReference"));
                Field("basisSha256", "SHA-256 на евидентираната основа", 64, Committed("basisSha256"));
            }
            else if (_entity == "tax_profile")
            {
                Text(_fieldsHost, T("Внесете ја прегледаната поставеност на конкретниот издавач. Нема автоматски избрана даночна стапка или законска основа."));
                foreach (var field in new (string Name, string Label)[] {
                    ("issuerName", "Назив на издавач"), ("issuerAddress", "Адреса на издавач"),
                    ("registration", "Регистрациски број"), ("taxNumber", "Даночен број"),
                    ("bankAccount", "Банкарска сметка"), ("basisReference", "Референца на даночна основа"),
                    ("basisSha256", "SHA-256 на евидентираната основа") })
                    Field(field.Name, field.Label, field.Name == "basisSha256" ? 64 : field.Name is "issuerName" or "issuerAddress" or "basisReference" ? 250 : 80, Committed(field.Name));
                Choice("mode", "Даночна основа", new[] { ("taxable", T("Оданочиво")), ("exempt", T("Ослободено со основа")),
                    ("not_registered", T("Нерегистриран за ДДВ со основа")) }, Committed("mode"));
                // Unlike concessions, a new tax profile leaves the rate empty instead of showing
                // 0.00.
                Field("rateBps", "Даночна стапка (%)", 6, input == null ? ""
                    : (input.Value<int>("rateBps") / 100m).ToString("0.00", AlmanacValues.Culture(_language)));
                Text(_fieldsHost, T("Избраните цени се бруто износи. Фактурата не е фискална сметка."));
            }
            else if (_entity == "invoice")
            {
                Choice("taxProfileId", "Одобрена поставеност на издавач", ((JArray)_options["taxProfiles"]).OfType<JObject>()
                    .Select(p => (p.Value<long>("id").ToString(CultureInfo.InvariantCulture), p["input"].Value<string>("issuerName")
                        + " · " + p.Value<string>("number"))), Committed("taxProfileId"));
                DateField("dueDate", "Рок на плаќање", Committed("dueDate"));
                if (input?["chargeIds"] is JArray charges)
                    foreach (var value in charges)
                        _invoiceCharges.Add(value.Value<long>());
                _fieldsHost.Children.Add(_chargesHost);
                // Until charges are loaded, each saved id appears as a plain placeholder line; the
                // first page load clears these lines.
                foreach (var charge in _invoiceCharges.ToArray())
                    Text(_chargesHost, T("Задолжување") + " #" + charge);
                var load = new Button();
                Wire(load, "Избери издадени задолжувања", "FinanceLoadCharges", () => LoadInvoiceCharges());
                _fieldsHost.Children.Add(load);
            }
            else Text(_fieldsHost, T("Поврат се евидентира преку првичната уплата, со посебно одобрување."));
            // If reading the fields fails, the baseline falls back to the stored input fields, but
            // only when the view marks the source invalid; otherwise it stays null.
            try
            {
                _baseline = ReadFields();
            }
            catch
            {
                _baseline = _view?.Value<bool>("sourceValid") == false && input != null
                    ? CenterFinanceContract.InputFields(_entity, input) : null;
            }
            Summary();
        }
        finally
        {
            _loading = false;
            // Fingerprints are taken only in form mode and after _loading is cleared: one
            // including UI state and one covering field values only.
            if (_mode == "form")
            {
                _uiBaseline = FormFingerprint(true);
                _fieldBaseline = FormFingerprint(false);
            }
        }
    }

    /// <summary>
    /// Shared by the payment form; amount is reformatted from invariant text, while the other
    /// values are passed through as stored.
    /// </summary>
    private void PaymentFields(JObject input)
    {
        string V(string k) => input?.Value<string>(k) ?? "";
        DateField("date", "Датум на евиденција", V("date"));
        Field("amount", "Износ (ден.)", 12, input == null ? ""
            : decimal.Parse(V("amount"), CultureInfo.InvariantCulture).ToString("0.00", AlmanacValues.Culture(_language)));
        Choice("method", "Начин на евиденција", new[] { ("bank", T("Банкарска уплата")), ("cash", T("Готовина")) }, V("method"));
        Field("bankAccount", "Банкарска сметка", 80, V("bankAccount"));
        Field("reference", "Банкарска / документна референца", 120, V("reference"));
    }

    /// <summary>
    /// A missing or unparsable due date falls back to the options' business date, or to
    /// _businessDay when options lack one.
    /// </summary>
    private void AddPart(string date, string amount)
    {
        var picker = new CalendarDatePicker { Header = T("Рок на рата"), Date =
            AlmanacValues.PickerDate(date) ?? AlmanacValues.PickerDate(_options?.Value<string>("businessDate") ?? _businessDay) };
        ValueControls.Apply(picker, _language);
        // Amount text must be invariant decimal text, such as "0.00" or a stored installment
        // amount, because it is parsed before display.
        var value = new TextBox { Header = T("Износ на рата"), MaxLength = 12, Text = decimal.Parse(amount, CultureInfo.InvariantCulture)
            .ToString("0.00", AlmanacValues.Culture(_language)) };
        var part = new Part(picker, value);
        _parts.Add(part);
        var row = new StackPanel { Spacing = 6 };
        row.Children.Add(picker); row.Children.Add(value);
        var remove = new Button();
        // The automation id suffix is the row count right after adding, so the first row gets -1
        // and the third gets -3.
        Wire(remove, "Отстрани рата", "FinanceRemovePart-" + _parts.Count.ToString(),
            () => { _parts.Remove(part); _partsHost.Children.Remove(row); Changed(); return Task.CompletedTask; });
        row.Children.Add(remove);
        _partsHost.Children.Add(row);
        picker.DateChanged += (_, _) => Changed();
        // Typing outside loading and outside AutoPart's own write marks the installments manual,
        // which stops further automatic fills.
        value.TextChanged += (_, _) => { if (!_loading && !_calculating) _partManual = true; Changed(); };
    }

    /// <summary>
    /// Fills the single installment of a charge being created or updated with the net amount due,
    /// as long as the user has not edited amounts and options are loaded.
    /// </summary>
    private void AutoPart()
    {
        if (_entity != "charge" || _command is not ("create" or "update") || _parts.Count != 1 || _partManual || _options == null)
            return;
        try
        {
            // Any missing selection, failed parse, price or concession id not found exactly once,
            // or overflow ends in the empty catch and leaves the row unchanged.
            var id = Number("priceId", false);
            var qty = Number("quantity", false);
            // Money returns hundredths, as the later division by 100 shows: a 1500.00 price is
            // 150000, and with quantity 2 the total is 300000, displayed as 3000.00.
            var total = checked(CenterFinanceContract.Money(((JArray)_options["prices"]).OfType<JObject>().Single(p => p.Value<long>("id") == id)["fields"].Value<string>("amount"), true) * qty);
            // Quantities above 10000 or totals above 99,999,999,999 hundredths leave the row as it
            // is.
            if (qty > 10000 || total > 99_999_999_999L)
                return;
            var concessionId = Number("concessionId", true);
            if (concessionId > 0)
            {
                var concession = ((JArray)_options["concessions"]).OfType<JObject>().Single(c => c.Value<long>("id") == concessionId);
                // The concession's discount is computed on the full total and subtracted before
                // display.
                total -= CenterFinanceContract.ConcessionDiscount(total, (JObject)concession["input"]);
            }
            // _calculating keeps the TextChanged handler from flagging this automatic write as a
            // manual edit, and finally clears it again.
            _calculating = true; _parts[0].Amount.Text = (total / 100m).ToString("0.00", AlmanacValues.Culture(_language));
            // The installment date follows the charge's due-date picker, so a single installment
            // always shares the charge deadline.
            _parts[0].Date.Date = ((CalendarDatePicker)_fields["dueDate"]).Date;
        }
        catch { }
        finally { _calculating = false; }
    }

    /// <summary>
    /// Loads one page of issued charges; before = 0 requests the first page and replaces the host's
    /// contents, while later calls append.
    /// </summary>
    private async Task LoadInvoiceCharges(long before = 0)
    {
        var page = await _service.PageAsync("charge", "issued", before);
        // If the dialog closed while awaiting, the page is dropped so no controls are added to a
        // closed form.
        if (_closed) return;
        if (before == 0) _chargesHost.Children.Clear();
        foreach (var charge in ((JArray)page["items"]).OfType<JObject>())
        {
            var id = charge.Value<long>("id");
            var row = new CheckBox { Content = charge.Value<string>("number") + " · " + Display(charge["payload"].Value<string>("amount")),
                IsChecked = _invoiceCharges.Contains(id) };
            Id(row, "FinanceInvoiceCharge-" + id);
            row.Checked += (_, _) => { _invoiceCharges.Add(id); Changed(); };
            row.Unchecked += (_, _) => { _invoiceCharges.Remove(id); Changed(); };
            _chargesHost.Children.Add(row);
        }
        if (page.Value<bool>("hasMore"))
        {
            var more = new Button();
            // The next button loads the page that precedes nextBeforeId, then removes itself; the
            // new page adds its own button when more remain.
            Wire(more, "Следна", "FinanceNextCharges", async () => { await LoadInvoiceCharges(page.Value<long>("nextBeforeId")); _chargesHost.Children.Remove(more); });
            _chargesHost.Children.Add(more);
        }
    }
}
