/*
 * Builds staff finance inputs from the dialog's fields, loads paged staff sources into pickers,
 * writes staff summaries and runs a two-step journal export. ReadStaffFinance picks an input shape
 * by _entity. LoadStaffSources fills either the staffRateId combo box or accrual check boxes,
 * whose toggles keep _staffAccrualIds current for ReadStaffFinance. The first ExportJournal call
 * switches to export mode and shows date fields. A second call checks the range, asks where to
 * save, and writes a CSV and a manifest JSON beside it.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Almanac;

internal sealed partial class CenterFinanceDialog
{
    /// <summary>
    /// Three shapes: staff_accrual takes only rate and term; staff_rate takes program, model,
    /// validity and amount; any other entity takes payout fields. Every shape goes through
    /// CenterFinanceContract.InputFields.
    /// </summary>
    private JObject ReadStaffFinance()
    {
        var input = new JObject();
        if (_entity == "staff_accrual")
        {
            input["staffRateId"] = Number("staffRateId");
            input["termId"] = Number("termId");
            // The accrual shape returns early, so it carries no staffId or basis fields.
            return CenterFinanceContract.InputFields(_entity, input);
        }
        input["staffId"] = Number("staffId");
        if (_entity == "staff_rate")
        {
            input["programId"] = Number("programId");
            foreach (var k in new[] { "model", "validFrom", "validUntil" }) input[k] = Value(k);
            input["amount"] = CenterFinanceContract.Amount(Value("amount"));
        }
        else
        {
            foreach (var k in new[] { "date", "method", "bankAccount", "reference" }) input[k] = Value(k);
            // The ids come from the check box handlers in LoadStaffSources, so this holds whatever
            // is ticked at read time.
            input["accrualIds"] = new JArray(_staffAccrualIds);
            input["fundsPaid"] = ((CheckBox)_fields["fundsPaid"]).IsChecked == true;
        }
        input["basisReference"] = Value("basisReference");
        // Upper-casing makes a digest typed in either letter case give the same input.
        input["basisSha256"] = Value("basisSha256").ToUpperInvariant();
        return CenterFinanceContract.InputFields(_entity, input);
    }

    private async Task LoadStaffSources(string kind, long before = 0)
    {
        // Rates are fetched with status "approved" and accruals with "issued". A before value of 0
        // requests the first page.
        var page = await _service.PageAsync(kind, kind == "staff_rate" ? "approved" : "issued", before);
        // The dialog can close during the await, so controls are left untouched after that.
        if (_closed) return;
        // Accruals stay only when their payable balance is above zero. A missing payable counts as
        // "0.00", so that row is dropped.
        foreach (var row in ((JArray)page["items"]).OfType<JObject>().Where(row => kind == "staff_rate"
            || CenterFinanceContract.Money(row["balance"].Value<string>("payable") ?? "0.00", zero: true) > 0))
        {
            var id = row.Value<long>("id");
            // The label is "number · staff name · amount". Rate amounts come from payload.input
            // and accrual amounts from payload.amount.
            var label = row.Value<string>("number") + " · " + row["payload"]["source"]["staff"].Value<string>("name")
                + " · " + Display(kind == "staff_rate" ? row["payload"]["input"].Value<string>("amount")
                    : row["payload"].Value<string>("amount"));
            if (kind == "staff_rate")
            {
                var box = (ComboBox)_fields["staffRateId"];
                // Items are matched on their invariant id Tag, so a reloaded row updates its label
                // rather than adding a second item.
                var item = box.Items.OfType<ComboBoxItem>().FirstOrDefault(item => item.Tag?.ToString() == id.ToString(CultureInfo.InvariantCulture));
                if (item is null) box.Items.Add(new ComboBoxItem { Tag = id.ToString(CultureInfo.InvariantCulture), Content = label });
                else item.Content = label;
                continue;
            }
            // Add returns false for an id already shown, so a repeated row gets no second check
            // box.
            if (!_staffChoices.Add(id)) continue;
            // Ticks are restored from _staffAccrualIds, and the handlers are attached afterwards,
            // so this initial state does not call Changed.
            var choice = new CheckBox { Content = label, IsChecked = _staffAccrualIds.Contains(id) };
            Id(choice, "FinanceStaffAccrual-" + id);
            choice.Checked += (_, _) => { _staffAccrualIds.Add(id); Changed(); };
            choice.Unchecked += (_, _) => { _staffAccrualIds.Remove(id); Changed(); };
            _fieldsHost.Children.Add(choice);
        }
        if (page.Value<bool>("hasMore"))
        {
            var next = new Button();
            // The button loads the next older page from nextBeforeId and appends its rows below
            // the ones already shown.
            Wire(next, "Следна", "FinanceNextStaffSources", () => LoadStaffSources(kind, page.Value<long>("nextBeforeId")));
            _fieldsHost.Children.Add(next);
        }
        Changed();
    }

    private void StaffFinanceSummary(JObject payload, JObject? balance = null)
    {
        // Non-staff entities get no staff summary lines.
        if (!CenterFinanceContract.StaffEntity(_entity)) return;
        Text(_summary, T("Наставник") + ": " + payload["source"]["staff"].Value<string>("name"));
        if (_entity == "staff_rate") Text(_summary, T("Договорен износ (ден.)") + ": " + Display(payload["input"].Value<string>("amount")));
        if (_entity == "staff_accrual")
        {
            Text(_summary, T("Пресметани минути") + ": " + payload.Value<int>("minutes"));
            // The unpaid amount appears only when a balance is passed; a missing payable shows as
            // 0.00.
            if (balance is not null) Text(_summary, T("Неисплатен договорен износ") + ": " + Display(balance.Value<string>("payable") ?? "0.00"));
        }
        if (_entity == "staff_payout") Text(_summary, T("Наставнички пресметки") + ": " + ((JArray)payload["source"]["accruals"]).Count);
    }

    private Task ListCharges() => List("charge");

    private async Task ExportJournal()
    {
        // Both steps check export permission first.
        if (!_exportAvailable || !ExportAllowed) throw new DesktopAccessException();
        if (_mode != "export")
        {
            // _loading stays true while the fields are rebuilt and is cleared in finally, even if
            // a step throws.
            _loading = true;
            try
            {
                ResetFields();
                _mode = "export";
                _summary.Children.Clear();
                Text(_summary, T("Финансиски дневник за сметководствен пренос"));
                Text(_fieldsHost, T("Извозот ги содржи настаните и исправките за избраниот период. Контролните збирови се по вид, постапка и состојба; нивниот збир не претставува нето приход. Извозот не книжи во надворешен систем."));
                DateField("exportFrom", "Извоз од", null);
                DateField("exportUntil", "Извоз до", null);
                Text(_fieldsHost, T("Изберете период до 366 дена и повторно притиснете Извези финансиски дневник. Се зачувуваат CSV и контролен извештај."));
            }
            finally
            {
                _loading = false;
            }
            // The first call only prepares the form; the user must press export again.
            return;
        }
        var from = Value("exportFrom");
        var until = Value("exportUntil");
        CenterFinanceContract.ExportRange(from, until);
        var picker = new FileSavePicker { SuggestedFileName = "Almanac-finance-" + from + "-" + until };
        picker.FileTypeChoices.Add("CSV", new List<string> { ".csv" });
        InitializeWithWindow.Initialize(picker, _navigation.OwnerHwnd);
        var file = await picker.PickSaveFileAsync();
        // A cancelled picker or a closed dialog ends the export without writing anything.
        if (file is null || _closed) return;
        // The role check runs after the file choice and before data is requested from the service.
        SensitiveDataAccess.Require(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Export);
        var export = await _service.ExportAsync(from, until);
        // Permission and the open state are checked again after the await.
        if (_closed || !ExportAllowed) throw new DesktopAccessException();
        // The manifest is the export minus its csv and rows, plus the CSV file name.
        var manifest = (JObject)export.DeepClone();
        manifest.Remove("csv");
        manifest.Remove("rows");
        manifest["csvFileName"] = Path.GetFileName(file.Path);
        // UTF8Encoding(false) writes the CSV with no byte-order mark.
        var bytes = new UTF8Encoding(false).GetBytes(export.Value<string>("csv"));
        await File.WriteAllBytesAsync(file.Path, bytes);
        // For "x.csv" the manifest is saved as "x.csv.manifest.json".
        await File.WriteAllTextAsync(file.Path + ".manifest.json", manifest.ToString(Formatting.Indented), new UTF8Encoding(false));
        Text(_summary, T("Зачувани се финансискиот дневник и контролниот извештај.") + " · " + export.Value<long>("eventCount")
            + " · SHA-256: " + export.Value<string>("csvSha256"), "FinanceExportSaved");
    }

    private sealed record Part(CalendarDatePicker Date, TextBox Amount);
}
