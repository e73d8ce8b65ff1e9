/*
 * Builds parts of the workspace page: a pager, label lookup for field keys, a read-only field
 * list, entry cards that open the payer and pricing dialogs, a two-pane period editor, and the
 * privacy-request list with its creation form. Most screens append to or clear the shared
 * `_records` and `_tools` panels and act through `Run`, `SaveAsync` and `ActionButton`. Dialog
 * launches share the `_dialogs` counter, which also blocks period selection while a dialog is
 * open. In the center and privacy screens the role, policy and contract checks run first, so a
 * failed check throws before any control is added.
 */
namespace Almanac;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.ApplicationModel.DataTransfer;
using Windows.Storage;
using Windows.Storage.Pickers;
using WinRT.Interop;

public sealed partial class NativeWorkspacePage {
	/// <summary>
	/// Appends a pager row to `_records` with a 1-based page number, so `_page` 0 shows page 1. The
	/// previous button appears only when `_page` is above 0, and the next button only when the
	/// listing's `hasMore` is true. Each button changes `_page` inside `Run` and then awaits
	/// `load`, so `load` must read `_page` again to fetch the right page.
	/// </summary>
	private void Paging(JObject listing, Func<Task> load) {
		var pages = new FlowPanel { Spacing = 10 };
		_records.Children.Add(pages);
		pages.Children.Add(Text(T("Страница") + " " + (_page + 1), 15));
		if (_page > 0) ActionButton(pages, "Претходна", () => Run(async () => { _page--; await load(); }, true));
		if (listing.Value<bool>("hasMore")) ActionButton(pages, "Следна", () => Run(async () => { _page++; await load(); }, true));
	}

	/// <summary>
	/// Looks up a display label in a fixed order, and the first match wins: common catalog rows,
	/// the short fallback switch, every family in the fields catalog, the profile's module fields,
	/// and finally a second switch. Every result is translated into `language`, or `_language` when
	/// none is given. For example, `start_date` with no catalog or profile entry becomes the start
	/// label, and an unknown `due_day` becomes `due day`.
	/// </summary>
	private string Label(string key, LanguageX? language = null) {
		LanguageX main = language ?? _language;
		// Catalog rows are arrays holding the key at index 0 and the text at index 1. A missing or
		// non-array section yields an empty sequence, so the lookup simply falls through.
		foreach (JArray row in (NativeForm.Catalog["common"] as JArray ?? []).OfType<JArray>()) {
			if (row[0].ToString() == key) return TranslateIn(row[1].ToString(), main);
		}
		string? fallback = key switch {
			"group_name" => "Група",
			"program_name" => "Програма",
			"decision_reason" => "Образложение на одлуката",
			"institution_name" => "Назив на установата",
			"institution_address" => "Адреса на установата",
			"signed_date" => "Датум на потпишување",
			"signer" => "Потписник",
			_ => null
		};
		if (fallback is not null) return TranslateIn(fallback, main);
		// Families are scanned in property order, so a key defined in two families takes its text
		// from the first one.
		foreach (JProperty family in (NativeForm.Catalog["fields"] as JObject ?? new JObject()).Properties()) {
			foreach (JArray row in family.Value.OfType<JArray>()) {
				if (row[0].ToString() == key) return TranslateIn(row[1].ToString(), main);
			}
		}
		foreach (JObject module in (_profile["modules"] as JArray ?? []).OfType<JObject>()) {
			foreach (JObject field in (module["fields"] as JArray ?? []).OfType<JObject>()) {
				// Profile fields give their `mk` text, and the key itself is used when `mk` is
				// absent.
				if (field.Value<string>("key") is string declared && declared == key)
					return TranslateIn(field.Value<string>("mk") ?? key, main);
			}
		}
		string value = key switch {
			"decision" => "Решение",
			"reason" => "Причина",
			"signedOriginal" or "signed_original" => "Потпишан оригинал",
			"name" or "title" => "Назив",
			"description" => "Опис",
			"status" or "state" => "Статус",
			"response" => "Одговор",
			"start_date" => "Почеток",
			"end_date" => "Крај",
			_ => key.Replace('_', ' ')
		};
		return TranslateIn(value, main);
	}

	/// <summary>
	/// Lists scalar fields as "label: value" lines. Arrays, objects, empty values, names starting
	/// with an underscore and the three named internal keys are skipped. Each value is formatted by
	/// `AlmanacValueContract.DisplayField` for the current language.
	/// </summary>
	private StackPanel FieldsView(JObject fields) {
		var panel = new StackPanel { Spacing = 8 };
		foreach (JProperty property in fields.Properties().Where(p =>
				p.Value.Type is not (JTokenType.Array or JTokenType.Object)
				&& p.Value.ToString() != ""
				&& !p.Name.StartsWith('_')
				&& p.Name is not ("document_json" or "template_snapshot" or "custom_values"))
		) panel.Children.Add(Text(Label(property.Name)
			+ ": " + AlmanacValueContract.DisplayField(property.Name, property.Value.ToString(), _language), 15));
		return panel;
	}
	/// <summary>
	/// Adds a card whose button opens the payer dialog, but only after the admin, finance-role,
	/// financial-read and payer-version checks pass.
	/// </summary>
	private async Task CenterPayersAsync() {
		await RequireCenterAdminAsync();
		DesktopAccessPolicy.Require(_navigation.School.Role, "finance");
		SensitiveDataAccess.Require(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Read);
		AlmanacContract.RequireVersion(_profile, "centerPayerVersion");
		var panel = Card(T("Плаќачи и основи за плаќање"), T("Плаќач за конкретно дете, евидентирана основа, важност, одобрување и историја."));
		AutomationProperties.SetAutomationId(ActionButton(panel, "Отвори плаќачи", async () => {
			// Ignores the click while the page is disposed or another dialog is open, because only
			// one dialog may be shown at a time.
			if (_disposed || _dialogs > 0) return;
			_dialogs++;
			CenterPayerDialog dialog = new(_navigation, _language, XamlRoot, ActualTheme);
			_centerPayerDialog = dialog;
			// The `finally` block always invalidates the dialog, clears `_centerPayerDialog` and
			// restores `_dialogs`, even when showing the dialog fails. Without it, one error would
			// block every later dialog and all period selection.
			try { await dialog.ShowAsync(); }
			catch (Exception error) { Error(error); }
			finally { dialog.Invalidate(); _centerPayerDialog = null; _dialogs--; }
		}), "CenterPayersOpen");
	}

	/// <summary>
	/// Rebuilds the whole period screen on every call: it reloads periods from the portal, fills
	/// the left list, and loads the detail pane for the current selection. Actions that change data
	/// call this method again, passing `selectedId` to keep a row selected and `showArchived` to
	/// keep the archive filter.
	/// </summary>
	private async Task CenterPeriodsAsync(long? selectedId = null, bool showArchived = false) {
		await RequireCenterAdminAsync();
		JObject payload = await _service.PortalAsync("periods");
		JArray periods = Items(payload);
		// The profile gets its own deep copy, so later reassignments of `periods` do not share
		// token instances with `_profile`.
		_profile["periods"] = periods.DeepClone();
		_records.Children.Clear();
		_tools.Children.Clear();
		var view = new CenterPeriodsScope { page = this, selectedId = selectedId, showArchived = showArchived };
		ActionButton(_tools, "Назад", view.GoHomeAsync);
		ActionButton(_tools, "Освежи", async () => { await view.RefreshAsync(); });
		ActionButton(_tools, "Нов период", async () => { if (await PeriodEditAsync(null)) await view.RefreshAsync(); });
		_records.Children.Add(Text(T("Периоди"), 24));
		var grid = new Grid { ColumnSpacing = 18 };
		grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(360) });
		grid.ColumnDefinitions.Add(new ColumnDefinition());
		var left = new StackPanel { Spacing = 8 };
		CheckBox archived = new() { Content = T("Прикажи и архивирани записи"), IsChecked = showArchived };
		ListView list = new() {
			SelectionMode = ListViewSelectionMode.Single,
			MaxHeight = 540
		};
		left.Children.Add(archived);
		left.Children.Add(PeriodRow(T("Назив"), T("Почеток"), T("Крај")));
		left.Children.Add(list);
		TextBlock empty = Text(T("Нема периоди. Додај го првиот период."), 15);
		left.Children.Add(empty);
		grid.Children.Add(left);
		StackPanel detail = new() { Spacing = 12 };
		Grid.SetColumn(detail, 1);
		grid.Children.Add(detail);
		_records.Children.Add(grid);
		// Set while `Invalidate` repopulates the list. Clearing the items and setting
		// `SelectedIndex` raise `SelectionChanged`, and this flag keeps those events from
		// triggering detail loads.
		bool binding = false;
		async Task SelectAsync() {
			// Does nothing while the page is disposed, a dialog is open, the list is being
			// rebuilt, or no row is selected.
			if (_disposed || _dialogs > 0 || binding || list.SelectedItem is not JObject item) return;
			// The archive filter is captured before the awaits, so every rebuild triggered from
			// this detail pane keeps the same filter.
			bool includeArchived = archived.IsChecked == true;
			await Run(async () => {
				// The select call returns a fresh list. The chosen row is looked up there by id,
				// and if it no longer exists the screen is rebuilt with nothing selected.
				JObject payload = await _service.PortalAsync("periods-select", new() { ["id"] = item.Value<long>("id") });
				periods = Items(payload);
				_profile["periods"] = periods.DeepClone();
				detail.Children.Clear();
				JObject? selected = Items(payload, "items").OfType<JObject>().FirstOrDefault(p => p.Value<long?>("id") == item.Value<long>("id"));
				if (selected is null) { if (!_disposed) await CenterPeriodsAsync(null, includeArchived); return; }
				detail.Children.Add(Text(selected.Value<string>("name") ?? "", 22));
				detail.Children.Add(Text(T("Почеток") + ": " + selected.Value<string>("start_date")));
				detail.Children.Add(Text(T("Крај") + ": " + selected.Value<string>("end_date")));
				detail.Children.Add(Text(T("Статус") + ": " + T(selected.Value<string>("status") ?? "")));
				CheckBox active = new() { Content = T("Активен за сите оперативни екрани"), IsChecked = selected.Value<bool>("active") };
				detail.Children.Add(active);
				ActionButton(detail, "Зачувај", async () => {
					// Saves only the active flag, then rebuilds the screen with the same period
					// still selected.
					await SaveAsync(new() { ["id"] = selected.Value<long>("id"), ["active"] = active.IsChecked == true }, "periods");
					await CenterPeriodsAsync(selected.Value<long>("id"), includeArchived);
				});
				// Edit, publish, archive, restore, duplicate and delete are offered only to
				// admins.
				if (Admin) {
					ActionButton(detail, "Уреди", async () => { if (await PeriodEditAsync(selected)) await CenterPeriodsAsync(selected.Value<long>("id"), includeArchived); });
					ActionButton(detail, "Објави", async () => {
						await SaveAsync(new() { ["id"] = selected.Value<long>("id"), ["status"] = "published" }, "periods-status");
						await CenterPeriodsAsync(selected.Value<long>("id"), includeArchived);
					});
					ActionButton(detail, "Архивирај", async () => {
						await SaveAsync(new() { ["id"] = selected.Value<long>("id"), ["status"] = "archived" }, "periods-status");
						// Rebuilds with no selection, because the archived row may be hidden when
						// the filter is off.
						await CenterPeriodsAsync(null, includeArchived);
					});
					// Restore appears only for archived periods and sets the status back to
					// published.
					if (selected.Value<string>("status") == "archived") ActionButton(detail, "Врати", async () => {
						await SaveAsync(new() { ["id"] = selected.Value<long>("id"), ["status"] = "published" }, "periods-status");
						await CenterPeriodsAsync(selected.Value<long>("id"), includeArchived);
					});
					// Duplicating opens the editor with no period and the source id. The list is
					// refreshed only when the editor reports success.
					ActionButton(detail, "Дуплирај", async () => { if (await PeriodEditAsync(null, selected.Value<long>("id"))) await view.RefreshAsync(); });
					// A referenced period gets a different button label and a longer warning. An
					// unreferenced one asks a short confirmation showing its name. Either
					// confirmation, once accepted, sends `confirm` as true.
					bool referenced = selected.Value<bool>("referenced");
					ActionButton(detail, referenced ? "Избриши од администрација" : "Избриши", async () => {
						if (referenced && !await Confirm("Избриши од администрација", T("Избриши од администрација")
							+ "\n\n" + T("Записите кои користат безбедносна одлука или фискален запис ќе останат во депо и ќе бидат означени како избришани.")
							+ "\n\n" + T("Периодот е користен во обврски, записи, инвалидности, потпишувања, евиденции или прилози. Ако е избришан, истите ќе се висат."))) return;
						if (!referenced && !await Confirm(T("Избриши") + "?", selected.Value<string>("name") ?? "")) return;
						await SaveAsync(new() { ["id"] = selected.Value<long>("id"), ["confirm"] = true }, "periods-delete");
						await CenterPeriodsAsync(null, includeArchived);
					});
				}
			});
		}
		// Fills the list from `periods`. It keeps non-archived rows, all rows when the checkbox is
		// checked, and the previously selected row even when it is archived. Rows are sorted by
		// their `start_date` string with the default string comparer, so a missing date sorts
		// first. Rows with equal dates keep their server order through the index tie-breaker.
		void Invalidate() {
			binding = true;
			bool previousArchived = archived.IsChecked == true;
			long? previousSelection = list.SelectedItem is JObject row ? row.Value<long?>("id") : null;
			list.ItemsSource = null;
			list.Items.Clear();
			List<JObject> ordered = periods.OfType<JObject>()
				.Where(p => p.Value<string>("status") != "archived"
					|| previousArchived
					|| p.Value<long?>("id") == previousSelection)
				.Select((p, index) => new { Row = p, Index = index })
				.OrderBy(p => p.Row.Value<string>("start_date"))
				.ThenBy(p => p.Index)
				.Select(p => p.Row)
				.ToList();
			foreach (JObject item in ordered) list.Items.Add(item);
			empty.Visibility = ordered.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
			// Reselects `selectedId` while `binding` is still set, so no detail load fires here.
			// The explicit `SelectAsync` call after `Invalidate` loads the details instead.
			if (selectedId is not null) for (int index = 0; index < ordered.Count; index++) if (ordered[index].Value<long?>("id") == selectedId) { list.SelectedIndex = index; break; }
			binding = false;
		}
		// Selection changes load the detail pane through `SelectAsync`, which ignores events
		// raised during rebuilding.
		list.SelectionChanged += async (_, _) => await SelectAsync();
		// Toggling the archive filter rebuilds the screen with no selection. Errors are caught
		// here because these async event handlers have no caller to report to.
		archived.Checked += async (_, _) => { try { await CenterPeriodsAsync(null, true); } catch (Exception error) { Error(error); } };
		archived.Unchecked += async (_, _) => { try { await CenterPeriodsAsync(null, false); } catch (Exception error) { Error(error); } };
		Invalidate();
		await SelectAsync();
	}
	/// <summary>
	/// Builds a three-column row: a stretching name column and two 90-pixel date columns, with text
	/// selection turned off. It is used as the list's column header.
	/// </summary>
	private Grid PeriodRow(string name, string start, string end) {
		Grid row = new() { ColumnSpacing = 8 };
		row.ColumnDefinitions.Add(new ColumnDefinition());
		row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
		row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
		foreach ((var text, int column) in new[] { (name, 0), (start, 1), (end, 2) }) {
			var cell = Text(text, 13);
			cell.IsTextSelectionEnabled = false;
			Grid.SetColumn(cell, column);
			row.Children.Add(cell);
		}
		return row;
	}
	/// <summary>
	/// Formats a period date field for the current language, and shows a dash when the field is
	/// missing or does not parse as a wire date.
	/// </summary>
	private string DisplayDate(JObject period, string field) => AlmanacValues.TryWireDate(
		period.Value<string>(field),
		out DateOnly value) ? AlmanacValues.DisplayDate(value, _language) : "—";

	/// <summary>
	/// Same flow as the payer card: admin, finance-role, financial-read and pricing-version checks,
	/// then a button that opens a single pricing dialog guarded by `_dialogs`.
	/// </summary>
	private async Task CenterPricesAsync() {
		await RequireCenterAdminAsync();
		DesktopAccessPolicy.Require(_navigation.School.Role, "finance");
		SensitiveDataAccess.Require(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Read);
		AlmanacContract.RequireVersion(_profile, "centerPricingVersion");
		var panel = Card(T("Ценовници на центарот"), T("Цени за курс, месец, час и пакет, со нацрт, одобрување и зачувана историја."));
		AutomationProperties.SetAutomationId(ActionButton(panel, "Отвори ценовници", async () => {
			if (_disposed || _dialogs > 0) return;
			_dialogs++;
			CenterPricingDialog dialog = new(_navigation, _language, XamlRoot, ActualTheme);
			_centerPricingDialog = dialog;
			try { await dialog.ShowAsync(); }
			catch (Exception error) { Error(error); }
			finally { dialog.Invalidate(); _centerPricingDialog = null; _dialogs--; }
		}), "CenterPricesOpen");
	}
	/// <summary>
	/// Maps request kinds, statuses, decisions, subject kinds and data categories to untranslated
	/// labels. Any other key gets the unknown-status label. Callers pass the result through `T`
	/// when they display it.
	/// </summary>
	private static string PrivacyLabel(string key) => key switch {
		"access" => "Пристап до податоци",
		"export" => "Извоз на податоци",
		"rectify" => "Исправка",
		"erase" => "Бришење",
		"restrict" => "Ограничување",
		"review" => "Рачна проверка",
		"archive" => "Архивирај",
		"submitted" => "Поднесено", "approved" => "Одобрено", "refused" => "Одбиено", "completed" => "Завршено",
		"approve" => "Одобри", "refuse" => "Одбиј",
		"child" => "Дете", "guardian" => "Родител / старател", "staff" => "Вработени",
		"student_records" => "Ученички досиеја", "assessment_results" => "Оценување и резултати", "attendance" => "Присуство", "communications" => "Комуникации", "audit_security" => "Audit и безбедност",
		"health" => "Здравствени податоци", "social" => "Социјални податоци", "financial" => "Финансиски податоци", "guardianship" => "Старателски податоци",
		_ => "Непознат статус"
	};

	/// <summary>
	/// Renders the privacy screen for non-admins by throwing. Otherwise it lists retention policies
	/// and then one page of requests. Every action rebuilds the whole view by calling this method
	/// again.
	/// </summary>
	private async Task PrivacyRequestsAsync() {
		if (!Admin) throw new DesktopAccessException();
		BeginList(PrivacyRequestsAsync);
		// The service is created once and reused for paging, the options search and the forms.
		_privacyRequests ??= new PrivacyRequestService(_navigation.User, _navigation.School);
		_records.Children.Add(Text(T("Одлуката не ги менува податоците. Завршување се евидентира по реално извршување и доставен доказ."), 15));
		JObject data = await _privacyRequests.ReadAsync(_privacyPage);
		// If the page was disposed during the read, the service is invalidated and nothing is
		// rendered.
		if (_disposed) { _privacyRequests.Invalidate(); return; }
		// Write actions need the server's `canWrite` flag and role write permission for all four
		// sensitive domains. Missing any one of them hides every write button.
		bool sensitiveWrite = data.Value<bool>("canWrite") && new[] { "health", "social", "financial", "guardianship" }.All(d => SensitiveDataAccess.Allows(_navigation.School.Role, d, SensitiveDataAccess.Operation.Write));
		if (sensitiveWrite) ActionButton(_tools, "Ново барање", () => Run(() => NewPrivacyRequestAsync(data), true));
		// Adding a policy is offered only while there are fewer policies than categories.
		if (sensitiveWrite && ((JArray)data["policies"]!).Count < PrivacyRequestService.Categories.Length)
			ActionButton(_tools, "Политика за чување", () => Run(() => PrivacyPolicyAsync(null, data), true));
		_records.Children.Add(Text(T("Рокови и правни забрани"), 20));
		foreach (JObject policy in ((JArray)data["policies"]!).OfType<JObject>()) {
			// The card title is the policy's category, and the subtitle shows the retention months
			// and the expiry action.
			var panel = Card(T(PrivacyLabel(policy.Value<string>("category")!)), policy["months"] + " " + T("месеци") + " · " + T(PrivacyLabel(policy.Value<string>("expiryAction")!)));
			PrivacyDetails(panel, policy, true);
			if (sensitiveWrite) ActionButton(panel, "Уреди", () => Run(() => PrivacyPolicyAsync(policy, data), true));
			ActionButton(panel, "Историја", () => Run(() => PrivacyHistoryAsync(policy, true), true));
		}
		_records.Children.Add(Text(T("Барања за лични податоци"), 20));
		foreach (JObject row in ((JArray)data["items"]!).OfType<JObject>()) {
			var panel = Card($"{row["subjectName"]} (#{row["subjectId"]}) · {T(PrivacyLabel(row.Value<string>("subjectKind")!))}", T(PrivacyLabel(row.Value<string>("kind")!)) + " · " + T(PrivacyLabel(row.Value<string>("status")!)));
			PrivacyDetails(panel, row, false);
			// A request that is submitted or approved is flagged overdue when `respondBy` sorts
			// before the server `date` under ordinal comparison. This matches date order only when
			// both values use the same fixed-width, year-first format.
			if (row.Value<string>("status") is "submitted" or "approved" && string.CompareOrdinal(row.Value<string>("respondBy"), data.Value<string>("date")) < 0)
				panel.Children.Add(Text(T("Рокот за одговор е надминат."), 15));
			// A decision can be recorded while a request is submitted or approved. Completion can
			// be recorded only once it is approved.
			if (sensitiveWrite && row.Value<string>("status") is "submitted" or "approved") ActionButton(panel, "Одлука", () => Run(() => PrivacyDecisionAsync(row), true));
			if (sensitiveWrite && row.Value<string>("status") == "approved") ActionButton(panel, "Евидентирај извршен исход", () => Run(() => PrivacyCompleteAsync(row), true));
			ActionButton(panel, "Историја", () => Run(() => PrivacyHistoryAsync(row, false), true));
		}
		if (((JArray)data["items"]!).Count == 0) _records.Children.Add(Text(T("Нема записи."), 15));
		// Paging changes `_privacyPage` and rebuilds the whole screen. The next button depends on
		// the server's `hasMore` flag.
		if (_privacyPage > 0) ActionButton(_tools, "Претходна", () => Run(async () => { _privacyPage--; await PrivacyRequestsAsync(); }, true));
		if (data.Value<bool>("hasMore")) ActionButton(_tools, "Следна", () => Run(async () => { _privacyPage++; await PrivacyRequestsAsync(); }, true));
	}

	/// <summary>
	/// Adds labelled detail lines for a policy or a request, chosen by `policy`. Only policies get
	/// the legal-hold line, and keys with missing or empty values are skipped.
	/// </summary>
	private void PrivacyDetails(Panel panel, JObject row, bool policy) {
		if (policy) panel.Children.Add(Text(T(row.Value<bool>("hold") ? "Активна правна забрана за бришење" : "Нема активна правна забрана за бришење"), 15));
		foreach ((string key, string label) in policy
			? new[] { ("startEvent", "Почетен настан за чување"), ("basis", "Правна основа"), ("holdEvidence", "Основ за забрана или ослободување") }
			: new[] { ("scope", "Опфат на барањето"), ("requesterReference", "Барател / референца"), ("identityEvidence", "Проверка на идентитет и застапување"),
				("receivedOn", "Примено на"), ("respondBy", "Рок за одговор"), ("eventOn", "Датум на почетниот настан"), ("eventEvidence", "Доказ за почетниот настан"), ("review", "Процена на законска основа и задржување"),
				("resultReference", "Доказ за извршен исход"), ("resultSha256", "SHA-256 на доказот"), ("deliveryReference", "Доказ за доставен одговор") }) {
			string? value = row.Value<string>(key);
			if (value is { Length: > 0 }) panel.Children.Add(Text(T(label) + ": " + value, 15));
		}
	}

	/// <summary>
	/// Adds a text input and caps its length, with a default of 2000 characters and a required
	/// input. The cast relies on `form.Text` registering a `TextBox` under `key`.
	/// </summary>
	private void PrivacyText(NativeForm form, string key, string label, string value = "", int max = 2000, bool required = true) {
		form.Text(key, label, value, required);
		((TextBox)form.Inputs[key]).MaxLength = max;
	}

	/// <summary>
	/// Builds the request form. The subject picker is filled from paged server searches. When the
	/// form is saved, a create change is sent with the selected subject, and the list returns to
	/// its first page.
	/// </summary>
	private async Task NewPrivacyRequestAsync(JObject data) {
		NativeForm form = new(_language);
		ComboBox subjectKind = form.Choice("subjectKind", "Субјект", new[] { "child", "guardian", "staff" }.Select(k => (k, PrivacyLabel(k))), "child");
		TextBox search = new() { Header = T("Пребарај"), MaxLength = 160 };
		form.Children.Add(search);
		// Created empty and filled by `LoadAsync`.
		form.Choice("subject", "Субјект", []);
		JArray choices = [];
		int page = 0;
		Button previous = new() { Content = T("Претходна") };
		Button next = new() { Content = T("Следна") };
		// Fetches one page of subjects for the chosen kind and search text. Each item's `Tag`
		// holds its whole option object, and the first item is selected when any are returned.
		async Task LoadAsync() {
			choices = (JArray)(await _privacyRequests!.OptionsAsync(form.Value("subjectKind"), search.Text, page))["items"]!;
			if (_disposed) return;
			ComboBox subject = (ComboBox)form.Inputs["subject"];
			subject.ItemsSource = null;
			subject.Items.Clear();
			foreach (JToken token in choices) {
				JObject value = (JObject)token;
				subject.Items.Add(new ComboBoxItem { Content = $"{value.Value<string>("label")} (#{value.Value<long>("id")})", Tag = value });
			}
			if (subject.Items.Count > 0) subject.SelectedIndex = 0;
		}
		// Changing the subject kind or searching restarts at page 0. Errors are caught in the
		// event handlers because they are async.
		subjectKind.SelectionChanged += async (_, _) => { try { page = 0; await LoadAsync(); } catch (Exception error) { Error(error); } };
		ActionButton(form, "Пребарај", async () => { page = 0; await LoadAsync(); });
		previous.Click += async (_, _) => { try { if (page > 0) { page--; await LoadAsync(); } } catch (Exception error) { Error(error); } };
		// The next button has no upper bound. A page past the end simply leaves the subject picker
		// empty.
		next.Click += async (_, _) => { try { page++; await LoadAsync(); } catch (Exception error) { Error(error); } };
		var pager = new FlowPanel { Spacing = 8 };
		pager.Children.Add(previous);
		pager.Children.Add(next);
		form.Children.Add(pager);
		form.Choice("kind", "Тип на барање", new[] { "access", "export", "rectify", "erase", "restrict" }.Select(k => (k, T(PrivacyLabel(k)))), "");
		form.Choice("category", "Категорија", PrivacyRequestService.Categories.Select(k => (k, T(PrivacyLabel(k)))), "");
		PrivacyText(form, "scope", "Опфат на барањето");
		PrivacyText(form, "requesterReference", "Барател / референца", max: 1000);
		PrivacyText(form, "identityEvidence", "Проверка на идентитет и застапување");
		form.Check("identityConfirmed", "Го проверив идентитетот и правото на застапување", false);
		// The received date defaults to the server's current `date` from the list data.
		form.Date("receivedOn", "Примено на", data.Value<string>("date")!);
		form.Date("respondBy", "Рок за одговор");
		form.Date("eventOn", "Датум на почетниот настан");
		PrivacyText(form, "eventEvidence", "Доказ за почетниот настан");
		// Loads the first page before the dialog opens, so the picker starts out filled.
		await LoadAsync();
		if (await EditAsync("Ново барање", form, async v => {
			// Reads the national id from the selected option's tag. It is an empty string when the
			// option has no `nationalId` or the value is JSON null.
			string nationalId = ((JObject)((ComboBoxItem)((ComboBox)form.Inputs["subject"]).SelectedItem!).Tag)["nationalId"] is { Type: not JTokenType.Null } value ? value.ToString() : "";
			await _privacyRequests!.ChangeAsync("create", (JObject)((ComboBoxItem)((ComboBox)form.Inputs["subject"]).SelectedItem!).Tag, new() {
				["subjectKind"] = v["subjectKind"],
				["subjectId"] = v["subject"],
				["nationalId"] = nationalId,
				["kind"] = v["kind"],
				["category"] = v["category"],
				["scope"] = v["scope"],
				["requesterReference"] = v["requesterReference"],
				["identityEvidence"] = v["identityEvidence"],
				["identityConfirmed"] = v["identityConfirmed"],
				["receivedOn"] = v["receivedOn"],
				["respondBy"] = v["respondBy"],
				["eventOn"] = v["eventOn"],
				["eventEvidence"] = v["eventEvidence"]
			});
		}, "Зачувај", false, 360)) {
			// Returns to the first page so the new request appears in the rebuilt list.
			_privacyPage = 0;
			await PrivacyRequestsAsync();
		}
	}
}
