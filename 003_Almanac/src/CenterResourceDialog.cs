/*
 * Builds one ContentDialog for a resource register of locations, rooms and equipment, a per-day
 * reservation list, term selection, editors, archive or release confirmations and record history.
 * Each view is made by clearing and refilling the same StackPanel. Every load and save goes
 * through Run, which blocks re-entry with _busy and disables the host while it works. On failure,
 * Run either keeps an editor on screen or swaps in a reload button and a recovery notice. Tracked
 * inputs set _dirty, and each view builder clears it at its end; closing the dialog or pressing a
 * navigate button while dirty shows the Discard prompt. The filter values _date, _location and
 * _kind are shared by all views, and Invalidate sets _closed so later clicks and Run calls do
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;
namespace Almanac;
internal sealed class CenterResourceDialog
{
    private readonly CenterResourceService _service;
    private readonly LanguageX _language;
    private readonly ContentDialog _dialog;
    /// <summary>
    /// The only panel the views rebuild: Reset clears it, and Discard inserts its prompt at index 0
    /// so the prompt sits above the current view.
    /// </summary>
    private readonly StackPanel _content = new() { Spacing = 12, MinWidth = 440 };
    /// <summary>
    /// Wraps _content so Run can disable every view control at once, while _error, which sits
    /// outside it, stays readable.
    /// </summary>
    private readonly ContentControl _host = new();
    /// <summary>
    /// Lives outside _content, so Reset never removes it; Run closes it at the start of each action
    /// and reopens it on failure.
    /// </summary>
    private readonly InfoBar _error = new() { IsClosable = false };
    /// <summary>
    /// Key passed to WriteRecovery to look up a pending write for this user, company and action; it
    /// is computed once per dialog.
    /// </summary>
    private readonly string _scope;
    /// <summary>
    /// True when the caller passed a date; ShowAsync then opens the day's reservations instead of
    /// the register.
    /// </summary>
    private readonly bool _startDay;
    /// <summary>
    /// _busy blocks Run and dialog closing while an action runs; _closed is set by Invalidate;
    /// _dirty is set by tracked inputs; _editing decides whether a failure may leave an editor on
    /// screen.
    /// </summary>
    private bool _busy, _closed, _dirty, _editing;
    /// <summary>
    /// Starts as today at midnight in wire format; the reservation and term views send it, and
    /// their date fields overwrite it with the trimmed text.
    /// </summary>
    private string _date = AlmanacValues.WireDate((DateTimeOffset)AlmanacValues.Today.ToDateTime(TimeOnly.MinValue));
    /// <summary>
    /// Zero means all locations, matching the "0" option of the register's location filter.
    /// </summary>
    private long _location;
    private string _kind = "all";
    /// <summary>
    /// Every label goes through KindergartenService.Translate with the dialog's language.
    /// </summary>
    private string T(string text) => KindergartenService.Translate(text, _language);
    internal CenterResourceDialog(SchoolModuleNavigation n, LanguageX language, XamlRoot root, ElementTheme theme, string? date = null)
    {
        _service = new CenterResourceService(n.User, n.School); _language = language; _startDay = date is not null; if (date is not null) _date = date;
        _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten", new JObject { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_resource_status" });
        var panel = new StackPanel { Spacing = 12 }; panel.Children.Add(_error); _host.Content = _content; panel.Children.Add(_host);
        _dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = T("Локации, простории и опрема"), CloseButtonText = T("Затвори"), Content = new ScrollViewer { Content = panel, MaxHeight = 620 } };
        // A close is refused while an action runs. While dirty, it is refused and the Discard
        // prompt appears instead; that prompt's confirm clears _dirty before calling Hide, so the
        // second close goes through.
        _dialog.Closing += (_, a) => { if (_busy) a.Cancel = true; else if (_dirty) { a.Cancel = true; Discard(null); } };
    }
    /// <summary>
    /// The first view is loaded before the dialog opens. A load failure is handled inside Run,
    /// which shows the error and a reload button, so the dialog still opens; the finally block
    /// invalidates it however ShowAsync ends.
    /// </summary>
    internal async Task ShowAsync()
    {
        try
        {
            await Run(_startDay ? () => Reservations(0) : () => Assets(0));
            await _dialog.ShowAsync();
        }
        finally { Invalidate(); }
    }
    /// <summary>
    /// After this, Button clicks and Run return at once; the service is invalidated as well.
    /// </summary>
    internal void Invalidate() { _closed = true; _service.Invalidate(); _content.Children.Clear(); }
    /// <summary>
    /// View builders call this only after their awaited fetch has succeeded, so a failed fetch
    /// leaves the previous view for Run to handle.
    /// </summary>
    private void Reset()
    {
        _dirty = _editing = false;
        _content.Children.Clear();
    }
    private void Text(string text, string? id = null)
    {
        var block = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        if (id is not null) AutomationProperties.SetAutomationId(block, id);
        _content.Children.Add(block);
    }
    /// <summary>
    /// The track flag is false for the date fields, so typing a date never triggers the discard
    /// prompt.
    /// </summary>
    private TextBox Field(string label, string id, string value = "", int max = 150, bool track = true)
    {
        var box = new TextBox { Header = T(label), Text = value, MaxLength = max };
        AutomationProperties.SetAutomationId(box, id);
        if (track) box.TextChanged += (_, _) => _dirty = true;
        _content.Children.Add(box);
        return box;
    }
    /// <summary>
    /// The selected item is matched by Tag; when no option carries the selected value, the box
    /// starts empty and Selected returns an empty string.
    /// </summary>
    private ComboBox Choice(string label, string id, IEnumerable<(string Value, string Label)> options, string selected, bool track = true)
    {
        var selector = new ComboBox { Header = T(label), HorizontalAlignment = HorizontalAlignment.Stretch };
        AutomationProperties.SetAutomationId(selector, id);
        foreach (var option in options) selector.Items.Add(new ComboBoxItem { Content = option.Label, Tag = option.Value });
        selector.SelectedItem = selector.Items.OfType<ComboBoxItem>().FirstOrDefault(i => (string?)i.Tag == selected);
        if (track) selector.SelectionChanged += (_, _) => _dirty = true;
        _content.Children.Add(selector);
        return selector;
    }
    private static string Selected(ComboBox box) => ((box.SelectedItem as ComboBoxItem)?.Tag?.ToString()) ?? "";
    /// <summary>
    /// Compares each row's id, formatted with the invariant culture, to the selected tag. No match
    /// throws AlmanacValueException, and more than one match makes SingleOrDefault throw; in both
    /// cases Run reports the error.
    /// </summary>
    private static JObject Chosen(ComboBox box, List<JObject> rows) => rows.SingleOrDefault(r => r.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture) == Selected(box)) ?? throw new AlmanacValueException();
    /// <summary>
    /// Clicks are ignored while busy or closed. A navigate button pressed with unsaved input opens
    /// the Discard prompt carrying its action instead of running it.
    /// </summary>
    private void Button(string label, string id, Func<Task> action, bool navigate = false)
    {
        var button = new Button { Content = T(label) };
        AutomationProperties.SetAutomationId(button, id);
        _content.Children.Add(button);
        button.Click += async (_, _) => { if (_busy || _closed) return; if (navigate && _dirty) { Discard(action); return; } await Run(action); };
    }
    /// <summary>
    /// Only one prompt can exist, found by its automation id. Staying removes the prompt but keeps
    /// _dirty. Leaving clears _dirty and then either hides the dialog, when next is null, or runs
    /// next through Run.
    /// </summary>
    private void Discard(Func<Task>? next)
    {
        if (_content.Children.OfType<StackPanel>().Any(p => AutomationProperties.GetAutomationId(p) == "ResourceDiscardPrompt")) return;
        var panel = new StackPanel { Spacing = 8 }; AutomationProperties.SetAutomationId(panel, "ResourceDiscardPrompt");
        panel.Children.Add(new TextBlock { Text = T("Има незачуван внес. Да се отфрли?"), TextWrapping = TextWrapping.Wrap });
        var stay = new Button { Content = T("Продолжи со внесот") };
        stay.Click += (_, _) => _content.Children.Remove(panel);
        panel.Children.Add(stay);
        var leave = new Button { Content = T(next is null ? "Отфрли и затвори" : "Отфрли и продолжи") };
        AutomationProperties.SetAutomationId(leave, "ResourceDiscardConfirm");
        leave.Click += async (_, _) => { _dirty = false; if (next is null) _dialog.Hide(); else await Run(next); };
        panel.Children.Add(leave);
        _content.Children.Insert(0, panel);
    }
    /// <summary>
    /// Serialises all work: a second call while one is running, or after Invalidate, returns
    /// without doing anything. The finally block always re-enables the host.
    /// </summary>
    private async Task Run(Func<Task> action)
    {
        if (_busy || _closed) return;
        _busy = true; _host.IsEnabled = false; _error.IsOpen = false;
        try { await action(); }
        catch (Exception error)
        {
            DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, error);
            // Outside an editor, or for a failure the service does not classify as editable, the
            // view is replaced by a reload button that goes to register page 0, plus the recovery
            // notice. Otherwise the editor and its input stay so the user can correct them.
            if (!_editing || !CenterResourceService.EditableFailure(error)) { Reset(); Button("Освежи", "ResourceReload", () => Assets(0)); Recovery(); }
            _error.Message = PortalErrorLocalization.Message(error, _language); _error.Severity = InfoBarSeverity.Error; _error.IsOpen = true;
        }
        finally { _busy = false; _host.IsEnabled = true; }
    }
    /// <summary>
    /// Shows nothing unless WriteRecovery holds a pending request id for _scope. The status button
    /// asks the service about that request; if the pending id is then gone, it returns to register
    /// page 0, otherwise it rebuilds just this notice and its button.
    /// </summary>
    private void Recovery()
    {
        var request = WriteRecovery.PendingId(_scope);
        if (request is null) return;
        Text(T("Исходот е неизвесен. Не испраќај ново барање."));
        Button("Провери статус", "ResourceStatus", async () =>
        {
            await _service.StatusAsync(request);
            if (WriteRecovery.PendingId(_scope) is null) await Assets(0);
            else { Reset(); Text(T("Сè уште нема потврден исход.")); Recovery(); }
        });
    }
    private static string Name(JObject row) => row["fields"]!.Value<string>("name")!;
    /// <summary>
    /// Only "location" and "room" get their own label; every other kind is shown with the equipment
    /// label.
    /// </summary>
    private string Kind(string kind) => T(kind switch { "location" => "Локација", "room" => "Просторија", _ => "Опрема" });
    /// <summary>
    /// Fetches the filtered page first, then all assets to fill the location filter. The filter
    /// boxes are untracked, so changing them never counts as unsaved input.
    /// </summary>
    private async Task Assets(int page)
    {
        var data = await _service.AssetsAsync(page, _kind, _location);
        var locations = (await _service.AllAssetsAsync()).Where(a => a.Value<string>("kind") == "location").ToList();
        Reset();
        var location = Choice("Локација", "ResourceLocationFilter", new[] { ("0", T("Сите локации")) }.Concat(locations.Select(a => (a.Value<long>("id").ToString(), Name(a)))), _location.ToString(), false);
        var kind = Choice("Вид на ресурс", "ResourceKindFilter", new[] { ("all", T("Сите")), ("location", T("Локација")), ("room", T("Просторија")), ("equipment", T("Опрема")) }, _kind, false);
        // When the applied location id is not among the loaded locations, the line shows the
        // archived label instead of a name.
        Text(T("Локација") + ": " + (_location == 0 ? T("Сите локации") : locations.FirstOrDefault(a => a.Value<long>("id") == _location) is { } applied ? Name(applied) : T("Архивирано")), "ResourceFilterApplied");
        // With no location selected, Selected returns an empty string and long.Parse throws; Run
        // then shows the error.
        Button("Примени филтер", "ResourceFilter", async () => { _location = long.Parse(Selected(location)); _kind = Selected(kind); await Assets(0); });
        Button("Резервации за ден", "ResourceReservations", () => Reservations(0));
        Recovery();
        // Create buttons appear only when the server reports write access and no write is pending,
        // one per kind in the fixed order location, room, equipment.
        if (data.Value<bool>("canWrite") && WriteRecovery.PendingId(_scope) is null)
            foreach (var chosen in new[] { "location", "room", "equipment" })
                Button(chosen == "location" ? "Нова локација" : chosen == "room" ? "Нова просторија" : "Нова опрема", "ResourceCreate-" + chosen, () => AssetEditor(null, chosen));
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            Text(Kind(row.Value<string>("kind")!) + " · " + Name(row) + (row.Value<string>("state") == "archived" ? " · " + T("Архивирано") : ""), "ResourceName-" + row["id"]);
            Button("Отвори", "ResourceOpen-" + row["id"], () => OpenAsset(row.Value<long>("id")));
        }
        if (((JArray)data["items"]!).Count == 0) Text(T("Нема записи."));
        // Paging is zero-based: Previous appears from page 1 up, and Next appears only when the
        // server sets hasMore.
        if (page > 0) Button("Претходна", "ResourcePrevious", () => Assets(page - 1));
        if (data.Value<bool>("hasMore")) Button("Следна", "ResourceNext", () => Assets(page + 1));
        // Clears any dirty flag raised while the view was being built, so a freshly shown view
        // never asks to discard.
        _dirty = false;
    }
    /// <summary>
    /// Edit and archive are offered only for active records with write access and no pending write;
    /// history is always offered.
    /// </summary>
    private async Task OpenAsset(long id)
    {
        var data = await _service.GetAsync("asset", id);
        var row = (JObject)data["item"]!;
        Reset(); Button("Назад", "ResourceBack", () => Assets(0));
        DisplayAsset(row);
        Button("Историја", "ResourceHistory", () => History("asset", row, 0));
        if (data.Value<bool>("canWrite") && row.Value<string>("state") == "active" && WriteRecovery.PendingId(_scope) is null)
        {
            Button("Измени", "ResourceEdit", () => AssetEditor(row, row.Value<string>("kind")!));
            Button("Архивирај", "ResourceArchive", () => Terminal("asset", row, "archive"));
        }
    }
    /// <summary>
    /// Shows only the listed fields that exist and are non-empty, in a fixed order. It is also used
    /// for history snapshots. Any condition other than "available" is shown with the maintenance
    /// label.
    /// </summary>
    private void DisplayAsset(JObject row)
    {
        var fields = (JObject)row["fields"]!;
        Text(Kind(row.Value<string>("kind")!) + " · " + Name(row), "ResourceDetailName");
        foreach (var label in new[] { ("address", "Адреса"), ("city", "Град"), ("contact", "Деловен контакт"), ("phone", "Телефон"), ("email", "Е-пошта"), ("capacity", "Капацитет"), ("quantity", "Вкупна количина"), ("unit", "Единица мерка"), ("notes", "Управна белешка") })
        {
            var value = fields[label.Item1];
            if (value is not null && value.ToString().Length > 0) Text(T(label.Item2) + ": " + value);
        }
        var condition = fields!["condition"];
        if (condition is not null) Text(T(condition.ToString() == "available" ? "Достапно" : "Одржување"));
    }
    /// <summary>
    /// With a null row, the form starts empty and saving creates a record; otherwise it edits that
    /// row. Back is a navigate button, so unsaved input prompts first.
    /// </summary>
    private async Task AssetEditor(JObject? row, string kind)
    {
        var f = row?["fields"] as JObject ?? new JObject();
        var locations = (await _service.AllAssetsAsync()).Where(a => a.Value<string>("kind") == "location").ToList();
        Reset(); _editing = true;
        // Returns the stored value or the fallback; for example, a new room gets F("capacity",
        // "1") = "1".
        string F(string key, string fallback = "") => f[key]?.ToString() ?? fallback;
        Button("Назад", "ResourceEditorBack", row is null ? () => Assets(0) : () => OpenAsset(row.Value<long>("id")), true);
        Text(Kind(kind));
        var name = Field("Назив", "ResourceField-name", F("name"));
        ComboBox? location = null;
        // Locations cannot sit inside locations, so only rooms and equipment get this box. New
        // records default to the current filter; with the filter at 0 no item matches, and saving
        // throws through Chosen until a location is picked.
        if (kind != "location") location = Choice("Локација", "ResourceField-location", locations.Select(a => (a.Value<long>("id").ToString(), Name(a))), F("locationId", _location.ToString()));
        var boxes = new Dictionary<string, TextBox>();
        if (kind == "location")
            foreach (var item in new[] { ("address", "Адреса", 250), ("city", "Град", 100), ("contact", "Деловен контакт", 150), ("phone", "Телефон", 40), ("email", "Е-пошта", 150) })
                boxes[item.Item1] = Field(item.Item2, "ResourceField-" + item.Item1, F(item.Item1), item.Item3);
        if (kind == "room") boxes["capacity"] = Field("Капацитет", "ResourceField-capacity", F("capacity", "1"), 5);
        ComboBox? condition = null;
        if (kind == "equipment")
        {
            boxes["quantity"] = Field("Вкупна количина", "ResourceField-quantity", F("quantity", "1"), 6);
            boxes["unit"] = Field("Единица мерка", "ResourceField-unit", F("unit", T("парче")), 40);
            condition = Choice("Состојба", "ResourceField-condition", new[] { ("available", T("Достапно")), ("maintenance", T("Одржување")) }, F("condition", "available"));
        }
        var notes = Field("Управна белешка", "ResourceField-notes", F("notes"), 1000);
        var reason = Field("Причина за промената", "ResourceField-reason", "", 1000);
        // Builds the request from the current inputs. It throws AlmanacValueException on
        // non-numeric capacity or quantity, or on a missing location; because _editing is set, Run
        // may keep the form when the service treats the failure as editable.
        Button("Зачувај", "ResourceSave", async () =>
        {
            var values = new JObject { ["kind"] = kind, ["name"] = name.Text, ["notes"] = notes.Text };
            foreach (var item in boxes)
            {
                if (item.Key is "capacity" or "quantity")
                {
                    // For example, "12" is stored as the number 12, while "12a" or an empty box
                    // aborts the save before any request is made.
                    if (!int.TryParse(item.Value.Text, out var n)) throw new AlmanacValueException();
                    values[item.Key] = n;
                }
                else values[item.Key] = item.Value.Text;
            }
            if (location is not null)
            {
                var chosenLocation = Chosen(location, locations);
                values["locationId"] = chosenLocation["id"]!.DeepClone();
                // The location's revision is sent next to its id as expectedLocationRevision.
                values["expectedLocationRevision"] = chosenLocation["revision"]!.DeepClone();
            }
            if (condition is not null) values["condition"] = Selected(condition);
            var saved = await _service.SaveAsync("asset", row, values, reason.Text);
            _dirty = false;
            // The server's reply supplies the id, so after a create the new record opens.
            await OpenAsset(saved.Value<long>("id"));
        });
        _dirty = false;
    }
    /// <summary>
    /// Lists reservations for _date limited to the current location filter; that filter can only be
    /// changed in the register view.
    /// </summary>
    private async Task Reservations(int page)
    {
        var data = await _service.ReservationsAsync(_date, page, _location);
        Reset(); Button("Регистар на ресурси", "ResourceRegistryBack", () => Assets(0));
        Text(T("Резервации за ден") + ": " + _date, "ResourceDayLoaded");
        var date = Field("Датум YYYY-MM-DD", "ResourceReservationDate", _date, 10, false);
        // The typed date replaces _date as trimmed text and reloads page 0; it is not checked
        // here.
        Button("Прикажи ден", "ResourceDay", async () => { _date = date.Text.Trim(); await Reservations(0); });
        Text(T("Резервации за избраната локација; филтерот се менува во регистарот."));
        Recovery();
        // A new reservation starts with term selection, with no previous reservation.
        if (data.Value<bool>("canWrite") && WriteRecovery.PendingId(_scope) is null) Button("Нова резервација", "ResourceReservationCreate", () => Terms(null, 0));
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            DisplayReservation(row);
            Button("Отвори", "ResourceReservationOpen-" + row["id"], () => OpenReservation(row.Value<long>("id")));
        }
        if (((JArray)data["items"]!).Count == 0) Text(T("Нема записи."));
        if (page > 0) Button("Претходна", "ResourceReservationsPrevious", () => Reservations(page - 1));
        if (data.Value<bool>("hasMore")) Button("Следна", "ResourceReservationsNext", () => Reservations(page + 1));
        _dirty = false;
    }
    /// <summary>
    /// The state line shows released, confirmed when effective, or otherwise a notice that review
    /// is needed. Snapshot assets that have a matching equipment line also show its quantity and
    /// the asset's unit; the others show only a name.
    /// </summary>
    private void DisplayReservation(JObject row)
    {
        var snapshot = (JObject)row["snapshot"]!;
        Text(snapshot.Value<string>("termTitle") + " · " + row.Value<string>("start") + " – " + row.Value<string>("end"), "ResourceReservation-" + row["id"]);
        Text(T(row.Value<string>("state") == "released" ? "Ослободено" : row.Value<bool>("effective") ? "Потврдена резервација" : "Потребен е повторен преглед; стариот интервал останува зафатен"), "ResourceReservationState-" + row["id"]);
        foreach (var asset in ((JArray)snapshot["assets"]!).OfType<JObject>())
        {
            var line = ((JArray)snapshot["equipment"]!).OfType<JObject>().FirstOrDefault(e => e.Value<long>("id") == asset.Value<long>("id"));
            Text(Kind(asset.Value<string>("kind")!) + ": " + Name(asset) + (line is null ? "" : " · " + line["quantity"] + " " + asset["fields"]!["unit"]));
        }
    }
    /// <summary>
    /// Reallocation and release are offered only for reserved rows with write access and no pending
    /// write.
    /// </summary>
    private async Task OpenReservation(long id)
    {
        var data = await _service.GetAsync("reservation", id);
        var row = (JObject)data["item"]!;
        Reset(); Button("Назад", "ResourceReservationBack", () => Reservations(0)); DisplayReservation(row);
        Text(T("Промена или откажување на термин не ја ослободува автоматски старата резервација."));
        Button("Историја", "ResourceReservationHistory", () => History("reservation", row, 0));
        if (data.Value<bool>("canWrite") && row.Value<string>("state") == "reserved" && WriteRecovery.PendingId(_scope) is null)
        {
            Button("Прераспредели", "ResourceReservationEdit", () => Terms(row, 0));
            Button("Ослободи резервација", "ResourceReservationRelease", () => Terminal("reservation", row, "release"));
        }
    }
    /// <summary>
    /// Terms are filtered on the client, page by page: not archived, status scheduled, and, when
    /// reallocating, only the term of the previous reservation. A page can therefore show nothing
    /// even though hasMore offers the next page.
    /// </summary>
    private async Task Terms(JObject? previous, int page)
    {
        var data = await _service.TermsAsync(_date, page);
        Reset(); Button("Назад", "ResourceTermsBack", () => Reservations(0));
        var date = Field("Датум YYYY-MM-DD", "ResourceTermDate", _date, 10, false);
        Button("Прикажи термини", "ResourceTermsDay", async () => { _date = date.Text.Trim(); await Terms(previous, 0); });
        foreach (var term in ((JArray)data["items"]!).OfType<JObject>().Where(t => t.Value<string>("state") != "archived" && t.Value<string>("status") == "scheduled" && (previous is null || t.Value<long>("id") == previous.Value<long>("termId"))))
        {
            Text(term.Value<string>("title") + " · " + term["startTime"] + " – " + term["endTime"]);
            Button("Избери термин", "ResourceTerm-" + term["id"], () => ReservationEditor(previous, term));
        }
        if (page > 0) Button("Претходна", "ResourceTermsPrevious", () => Terms(previous, page - 1));
        if (data.Value<bool>("hasMore")) Button("Следна", "ResourceTermsNext", () => Terms(previous, page + 1));
        _dirty = false;
    }
    /// <summary>
    /// Loads all assets once. Location defaults to the previous snapshot's location, otherwise to
    /// the current filter, and the room and equipment controls below depend on that choice.
    /// </summary>
    private async Task ReservationEditor(JObject? previous, JObject term)
    {
        var assets = await _service.AllAssetsAsync();
        var locations = assets.Where(a => a.Value<string>("kind") == "location").ToList();
        Reset(); _editing = true; Button("Назад", "ResourceAllocationBack", () => Terms(previous, 0), true);
        Text(term.Value<string>("title") + " · " + term["date"] + " " + term["startTime"] + " – " + term["endTime"]);
        var location = Choice("Локација", "ResourceAllocationLocation", locations.Select(a => (a.Value<long>("id").ToString(), Name(a))), previous?["snapshot"]?["locationId"]?.ToString() ?? _location.ToString());
        var stock = new StackPanel { Spacing = 10 };
        _content.Children.Add(stock);
        ComboBox? room = null;
        var selections = new List<(JObject Asset, CheckBox Include, TextBox Quantity)>();
        // Rebuilds the room box and the equipment list for the selected location and empties
        // selections first, so a save reads only the current location's controls. Only equipment
        // whose condition is "available" is listed.
        void Render()
        {
            stock.Children.Clear(); selections.Clear();
            var chosen = locations.FirstOrDefault(a => a.Value<long>("id").ToString() == Selected(location));
            if (chosen is null) return;
            room = new ComboBox { Header = T("Просторија"), HorizontalAlignment = HorizontalAlignment.Stretch };
            AutomationProperties.SetAutomationId(room, "ResourceAllocationRoom");
            foreach (var a in assets.Where(a => a.Value<string>("kind") == "room" && a.Value<long>("locationId") == chosen.Value<long>("id"))) room.Items.Add(new ComboBoxItem { Content = Name(a), Tag = a.Value<long>("id").ToString() });
            // Preselects the previous room; for a new reservation the compared value is null,
            // which no tag equals, so no room is selected.
            room.SelectedItem = room.Items.OfType<ComboBoxItem>().FirstOrDefault(i => (string?)i.Tag == previous?.Value<long>("roomId").ToString());
            room.SelectionChanged += (_, _) => _dirty = true;
            stock.Children.Add(room);
            foreach (var a in assets.Where(a => a.Value<string>("kind") == "equipment" && a.Value<long>("locationId") == chosen.Value<long>("id") && a["fields"]!.Value<string>("condition") == "available"))
            {
                // Equipment already in the previous snapshot starts ticked with its old quantity;
                // other equipment starts unticked with quantity "1".
                var line = (previous?["snapshot"]?["equipment"] as JArray)?.OfType<JObject>().FirstOrDefault(e => e.Value<long>("id") == a.Value<long>("id"));
                var include = new CheckBox { Content = Name(a) + " · " + T("Вкупна количина") + ": " + a["fields"]!["quantity"], IsChecked = line is not null };
                AutomationProperties.SetAutomationId(include, "ResourceEquipment-" + a["id"]);
                include.Checked += (_, _) => _dirty = true; include.Unchecked += (_, _) => _dirty = true;
                stock.Children.Add(include);
                var quantity = new TextBox { Header = T("Барана количина"), MaxLength = 6, Text = line?["quantity"]?.ToString() ?? "1" };
                AutomationProperties.SetAutomationId(quantity, "ResourceEquipmentQuantity-" + a["id"]);
                quantity.TextChanged += (_, _) => _dirty = true;
                stock.Children.Add(quantity);
                selections.Add((a, include, quantity));
            }
        }
        // Switching location discards the ticks and quantities entered for the old location and
        // marks the form dirty.
        location.SelectionChanged += (_, _) => { Render(); _dirty = true; };
        Render();
        var reason = Field("Причина за промената", "ResourceAllocationReason", "", 1000);
        Button("Потврди резервација", "ResourceAllocationSave", async () =>
        {
            var place = Chosen(location, locations);
            // Throws when no location was rendered or no room is selected, so a reservation is
            // never sent without a room.
            var chosenRoom = room is null ? throw new AlmanacValueException() : Chosen(room, assets);
            var equipment = new JArray();
            // Only ticked lines are sent, each with id, revision and quantity; a quantity that is
            // not a whole number aborts the save.
            foreach (var item in selections.Where(s => s.Include.IsChecked == true))
            {
                if (!int.TryParse(item.Quantity.Text, out var quantity)) throw new AlmanacValueException();
                equipment.Add(new JObject { ["id"] = item.Asset["id"]!.DeepClone(), ["expectedRevision"] = item.Asset["revision"]!.DeepClone(), ["quantity"] = quantity });
            }
            // Term, location and room are each sent with the revision read when the editor opened.
            var values = new JObject
            {
                ["termId"] = term["id"]!.DeepClone(), ["expectedTermRevision"] = term["revision"]!.DeepClone(),
                ["locationId"] = place["id"]!.DeepClone(), ["expectedLocationRevision"] = place["revision"]!.DeepClone(),
                ["roomId"] = chosenRoom["id"]!.DeepClone(), ["expectedRoomRevision"] = chosenRoom["revision"]!.DeepClone(), ["equipment"] = equipment
            };
            var saved = await _service.SaveAsync("reservation", previous, values, reason.Text);
            _dirty = false;
            await OpenReservation(saved.Value<long>("id"));
        });
        _dirty = false;
    }
    /// <summary>
    /// Builds the view without awaiting anything and returns a completed task so it fits the
    /// Func&lt;Task&gt; buttons take. Confirm sends no values, only the command and reason, and
    /// then reopens the same record.
    /// </summary>
    private Task Terminal(string entity, JObject row, string command)
    {
        Reset();
        _editing = true;
        Text(T(command == "archive" ? "Архивирањето го задржува записот и неговата историја." : "Ослободувањето ја задржува историјата и ја враќа достапноста."));
        var reason = Field("Причина за промената", "ResourceTerminalReason", "", 1000);
        Button("Назад", "ResourceTerminalBack", entity == "asset" ? () => OpenAsset(row.Value<long>("id")) : () => OpenReservation(row.Value<long>("id")), true);
        Button("Потврди", "ResourceTerminalSave", async () =>
        {
            await _service.SaveAsync(entity, row, null, reason.Text, command);
            _dirty = false;
            if (entity == "asset") await OpenAsset(row.Value<long>("id"));
            else await OpenReservation(row.Value<long>("id"));
        });
        _dirty = false;
        return Task.CompletedTask;
    }
    /// <summary>
    /// before is 0 for the newest page; the server's nextBeforeId, when positive, becomes the
    /// cursor for the older page.
    /// </summary>
    private async Task History(string entity, JObject row, long before)
    {
        var data = await _service.HistoryAsync(entity, row, before);
        Reset();
        Button("Назад", "ResourceHistoryBack", entity == "asset" ? () => OpenAsset(row.Value<long>("id")) : () => OpenReservation(row.Value<long>("id")));
        foreach (var item in ((JArray)data["items"]!).OfType<JObject>())
        {
            Text(T("Верзија") + " " + item["revision"] + " · " + item["createdAt"] + " · " + T("Корисник") + " " + item["actorUserId"]);
            Text(T("Причина за промената") + ": " + item["reason"]);
            if (entity == "asset") DisplayAsset((JObject)item["snapshot"]!);
            else
            {
                // Works on a copy, so the fetched history item itself is not changed; only the
                // term title and times are shown.
                var value = (JObject)item["snapshot"]!.DeepClone();
                value["effective"] = false;
                value["holdsStock"] = value.Value<string>("state") == "reserved";
                Text(value["snapshot"]!.Value<string>("termTitle") + " · " + value["start"] + " – " + value["end"]);
            }
        }
        var next = data.Value<long>("nextBeforeId");
        if (next > 0) Button("Постара историја", "ResourceHistoryNext", () => History(entity, row, next));
        _dirty = false;
    }
}
