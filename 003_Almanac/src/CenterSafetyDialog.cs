/*
 * Builds one content dialog for viewing and maintaining a child's emergency contacts and safety
 * notices, redrawing a single shared StackPanel for each screen. Every user action goes through
 * Run, which allows one operation at a time through _busy, disables the host while a call is in
 * flight, and on failure replaces the screen with a reload button and an error bar. Without a
 * staff object the dialog starts at a paged children list that leads to records, editors,
 * archiving and history. With one it starts at a purpose choice that leads to a read-only staff
 * view. Unsaved input sets _dirty, which routes navigation and closing through a discard prompt,
 * and Invalidate, run after the dialog ends, sets _closed so later Run calls do nothing.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Automation;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

internal sealed class CenterSafetyDialog
{
    private readonly SchoolModuleNavigation _navigation;
    private readonly LanguageX _language;
    private readonly CenterSafetyService _service;
    private readonly JObject? _staff;
    private readonly StackPanel _content = new() { Spacing = 12, MinWidth = 420 };
    private readonly ContentControl _host = new();
    private readonly InfoBar _error = new() { IsClosable = false };
    private readonly ContentDialog _dialog;
    /// <summary>
    /// Recovery key built from the username, module name, company id and status action; Button and
    /// Recovery use it to ask WriteRecovery whether a write request is still pending.
    /// </summary>
    private readonly string _scope;
    /// <summary>
    /// Search text and scope persist between Children calls, so returning to the list keeps the
    /// last committed filter.
    /// </summary>
    private string _search = "", _state = "active";
    private bool _busy, _dirty, _closed, _editing;
    /// <summary>
    /// Records page last shown; Cancel, Back and Refresh use it to return to the same page.
    /// </summary>
    private int _page;
    private JObject? _child;
    private string T(string text) => KindergartenService.Translate(text, _language);
    internal CenterSafetyDialog(SchoolModuleNavigation navigation, LanguageX language, XamlRoot root, ElementTheme theme, JObject? staff = null)
    {
        _navigation = navigation; _language = language; _staff = staff;
        _service = new(navigation.User, navigation.School);
        // The key depends only on user and company, so a pending write blocks write buttons for
        // every child in this dialog, not just the one it was made for.
        _scope = WriteRecovery.Scope(navigation.User.Username, "almanac.kindergarten", new JObject { ["companyGuid"] = navigation.School.Company_ID, ["action"] = "center_safety_status" });
        var panel = new StackPanel { Spacing = 12 };
        panel.Children.Add(_error);
        _host.Content = _content;
        panel.Children.Add(_host);
        _dialog = new()
        {
            XamlRoot = root, RequestedTheme = theme,
            Title = T("Контакти и безбедносни напомени"),
            CloseButtonText = T("Затвори"),
            Content = new ScrollViewer { Content = panel, MaxHeight = 620 }
        };
        // While a call runs the close is refused outright; with unsaved input it is refused and a
        // discard prompt with no continuation is shown, whose confirm clears _dirty and hides the
        // dialog so the second Closing passes.
        _dialog.Closing += (_, a) =>
        {
            if (_busy) { a.Cancel = true; return; }
            if (_dirty) { a.Cancel = true; Discard(null); }
        };
    }
    internal async Task ShowAsync()
    {
        try
        {
            // The start screen depends on whether staff context was given, and it is loaded
            // through Run before the dialog is shown.
            await Run(_staff is null ? () => Children(0) : StaffIntro);
            await _dialog.ShowAsync();
        }
        finally { Invalidate(); }
    }
    /// <summary>
    /// Runs from ShowAsync's finally once the dialog has closed; setting _closed first makes any
    /// later button click return from Run without calling the service.
    /// </summary>
    internal void Invalidate()
    {
        _closed = true;
        _service.Invalidate();
        _child = null;
        _content.Children.Clear();
    }
    private void Reset() { _dirty = false; _editing = false; _content.Children.Clear(); }
    private void Text(string text, string? id = null)
    {
        var tb = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        if (id is not null) AutomationProperties.SetAutomationId(tb, id);
        _content.Children.Add(tb);
    }
    /// <summary>
    /// Write buttons start disabled while a pending request id exists for the scope. With unsaved
    /// input, a non-write click goes through Discard with its action as the continuation, while
    /// write clicks such as Save run directly, so saving never triggers the prompt.
    /// </summary>
    private Button Button(string title, string id, Func<Task> action, bool write = false)
    {
        var b = new Button { Content = T(title), IsEnabled = !write || WriteRecovery.PendingId(_scope) is null };
        AutomationProperties.SetAutomationId(b, id);
        b.Click += async (_, _) => { if (_dirty && !write) Discard(action); else await Run(action); };
        _content.Children.Add(b);
        return b;
    }
    /// <summary>
    /// Pass track false for fields whose edits should not count as unsaved input, such as the
    /// search box.
    /// </summary>
    private TextBox Field(string title, string id, int max, string value = "", bool multiline = false, bool track = true)
    {
        var box = new TextBox { Header = T(title), Text = value, MaxLength = max, AcceptsReturn = multiline, TextWrapping = multiline ? TextWrapping.Wrap : TextWrapping.NoWrap };
        AutomationProperties.SetAutomationId(box, id);
        box.TextChanged += (_, _) => { if (track) _dirty = true; };
        _content.Children.Add(box);
        return box;
    }
    private ComboBox Choice(string title, string id, (string Value, string Label)[] values, string selected, bool track = true)
    {
        var combo = new ComboBox { Header = T(title), HorizontalAlignment = HorizontalAlignment.Stretch };
        foreach (var v in values)
            combo.Items.Add(new ComboBoxItem { Tag = v.Value, Content = T(v.Label) });
        // The selected value must match one item's tag, otherwise First throws; this also
        // guarantees Selected later finds a selection.
        combo.SelectedItem = combo.Items.OfType<ComboBoxItem>().First(i => (string?)i.Tag == selected);
        AutomationProperties.SetAutomationId(combo, id);
        combo.SelectionChanged += (_, _) => { if (track) _dirty = true; };
        _content.Children.Add(combo);
        return combo;
    }
    private static string Selected(ComboBox c) => (string)((ComboBoxItem)c.SelectedItem).Tag!;
    private void Discard(Func<Task>? next)
    {
        // Only one prompt is shown at a time; a second request while one is visible is ignored.
        if (_content.Children.OfType<StackPanel>().Any(p => AutomationProperties.GetAutomationId(p) == "SafetyDiscardPrompt")) return;
        var panel = new StackPanel { Spacing = 8 };
        AutomationProperties.SetAutomationId(panel, "SafetyDiscardPrompt");
        panel.Children.Add(new TextBlock { Text = T("Има незачуван внес. Да се отфрли?"), TextWrapping = TextWrapping.Wrap });
        var stay = new Button { Content = T("Продолжи со внесот") };
        stay.Click += (_, _) => _content.Children.Remove(panel);
        panel.Children.Add(stay);
        var discard = new Button { Content = T(next is null ? "Отфрли и затвори" : "Отфрли и продолжи") };
        AutomationProperties.SetAutomationId(discard, "SafetyDiscardConfirm");
        discard.Click += async (_, _) =>
        {
            // _dirty is cleared before Hide so the Closing handler lets the close through; with a
            // continuation, Run draws the next screen instead.
            _dirty = false;
            if (next is null) _dialog.Hide();
            else await Run(next);
        };
        panel.Children.Add(discard);
        // Inserted at the top and above the current form, so "stay" removes only the prompt and
        // leaves the typed input in place.
        _content.Children.Insert(0, panel);
    }
    private async Task Run(Func<Task> action)
    {
        // Guards against overlapping clicks and against work after Invalidate.
        if (_busy || _closed) return;
        _busy = true;
        _host.IsEnabled = false;
        _error.IsOpen = false;
        try { await action(); }
        catch (Exception error)
        {
            // While an editor or archive form is open, failures the service classes as editable
            // keep the form so the user can correct it; any other failure replaces the screen with
            // a single reload button.
            if (!_editing || !CenterSafetyService.EditableFailure(error))
            {
                Reset();
                _child = null;
                Button("Освежи", "SafetyReload", _staff is null
                    ? new Func<Task>(() => Children(0))
                    : StaffIntro);
                // Only the administrative path offers the pending-request status check after a
                // failure.
                if (_staff is null) Recovery();
            }
            _error.Message = PortalErrorLocalization.Message(error, _language);
            _error.Severity = InfoBarSeverity.Error;
            _error.IsOpen = true;
        }
        finally
        {
            _busy = false;
            _host.IsEnabled = true;
        }
    }
    /// <summary>
    /// Shows the uncertainty note and a status button only while a request id is pending. After
    /// StatusAsync, a cleared id returns to the first children page; otherwise the screen is
    /// redrawn and Recovery calls itself, so the button is offered again.
    /// </summary>
    private void Recovery()
    {
        var request = WriteRecovery.PendingId(_scope);
        if (request is null) return;
        Text(T("Исходот е неизвесен. Не испраќај ново барање."));
        Button("Провери статус", "SafetyStatus", async () =>
        {
            await _service.StatusAsync(request);
            if (WriteRecovery.PendingId(_scope) is null) await Children(0);
            else { Reset(); Text(T("Сè уште нема потврден исход.")); Recovery(); }
        });
    }
    private async Task Children(int page)
    {
        // The service call finishes before Reset, so the old screen stays until fresh data arrives
        // or Run's catch replaces it.
        var data = await _service.ChildrenAsync(_search, page, _state);
        Reset(); _child = null;
        Text(T("Контакт за итен случај не е овластување за преземање дете."));
        var search = Field("Пребарај дете", "SafetySearch", 100, _search, track: false);
        var state = Choice("Опфат", "SafetyChildrenState", [("active", "Неархивирани"), ("all", "Сите")], _state, false);
        // Filter values are committed only when this button is pressed, and the search always
        // restarts at page 0.
        Button("Пребарај", "SafetySearchButton", async () => { _search = search.Text; _state = Selected(state); _dirty = false; await Children(0); });
        Recovery();
        foreach (var child in ((JArray)data["items"]!).OfType<JObject>())
        {
            Text(child.Value<string>("name") + (child.Value<bool>("archived") ? " · " + T("Архивирано") : ""));
            // Each button's closure captures its own child object, and records always open at page
            // 0.
            Button("Отвори", "SafetyChild-" + child["id"], () => Records(child, 0));
        }
        if (((JArray)data["items"]!).Count == 0) Text(T("Нема записи."));
        if (page > 0) Button("Претходна", "SafetyChildrenPrevious", () => Children(page - 1));
        if (data.Value<bool>("hasMore")) Button("Следна", "SafetyChildrenNext", () => Children(page + 1));
        _dirty = false;
    }
    private async Task Records(JObject child, int page)
    {
        var data = await _service.ReadAsync(child, page);
        // _child is taken from the response rather than the argument, so later paging and history
        // use the server's current copy.
        Reset(); _child = (JObject)data["child"]!; _page = page;
        Button("Назад", "SafetyChildrenBack", () => Children(0));
        Text(_child.Value<string>("name")!, "SafetyChildName");
        Text(T("Контакт за итен случај не е овластување за преземање дете."));
        Recovery();
        // Create buttons appear only when the response grants write access and the child is not
        // archived.
        if (data.Value<bool>("canWrite") && !_child.Value<bool>("archived"))
        {
            Button("Нов контакт за итен случај", "SafetyContactCreate", () => { Editor(data, null, "contact"); return Task.CompletedTask; }, true);
            Button("Нова безбедносна напомена", "SafetyNoticeCreate", () => { Editor(data, null, "notice"); return Task.CompletedTask; }, true);
        }
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            Display(row, false);
            Text(T(row.Value<string>("state") == "archived" ? "Архивирано" : row.Value<bool>("effectiveForStaff") ? "Одобрено за денешен наставнички приказ" : "Не е тековно одобрено за наставнички приказ"), "SafetySharing-" + row["id"]);
            // A record reviewed against an older child revision gets a review note; for example
            // personRevision 3 against child revision 4 shows it.
            if (row.Value<long>("personRevision") != _child.Value<long>("revision"))
                Text(T("Детскиот запис е променет. Потребен е нов управен преглед."));
            if (data.Value<bool>("canWrite") && row.Value<string>("state") == "active")
            {
                // Editing needs a non-archived child, but archiving an active row is offered even
                // when the child is archived.
                if (!_child.Value<bool>("archived")) Button("Промени", "SafetyEdit-" + row["id"], () => { Editor(data, row, row["fields"]!.Value<string>("kind")!); return Task.CompletedTask; }, true);
                Button("Архивирај", "SafetyArchive-" + row["id"], () => { Archive(data, row); return Task.CompletedTask; }, true);
            }
            Button("Историја", "SafetyHistory-" + row["id"], () => History(_child, row, 0));
        }
        if (((JArray)data["items"]!).Count == 0)
            Text(T("Нема одобрени контакти или напомени во овој опфат. Обратете се во управата."));
        if (page > 0) Button("Претходна", "SafetyRecordsPrevious", () => Records(_child, page - 1));
        if (data.Value<bool>("hasMore")) Button("Следна", "SafetyRecordsNext", () => Records(_child, page + 1));
        Button("Освежи", "SafetyRecordsRefresh", () => Records(_child, _page));
    }
    /// <summary>
    /// With staff true, the source reference, private note and review date are left out, so the
    /// staff view shows only the shared fields.
    /// </summary>
    private void Display(JObject row, bool staff)
    {
        var fields = (JObject)row["fields"]!;
        if (fields.Value<string>("kind") == "contact")
        {
            Text(fields.Value<string>("name")!, "SafetyContactName-" + row["id"]);
            Text(T("Однос со детето") + ": " + fields.Value<string>("relation"));
            Text(T("Телефон") + ": " + fields.Value<string>("phone"), "SafetyPhone-" + row["id"]);
            var backup = fields.Value<string>("backupPhone");
            if (!string.IsNullOrEmpty(backup)) Text(T("Дополнителен телефон") + ": " + backup);
            Text(T("Приоритет") + ": " + fields["priority"]);
        }
        else
        {
            Text(fields.Value<string>("title")!, "SafetyNoticeTitle-" + row["id"]);
            // Any category other than the three known ones is labelled as other.
            var category = fields.Value<string>("category") switch { "allergy" => "Алергија", "mobility" => "Движење и пристапност", "safety" => "Безбедност", _ => "Друго" };
            Text(T(category));
            Text(fields.Value<string>("staffText")!, "SafetyNoticeText-" + row["id"]);
        }
        // An empty or missing validTo is shown as having no end date.
        Text(T("Важи од") + ": " + fields.Value<string>("validFrom") + " · " + T("Важи до") + ": " + (string.IsNullOrEmpty(fields.Value<string>("validTo")) ? T("Без краен датум") : fields.Value<string>("validTo")!));
        if (!staff)
        {
            Text(T("Извор / референца") + ": " + fields.Value<string>("sourceRef"));
            var note = fields.Value<string>("privateNote");
            if (!string.IsNullOrEmpty(note)) Text(T("Приватна управна белешка") + ": " + note, "SafetyPrivateNote-" + row["id"]);
            var reviewed = fields.Value<string>("reviewedOn");
            if (!string.IsNullOrEmpty(reviewed)) Text(T("Прегледано на") + ": " + reviewed);
        }
    }
    /// <summary>
    /// A null row means a new record with empty defaults; an existing row prefills every control
    /// from its fields. The controls dictionary is keyed by wire key so Save can copy the text
    /// fields directly.
    /// </summary>
    private void Editor(JObject data, JObject? row, string kind)
    {
        Reset(); _editing = true;
        var child = (JObject)data["child"]!;
        var fields = row?["fields"] as JObject ?? new JObject();
        Text(child.Value<string>("name")!);
        Text(T("Внесете само неопходни податоци од одобрен извор."));
        Text(T("За новата верзија повторно одобрете наставнички приказ. Без одобрување таа останува приватна."));
        var controls = new Dictionary<string, TextBox>();
        void textField(string key, string title, int max, bool multiline = false)
            => controls[key] = Field(title, "SafetyField-" + key, max, fields.Value<string>(key) ?? "", multiline);
        ComboBox? category = null, priority = null;
        if (kind == "contact")
        {
            textField("name", "Име на контактот", 150); textField("relation", "Однос со детето", 100); textField("phone", "Телефон", 40); textField("backupPhone", "Дополнителен телефон", 40);
            // Priorities 1 through 9 are offered as strings, defaulting to "1"; a stored numeric
            // priority is read as its string so it matches a tag.
            priority = Choice("Приоритет", "SafetyPriority", Enumerable.Range(1, 9).Select(i => (i.ToString(), i.ToString())).ToArray(), fields.Value<string>("priority") ?? "1");
        }
        else
        {
            category = Choice("Категорија", "SafetyCategory", [("safety", "Безбедност"), ("allergy", "Алергија"), ("mobility", "Движење и пристапност"), ("other", "Друго")], fields.Value<string>("category") ?? "safety");
            textField("title", "Наслов на напомената", 150); textField("staffText", "Минимална напомена за постапување", 1000, true);
        }
        CalendarDatePicker datePicker(string key, string title, bool optional)
        {
            var value = fields.Value<string>(key);
            // Stored dates must be in yyyy-MM-dd or ParseExact throws; a missing validFrom
            // defaults to the server's businessDate, while a missing validTo stays empty.
            var picker = new CalendarDatePicker
            {
                Header = T(title),
                Date = !string.IsNullOrEmpty(value)
                    ? new DateTimeOffset(DateTime.ParseExact(value, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
                    : (optional ? null : DateTimeOffset.ParseExact(data.Value<string>("businessDate")!, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
            };
            ValueControls.Apply(picker, _language);
            AutomationProperties.SetAutomationId(picker, "SafetyDate-" + key);
            picker.DateChanged += (_, _) => _dirty = true;
            _content.Children.Add(picker);
            return picker;
        }
        var from = datePicker("validFrom", "Важи од", false);
        var to = datePicker("validTo", "Важи до (незадолжително)", true);
        textField("sourceRef", "Извор / референца", 200);
        textField("privateNote", "Приватна управна белешка", 1000, true);
        var approveText = T("Го прегледав внесот денес и одобрувам приказ кај доделените наставници");
        // Approval always starts unchecked, so each saved version needs explicit re-approval to be
        // shown to staff.
        var share = new CheckBox
        {
            Content = new TextBlock { Text = approveText, TextWrapping = TextWrapping.Wrap, MaxWidth = 380 },
            IsChecked = false
        };
        AutomationProperties.SetName(share, approveText);
        AutomationProperties.SetAutomationId(share, "SafetyShareApprove");
        share.Checked += (_, _) => _dirty = true;
        share.Unchecked += (_, _) => _dirty = true;
        _content.Children.Add(share);
        Text(T("Контакт за итен случај не е овластување за преземање дете."));
        var reason = Field("Причина", "SafetyReason", 1000, multiline: true);
        Button("Зачувај", "SafetySave", async () =>
        {
            // Missing start date or reason throws AlmanacValueException into Run's catch, which
            // decides whether the form survives.
            if (from.Date is null || string.IsNullOrWhiteSpace(reason.Text)) throw new AlmanacValueException(false);
            // Checking approval stamps reviewedOn with today's businessDate; otherwise the
            // previous review date, or an empty string, is kept.
            var input = new JObject { ["kind"] = kind, ["validFrom"] = AlmanacValues.WireDate(from.Date), ["validTo"] = to.Date is null ? "" : AlmanacValues.WireDate(to.Date), ["reviewedOn"] = share.IsChecked == true ? data.Value<string>("businessDate") : (fields.Value<string>("reviewedOn") ?? ""), ["shareWithStaff"] = share.IsChecked == true };
            // The text fields are added to the input under their wire keys.
            foreach (var field in controls) input[field.Key] = field.Value.Text;
            // Priority is sent as an integer; the ComboBox holds it as a string tag.
            if (kind == "contact") input["priority"] = int.Parse(Selected(priority!), System.Globalization.CultureInfo.InvariantCulture);
            else input["category"] = Selected(category!);
            // The archive form passes true in this last argument, and here a null row stands for
            // creation.
            await _service.SaveAsync(row, input, reason.Text, false);
            // After a successful save the list restarts at page 0 so the new or changed record is
            // shown.
            await Records(child, 0);
        }, true);
        // Cancel is a non-write button, so with unsaved input it asks through the discard prompt
        // first.
        Button("Откажи", "SafetyEditCancel", () => Records(child, _page));
        _dirty = false;
    }
    /// <summary>
    /// Sets _editing so a correctable failure, such as an empty reason, keeps this form instead of
    /// resetting the screen.
    /// </summary>
    private void Archive(JObject data, JObject row)
    {
        Reset(); _editing = true; Text(T("Архивирањето го повлекува наставничкиот приказ и ја зачувува историјата."));
        var reason = Field("Причина", "SafetyArchiveReason", 1000, multiline: true);
        Button("Архивирај", "SafetyArchiveConfirm", async () =>
        {
            if (string.IsNullOrWhiteSpace(reason.Text)) throw new AlmanacValueException(false);
            await _service.SaveAsync(row, null, reason.Text, true); await Records((JObject)data["child"]!, 0);
        }, true);
        Button("Откажи", "SafetyArchiveCancel", () => Records((JObject)data["child"]!, _page));
        _dirty = false;
    }
    /// <summary>
    /// History pages by record id: 0 asks for the newest entries, and "older" passes the response's
    /// nextBeforeId.
    /// </summary>
    private async Task History(JObject child, JObject row, long before)
    {
        var data = await _service.HistoryAsync(child, row, before);
        Reset();
        Button("Назад", "SafetyHistoryBack", () => Records(child, _page));
        foreach (var item in ((JArray)data["items"]!).OfType<JObject>())
        {
            var detailAt = AlmanacValues.DisplayInstant(item.Value<string>("at"), _language);
            var detailRevision = T("Верзија");
            var detailRevNo = item["revision"]?.ToString();
            // Any command other than create or update is labelled as archived.
            var detailChange = item.Value<string>("command") switch { "create" => "Создадено", "update" => "Променето", _ => "Архивирано" };
            Text(detailAt + " · " + detailRevision + ": " + detailRevNo + " · " + T(detailChange));
            Text(item.Value<string>("reason")!);
            // Each snapshot is drawn with the full administrative fields, including the private
            // note.
            Display((JObject)item["snapshot"]!, false);
        }
        if (data.Value<bool>("hasMore")) Button("Постари записи", "SafetyHistoryMore", () => History(child, row, data.Value<long>("nextBeforeId")));
    }
    /// <summary>
    /// The purpose choice is untracked, so switching it never triggers the discard prompt.
    /// </summary>
    private Task StaffIntro()
    {
        Reset();
        Text(T("Овој приказ содржи само тековно одобрени минимални податоци. Пристапот се евидентира."));
        var purpose = Choice("Цел на прегледот", "SafetyPurpose", [("preparation", "Подготовка за денешниот час"), ("incident", "Постапување по настан на денешниот час")], "preparation", false);
        // The translated label, not the tag, is sent as the purpose.
        Button("Прикажи одобрени податоци", "SafetyStaffRead", () => StaffRead(T(Selected(purpose) is "preparation" ? "Подготовка за денешниот час" : "Постапување по настан на денешниот час")));
        _dirty = false;
        return Task.CompletedTask;
    }
    private async Task StaffRead(string purpose)
    {
        // The staff view cannot work without the staff context, so it fails through Run with an
        // access error.
        var source = _staff ?? throw new DesktopAccessException();
        var data = await _service.StaffAsync(
            source.Value<string>("date")!,
            source.Value<long>("termId"),
            source.Value<long>("childId"),
            source.Value<string>("staffScope")!,
            purpose);
        Reset();
        Text(data["child"]!.Value<string>("name")!, "SafetyStaffChildName");
        Text(T("Контакт за итен случај не е овластување за преземање дете."));
        // Contacts come before notices, then lower priority first, with no priority counted as
        // 100, then by id. For example, contact priority 2 id 9, contact priority 1 id 12 and
        // notice id 3 are shown as contact 12, contact 9, then notice 3.
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>()
            .OrderBy(r => r["fields"]!.Value<string>("kind") != "contact" ? 1 : 0)
            .ThenBy(r => r["fields"]!.Value<int?>("priority") ?? 100)
            .ThenBy(r => r.Value<long>("id")))
            Display(row, true);
        if (((JArray)data["items"]!).Count == 0)
            Text(T("Нема одобрени контакти или напомени во овој опфат. Обратете се во управата."));
        // Refresh repeats the request with the same purpose text.
        Button("Освежи", "SafetyStaffRefresh", () => StaffRead(purpose));
    }
}
