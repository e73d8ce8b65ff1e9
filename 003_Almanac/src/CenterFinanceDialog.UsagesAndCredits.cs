/*
 * Renders, loads and reads the form sections of a finance dialog for billing policies, packages,
 * usages, charges built from usages, contract closures and credit notes. Render methods put
 * controls into _fieldsHost and register editable ones in _fields, and the Read and Load methods
 * later look them up by key, so those fields must exist before these methods run. The Load methods
 * share one paging pattern: request a page from _service by entity and status with a "before"
 * cursor, stop if the dialog closed during the await, merge the items into the UI, and add a
 * "Next" button that loads the page after nextBeforeId. Selected usage ids live in _usageIds, and
 * the expected invoice revision for a credit note lives in _creditInvoiceRevision.
 */
namespace Almanac;

using System.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;

internal sealed partial class CenterFinanceDialog
{
	/// <summary>
	/// Shows read-only details for a saved record. Each entity check is separate, so an entity
	/// other than these three adds nothing.
	/// </summary>
	private void BillingReadOnly(JObject payload, JObject input)
	{
		if (_entity == "billing_policy")
		{
			Text(_fieldsHost, T("Код на правило") + ": " + input.Value<string>("code"));
			Text(_fieldsHost, T("Основа на правило") + ": " + input.Value<string>("basisReference"));
			Text(_fieldsHost, T("Важи од") + ": " + input.Value<string>("validFrom") + " · " + T("Важи до") + ": " + input.Value<string>("validUntil"));
			// Each tuple pairs a boolean input flag with its label, and the flag is shown as a
			// translated yes or no.
			foreach ((string key, string value) in new (string Key, string Value)[] { ("presentBillable", "Присутен: наплатлив термин"), ("absentBillable", "Ненајавено отсуство: наплатлив термин"), ("announcedBillable", "Најавено отсуство: наплатлив термин"), ("presentConsumes", "Присутен: троши единица од пакет"), ("absentConsumes", "Ненајавено отсуство: троши единица од пакет"), ("announcedConsumes", "Најавено отсуство: троши единица од пакет") })
				Text(_fieldsHost, T(value) + ": " + T(input.Value<bool>(key) ? "Да" : "Не"));
		}
		if (_entity == "package") Text(_fieldsHost, T("Задолжување") + ": " + payload["source"]["purchase"].Value<string>("number"));
		if (_entity == "usage") Text(_fieldsHost, T("Термин") + " #" + input.Value<long>("termId") + " · " + payload["source"]["term"].Value<string>("date"));
	}
	/// <summary>
	/// _usageIds is filled from the saved input first, so the checkboxes built later by
	/// LoadChargeUsages start checked for usages already on the charge.
	/// </summary>
	private void RenderChargeUsages(JObject input)
	{
		if (input?["usageIds"] is JArray usages) foreach (JToken usage in usages) _usageIds.Add(usage.Value<long>());
		_fieldsHost.Children.Add(_chargesHost);
		foreach (long id in _usageIds) Text(_chargesHost, T("Наплатлив исход") + " #" + id);
		Button load = new();
		Wire(load, "Избери наплатливи поединечни исходи", "FinanceLoadUsages", () => LoadChargeUsages());
		_fieldsHost.Children.Add(load);
	}
	/// <summary>
	/// The payer is read before the await, so rows are filtered by the payer selected when loading
	/// began.
	/// </summary>
	private async Task LoadChargeUsages(long before = 0)
	{
		long payer = Number("payerId");
		JObject result = await _service.PageAsync("usage", "approved", before);
		// Stops if the dialog closed while the page was loading, which avoids touching controls
		// that are gone.
		if (_closed) return;
		foreach (Button old in _chargesHost.Children.OfType<Button>().ToList()) _chargesHost.Children.Remove(old);
		// The first page replaces everything in the host, including the plain id lines from
		// RenderChargeUsages and any earlier checkboxes. Later pages are appended below them.
		if (before == 0) _chargesHost.Children.Clear();
		// A row is kept only if its payer matches, it has no package (packageId 0) and it has
		// exactly one billable unit.
		foreach (JObject record in result["items"].OfType<JObject>()
			.Where(x => x["payload"]["input"].Value<long>("payerId") == payer && x["payload"]["input"].Value<long>("packageId") == 0 && x["payload"].Value<long>("billableUnits") == 1))
		{
			long id = record.Value<long>("id");
			CheckBox check = new() { Content = record.Value<string>("number") + " · " + record["payload"]["source"]["term"].Value<string>("date"), IsChecked = _usageIds.Contains(id) };
			Id(check, "FinanceChargeUsage-" + id);
			// Quantity follows the count of selected usages. For example, with two selected,
			// checking a third sets quantity to "3".
			check.Checked += (_, _) => { _usageIds.Add(id); if (_fields["quantity"] is TextBox quantity) quantity.Text = _usageIds.Count.ToString(CultureInfo.InvariantCulture); Changed(); };
			// When the last usage is unchecked, quantity keeps its previous value instead of
			// dropping to 0.
			check.Unchecked += (_, _) => { _usageIds.Remove(id); if (_usageIds.Count > 0 && _fields["quantity"] is TextBox quantity) quantity.Text = _usageIds.Count.ToString(CultureInfo.InvariantCulture); Changed(); };
			_chargesHost.Children.Add(check);
		}
		if (result.Value<bool>("hasMore"))
		{
			Button next = new();
			// Each further page adds its own "Next" button; the earlier one is removed once the next page has loaded.
			Wire(next, "Следна", "FinanceNextUsages", () => LoadChargeUsages(result.Value<long>("nextBeforeId")));
			_chargesHost.Children.Add(next);
		}
	}
	/// <summary>
	/// Pages through issued charges whose price unit is "package" and merges them into the
	/// purchaseChargeId combo box.
	/// </summary>
	private async Task LoadPackagePurchases(long before = 0)
	{
		ComboBox combo = (ComboBox)_fields["purchaseChargeId"];
		JObject result = await _service.PageAsync("charge", "issued", before);
		if (_closed) return;
		foreach (JObject record in result["items"].OfType<JObject>().Where(record => record["payload"]["source"]["price"]["fields"].Value<string>("unit") == "package"))
		{
			string key = record.Value<long>("id").ToString(CultureInfo.InvariantCulture);
			// Items are matched by the charge id stored in Tag. A charge already listed gets its
			// label refreshed rather than being added twice.
			ComboBoxItem? existing = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(item => item.Tag?.ToString() == key);
			if (existing is not null) existing.Content = record.Value<string>("number") + " · " + record["payload"]["source"]["payer"]["fields"].Value<string>("name");
			else combo.Items.Add(new ComboBoxItem { Tag = key, Content = record.Value<string>("number") + " · " + record["payload"]["source"]["payer"]["fields"].Value<string>("name") });
		}
		if (result.Value<bool>("hasMore"))
		{
			Button next = new();
			Wire(next, "Следна", "FinanceNextPackagePurchases", () => LoadPackagePurchases(result.Value<long>("nextBeforeId")));
			_fieldsHost.Children.Add(next);
		}
	}
	private void RenderContractClosure(JObject input)
	{
		// Option values are contract ids as invariant strings, labelled with the contract number
		// and the enrollment id.
		Choice("contractId", "Договор", _options["contracts"].OfType<JObject>().Select(c => (c.Value<long>("id").ToString(CultureInfo.InvariantCulture), c.Value<string>("number") + " · #" + c.Value<long>("enrollmentId").ToString())), input?.Value<long>("contractId").ToString(CultureInfo.InvariantCulture) ?? "");
		DateField("date", "Датум на затворање", input?.Value<string>("date") ?? "");
		Field("basisReference", "Основа за финансиско затворање", 250, input?.Value<string>("basisReference") ?? "");
		Field("basisSha256", "SHA-256 на евидентираната основа", 64, input?.Value<string>("basisSha256") ?? "");
		Text(_fieldsHost, T("Се затвора само завршен договор со подмирени задолжувања и затворени пакети. Оваа постапка не го раскинува договорот, не врши поврат и не го затвора целото салдо на плаќачот."));
	}

	private JObject ReadContractClosure()
	{
		long id = Number("contractId");
		JToken? contract = _options["contracts"].OfType<JObject>().SingleOrDefault(c => c.Value<long>("id") == id);
		// The revision comes from the loaded contract options first, then from the saved item's
		// expectedContractRevision, and 0 if neither exists.
		int revision = contract?.Value<int>("revision") ?? Item?["payload"]?["input"]?.Value<int>("expectedContractRevision") ?? 0;
		// The SHA-256 text is upper-cased, so hex typed in lower case is sent in one consistent
		// form.
		return CenterFinanceContract.InputFields("contract_closure", new JObject { ["contractId"] = id, ["expectedContractRevision"] = revision, ["date"] = Value("date"), ["basisReference"] = Value("basisReference"), ["basisSha256"] = Value("basisSha256").ToUpperInvariant() });
	}
	private void ContractClosureSummary(JObject payload)
	{
		if (_entity != "contract_closure") return;
		Text(_summary, T("Договор") + ": " + payload["source"]["contract"].Value<string>("number"));
		// The counts are taken from the lengths of the source charges and packageClosures arrays.
		Text(_summary, T("Подмирени задолжувања") + ": " + ((JArray)payload["source"]["charges"]).Count + " · " + T("Затворени пакети") + ": " + ((JArray)payload["source"]["packageClosures"]).Count);
		Text(_summary, T("Основа за финансиско затворање") + ": " + payload["input"].Value<string>("basisReference"));
	}
	private void RenderCredit(JObject input)
	{
		// Keeps the saved expected revision as a fallback for ReadCredit until a loaded invoice
		// record supplies a fresher one.
		_creditInvoiceRevision = input?.Value<int>("expectedInvoiceRevision") ?? 0;
		string id = input?.Value<long>("invoiceId").ToString(CultureInfo.InvariantCulture) ?? "";
		// With no saved invoice, the choice starts empty until LoadCreditInvoices fills it.
		Choice("invoiceId", "Фактура за целосно кредитирање", id.Length == 0 ? [] : [(id, "#" + id)], id);
		Button load = new();
		Wire(load, "Вчитај издадени некредитирани фактури", "FinanceLoadCreditInvoices", () => LoadCreditInvoices());
		_fieldsHost.Children.Add(load);
		Field("basisReference", "Основа за кредитен документ", 250, input?.Value<string>("basisReference") ?? "");
		Field("basisSha256", "SHA-256 на евидентираната основа", 64, input?.Value<string>("basisSha256") ?? "");
		Text(_fieldsHost, T("Целосното кредитирање ги задржува оригиналната фактура, задолжувањата и даночната пресметка. Прво сторнирајте активни распределби и исправете активни права на пакет. Поврат на пари е одделна постапка."));
	}
	private JObject ReadCredit()
	{
		// Only items added or refreshed by LoadCreditInvoices carry the invoice record in
		// DataContext. Any other selection yields null here.
		JObject? selected = (((ComboBox)_fields["invoiceId"]).SelectedItem as ComboBoxItem)?.DataContext as JObject;
		int revision = selected?.Value<int>("revision") ?? _creditInvoiceRevision;
		return CenterFinanceContract.InputFields("credit_note", new JObject { ["invoiceId"] = Number("invoiceId"), ["expectedInvoiceRevision"] = revision, ["basisReference"] = Value("basisReference"), ["basisSha256"] = Value("basisSha256").ToUpperInvariant() });
	}
	private async Task LoadCreditInvoices(long before = 0)
	{
		ComboBox combo = (ComboBox)_fields["invoiceId"];
		// The current selection is captured before the await, so a refreshed record can update the
		// stored revision for that same invoice.
		string selected = Tag(combo);
		JObject result = await _service.PageAsync("invoice", "issued", before);
		if (_closed) return;
		// An invoice is kept when nothing is allocated or credited against it and its amount is
		// positive. A missing credited balance counts as "0.00".
		foreach (JObject record in result["items"].OfType<JObject>().Where(record => CenterFinanceContract.Money(record["balance"].Value<string>("allocated"), true) == 0 && CenterFinanceContract.Money(record["balance"].Value<string>("credited") ?? "0.00", true) == 0 && CenterFinanceContract.Money(record["payload"].Value<string>("amount"), true) > 0))
		{
			string key = record.Value<long>("id").ToString(CultureInfo.InvariantCulture);
			string content = record.Value<string>("number") + " · " + Display(record["payload"].Value<string>("amount"));
			ComboBoxItem? existing = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(item => item.Tag?.ToString() == key);
			if (existing is not null)
			{
				existing.Content = content;
				existing.DataContext = record;
				// The record is refreshed for the selected invoice, so the fallback revision stays
				// in step with the latest loaded data.
				if (selected == key) _creditInvoiceRevision = record.Value<int>("revision");
			}
			else combo.Items.Add(new ComboBoxItem { Tag = key, Content = content, DataContext = record });
		}
		if (result.Value<bool>("hasMore"))
		{
			Button next = new();
			Wire(next, "Следна", "FinanceNextCreditInvoices", () => LoadCreditInvoices(result.Value<long>("nextBeforeId")));
			_fieldsHost.Children.Add(next);
		}
		// Signals a change after each page, because refreshed items can change the revision that
		// ReadCredit will send.
		Changed();
	}
	private void CreditReadOnly(JObject payload, JObject input)
	{
		if (_entity != "credit_note") return;
		Text(_fieldsHost, T("Фактура за целосно кредитирање") + ": " + payload["source"]["invoice"].Value<string>("number"));
		Text(_fieldsHost, T("Основа за кредитен документ") + ": " + input.Value<string>("basisReference"));
		Text(_fieldsHost, T("Нето") + ": " + Display(payload.Value<string>("net")) + " · " + T("Данок") + ": " + Display(payload.Value<string>("tax")));
	}
	private string T(string s) => KindergartenService.Translate(s, _language);
	/// <summary>
	/// Null when there is no view or when its "item" is not a JSON object.
	/// </summary>
	private JObject Item => _view?["item"] as JObject;
	/// <summary>
	/// Returns an empty string when nothing is selected or the selection has no Tag.
	/// </summary>
	private static string Tag(ComboBox box) => (box.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "";
}
