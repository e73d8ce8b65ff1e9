/*
 * Runs a modal dialog for recording child visits at a center. It lists today's bookings so an
 * arrival can be recorded, and it lists open visits or visits for one day. An opened visit can get
 * a departure; owner and director roles can also correct a departure or void a closed visit. Every
 * button click goes through Run, which sets a busy flag, disables the controls and turns any
 * exception into a localized error line. Each loader calls Reset, awaits CenterVisitService,
 * refills the controls while _loading is set, then calls Baseline. A write needs Preview, then the
 * confirm box and a reason, then Save; unsaved edits hold navigation and closing behind a
 * stay-or-discard panel that keeps the deferred action in _pending.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Foundation;

namespace Almanac;

internal sealed class CenterVisitsDialog
{
    private readonly CenterVisitService _service;
    private readonly LanguageX _language;
    private readonly ContentDialog _dialog;
    /// <summary>
    /// Recovery key built from the username, the module name and a JSON object with the company and
    /// action. It is passed to WriteRecovery.PendingId; a non-null result disables Save and enables
    /// the Recover button.
    /// </summary>
    private readonly string _scope;
    /// <summary>
    /// True for the Owner and Direktor roles only. It decides which commands the combo box offers
    /// and which command Get preselects for a visit that is not open.
    /// </summary>
    private readonly bool _director;
    private readonly StackPanel _body = new() { Spacing = 10, MinWidth = 600 };
    private readonly StackPanel _rows = new() { Spacing = 8 };
    private readonly StackPanel _summary = new() { Spacing = 8 };
    private readonly StackPanel _previewSummary = new() { Spacing = 8 };
    private readonly StackPanel _discardPanel = new() { Spacing = 8 };
    private readonly TextBlock _error = new() { TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
    private readonly ComboBox _source = new() { MinWidth = 420 };
    private readonly ComboBox _guardian = new() { MinWidth = 420 };
    private readonly ComboBox _command = new() { MinWidth = 300 };
    private readonly TextBox _basis = new() { MaxLength = 250 };
    private readonly TextBox _sha = new() { MaxLength = 64 };
    private readonly TextBox _reason = new() { MaxLength = 1000 };
    private readonly CheckBox _identity = new();
    private readonly CheckBox _confirm = new();
    private readonly CalendarDatePicker _day = new();
    /// <summary>
    /// Each button is captioned, wired to Run and added to the layout by Wire or Button in the
    /// constructor.
    /// </summary>
    private readonly Button _sources = new(), _nextSources = new(), _open = new(), _dayList = new(),
        _nextList = new(), _previewButton = new(), _save = new(), _history = new(), _nextHistory = new(),
        _recover = new(), _stay = new(), _discard = new();
    /// <summary>
    /// _busy covers one running action. _closed is set by Invalidate, after which every loader
    /// returns right after its await. _loading mutes Changed while code fills controls.
    /// </summary>
    private bool _busy, _closed, _loading;
    /// <summary>
    /// _canWrite is refreshed from every response's canWrite flag. _dirty is true while the editor
    /// fingerprint differs from the baseline taken after the last load.
    /// </summary>
    private bool _canWrite, _dirty;
    /// <summary>
    /// Lets the Hide issued by a discarded close pass the Closing handler instead of being
    /// cancelled and prompted again.
    /// </summary>
    private bool _closingDiscard;
    /// <summary>
    /// Each cursor holds nextBeforeId from the last page when hasMore was true, else 0; 0 disables
    /// the matching Next button.
    /// </summary>
    private long _sourceCursor, _listCursor, _historyCursor;
    /// <summary>
    /// _listMode lets Next continue the same list kind. _baseline and _lastEditor are
    /// EditorFingerprint strings.
    /// </summary>
    private string _listMode = "open", _businessDate = "", _baseline = "", _lastEditor = "";
    /// <summary>
    /// _view is the last GetAsync response for the opened visit. _preview is the last PreviewAsync
    /// response, and it is the object Save submits.
    /// </summary>
    private JObject? _view, _preview;
    /// <summary>
    /// Deferred navigation or close action; it runs only when the user picks discard.
    /// </summary>
    private Func<Task>? _pending;

    /// <summary>
    /// Every caption in the dialog passes through this, using the language given to the
    /// constructor.
    /// </summary>
    private string T(string text) => KindergartenService.Translate(text, _language);
    private static void Id(DependencyObject c, string id) => AutomationProperties.SetAutomationId(c, id);
    /// <summary>
    /// Tag of the selected command item; when nothing is selected it falls back to "arrive".
    /// </summary>
    private string Command => (_command.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "arrive";

    internal CenterVisitsDialog(SchoolModuleNavigation n, LanguageX language,
        XamlRoot root, ElementTheme theme)
    {
        _language = language;
        _service = new(n.User, n.School);
        _director = n.School.Role is global::root.User_Role.Owner or global::root.User_Role.Direktor;
        _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten", new JObject
            { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_visit_status" });
        _body.Children.Add(_error);
        Text(_body, T("Посети, пристигнување и заминување"));
        Text(_body, T("Пристигнување не означува присуство на час. Секоја посета има сопствено заминување со повторно проверено овластување. Отворени посети од претходен ден не се затвораат автоматски."));
        // Заминувањето никогаш не смее да зависи од денешен датум: затвореното работно
        // време или заборавениот корисник оставаат посета на денот на пристигнување.
        Button(_sources, "Избери денешна резервација", "VisitSources",
            () => Navigate(() => Sources()));
        Button(_nextSources, "Следни резервации", "VisitNextSources",
            () => Navigate(() => Sources(_sourceCursor)));
        Button(_open, "Сите отворени посети", "VisitOpenList", () => Navigate(() => List("open")));
        _day.Header = T("Датум"); ValueControls.Apply(_day, language); Id(_day, "VisitDay"); _body.Children.Add(_day);
        Button(_dayList, "Посети за избраниот ден", "VisitDayList", () => Navigate(() => List("day")));
        Button(_nextList, "Следни посети", "VisitNextList", () => Navigate(() => List(_listMode, _listCursor)));
        _source.Header = T("Резервација за пристигнување"); Id(_source, "VisitSource"); _body.Children.Add(_source);
        _command.Header = T("Постапка за посета"); Id(_command, "VisitCommand");
        // Non-directors keep only arrive and depart. SelectCommand uses Single, so it may only ask
        // for tags kept here; Get picks correct_departure only when _director is true.
        foreach (var option in new[] { ("arrive", "Пристигна"), ("depart", "Замина со овластен преземач"), ("correct_departure", "Исправка на евидентиран преземач"), ("void_closed", "Поништи затворена тест/погрешна посета") }
                     .Where(o => _director || o.Item1 is "arrive" or "depart"))
            _command.Items.Add(new ComboBoxItem { Tag = option.Item1, Content = T(option.Item2) });
        _command.SelectedIndex = 0; _body.Children.Add(_command);
        _guardian.Header = T("Тековно овластен преземач"); Id(_guardian, "VisitGuardian"); _body.Children.Add(_guardian);
        _identity.Content = T("Лично го проверив идентитетот на избраниот преземач");
        Id(_identity, "VisitIdentityConfirmed"); _body.Children.Add(_identity);
        Field(_basis, "Референца на основата за исправка", "VisitBasis");
        Field(_sha, "SHA-256 на евидентираната основа", "VisitBasisSha");
        Field(_reason, "Причина", "VisitReason");
        _confirm.Content = T("Ги прегледав посетата, тековното овластување и последиците");
        Id(_confirm, "VisitConfirm"); _body.Children.Add(_confirm);
        Button(_previewButton, "Прегледај постапка за посета", "VisitPreview", Preview);
        Button(_save, "Потврди постапка за посета", "VisitSave", Save);
        Button(_history, "Историја на посетата", "VisitHistory", () => Navigate(() => History()));
        Button(_nextHistory, "Следна историја", "VisitNextHistory", () => Navigate(() => History(_historyCursor)));
        Button(_recover, "Провери незавршено барање", "VisitRecover", () => Navigate(Recover));
        Text(_discardPanel, T("Има незачувани измени. Останете или изречно отфрлете ги."));
        // Keeps the edits and leaves _dirty true, so the next navigation or close asks again.
        Wire(_stay, "Остани", "VisitStay", () =>
        {
            // Продолжуваме на уредувањето. Ненаменет Escape повторно го отвора своето
            // согласување, без да чека скриен ContentDialog дугме.
            _pending = null;
            _discardPanel.Visibility = Visibility.Collapsed;
            return Task.CompletedTask;
        });
        // The pending action is copied before it is cleared, so it runs once. _dirty is cleared
        // first, so a close action is not held back again by the Closing handler.
        Wire(_discard, "Отфрли измени", "VisitDiscard", async () =>
        {
            var pending = _pending;
            _pending = null;
            _dirty = false;
            _discardPanel.Visibility = Visibility.Collapsed;
            if (pending is not null) await pending();
        });
        _discardPanel.Children.Add(_stay); _discardPanel.Children.Add(_discard);
        _discardPanel.Visibility = Visibility.Collapsed; _body.Children.Add(_discardPanel);
        _body.Children.Add(_summary); _body.Children.Add(_previewSummary); _body.Children.Add(_rows);
        // Editor controls feed Changed. _confirm only calls Enable, so ticking it does not clear
        // the preview it confirms.
        _source.SelectionChanged += (_, _) => Changed(); _command.SelectionChanged += (_, _) => Changed();
        _guardian.SelectionChanged += (_, _) => Changed(); _basis.TextChanged += (_, _) => Changed(); _sha.TextChanged += (_, _) => Changed();
        _identity.Checked += (_, _) => Changed(); _identity.Unchecked += (_, _) => Changed();
        _reason.TextChanged += (_, _) => Changed(); _confirm.Checked += (_, _) => Enable();
        _confirm.Unchecked += (_, _) => Enable();
        _dialog = new() { Title = T("Посети, пристигнување и заминување"), XamlRoot = root,
            RequestedTheme = theme, Content = new ScrollViewer { Content = _body, MaxHeight = 680 },
            CloseButtonText = T("Затвори") };
        // Затвори/Escape минува низ истиот guard како и Back/навигацијата, без да го
        // напушти модалот кога има менувања или системска операција.
        _dialog.Closing += (_, args) =>
        {
            // An invalidated dialog, or the discard path hiding it, passes through. A running
            // operation cancels the close with no prompt, and a clean editor closes at once.
            if (_closed || _closingDiscard) return;
            if (_busy) { args.Cancel = true; return; }
            if (!_dirty) return;
            args.Cancel = true;
            // Stored close action: it sets _closingDiscard so the Hide below is let through.
            _pending = () => { _closingDiscard = true; _dialog.Hide(); return Task.CompletedTask; };
            _discardPanel.Visibility = Visibility.Visible;
        };
        // Sets the first enabled and visible state before anything has loaded.
        Enable();
    }

    private void Field(TextBox box, string caption, string id)
    {
        box.Header = T(caption); Id(box, id); _body.Children.Add(box);
    }
    /// <summary>
    /// Routing the click through Run gives every button the same busy guard and error display.
    /// </summary>
    private void Wire(Button b, string caption, string id, Func<Task> action)
    {
        b.Content = T(caption); Id(b, id); b.Click += async (_, _) => await Run(action);
    }
    /// <summary>
    /// Controls are appended in call order, so the order of calls in the constructor sets the
    /// layout order.
    /// </summary>
    private void Button(Button b, string caption, string id, Func<Task> action)
    { Wire(b, caption, id, action); _body.Children.Add(b); }
    private static void Text(StackPanel panel, string text, string? id = null)
    {
        var box = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        if (id is not null) Id(box, id);
        panel.Children.Add(box);
    }

    /// <summary>
    /// Compact JSON of the editable state, compared as a string. An untouched arrive form gives
    /// ["arrive",-1,-1,false,"","",""]. The confirm box is left out.
    /// </summary>
    private string EditorFingerprint() => new JArray(
        Command, _source.SelectedIndex, _guardian.SelectedIndex, _identity.IsChecked == true,
        _basis.Text, _sha.Text, _reason.Text).ToString(Newtonsoft.Json.Formatting.None);
    private void Baseline() { _baseline = _lastEditor = EditorFingerprint(); _dirty = false; }
    /// <summary>
    /// Also unchecks confirm, so a confirmation never carries over to a new or failed preview.
    /// </summary>
    private void ClearPreview() { _preview = null; _confirm.IsChecked = false; _previewSummary.Children.Clear(); }
    /// <summary>
    /// Events that leave the fingerprint unchanged are ignored. Any real change drops the preview.
    /// Typing a field back to its loaded value makes _dirty false again, but the preview is still
    /// cleared.
    /// </summary>
    private void Changed()
    {
        if (_loading) return;
        var fp = EditorFingerprint();
        if (fp == _lastEditor) return;
        _lastEditor = fp; _dirty = fp != _baseline; ClearPreview(); Enable();
    }
    /// <summary>
    /// When the editor is clean, the action runs now. Otherwise it waits in _pending for the
    /// discard button.
    /// </summary>
    private Task Navigate(Func<Task> action)
    {
        if (!_dirty) return action();
        _pending = action; _discardPanel.Visibility = Visibility.Visible;
        return Task.CompletedTask;
    }
    /// <summary>
    /// Visibility follows the command. Arrive shows the booking list. Depart and correct_departure
    /// show the guardian and identity box. Correct_departure and void_closed show the basis fields.
    /// </summary>
    private void Enable()
    {
        bool ready = !_busy && !_closed;
        bool arriving = Command == "arrive";
        bool departing = Command is "depart" or "correct_departure";
        bool correction = Command is "correct_departure" or "void_closed";
        _source.Visibility = arriving ? Visibility.Visible : Visibility.Collapsed;
        _guardian.Visibility = _identity.Visibility = departing ? Visibility.Visible : Visibility.Collapsed;
        _basis.Visibility = _sha.Visibility = correction ? Visibility.Visible : Visibility.Collapsed;
        foreach (var control in new Control[] { _source, _guardian, _command, _basis, _sha, _reason, _identity, _confirm, _day })
            control.IsEnabled = ready;
        _sources.IsEnabled = _open.IsEnabled = _dayList.IsEnabled = ready; _nextSources.IsEnabled = ready && _sourceCursor > 0;
        _nextList.IsEnabled = ready && _listCursor > 0; _nextHistory.IsEnabled = ready && _historyCursor > 0
            && _view is not null; _history.IsEnabled = ready && _view is not null; _recover.IsEnabled = ready && WriteRecovery.PendingId(_scope) is not null;
        // && binds tighter than ||, so the departing check applies only to the branch for a visit
        // that is already opened. Arrive needs a selected booking. Depart needs an open visit, and
        // the other commands need a closed one. Void_closed on a closed visit needs no guardian,
        // while depart also needs a guardian and the identity box.
        _previewButton.IsEnabled = ready && ((arriving && _source.SelectedItem is ComboBoxItem)
            || (!arriving && _view?["item"]?.Value<string>("state") == (Command == "depart" ? "open" : "closed"))
            && (!departing || (_guardian.SelectedItem is ComboBoxItem && _identity.IsChecked == true)));
        // Save also stays off while a recovery id is pending, so a new request is not sent before
        // the outcome of the earlier one is known.
        _save.IsEnabled = ready && _canWrite && _preview is not null && _confirm.IsChecked == true
            && !string.IsNullOrWhiteSpace(_reason.Text) && WriteRecovery.PendingId(_scope) is null;
        _stay.IsEnabled = _discard.IsEnabled = ready;
    }
    /// <summary>
    /// Clicks during a running action or after close are dropped. A failure clears the preview and
    /// confirm, then shows the localized message. The finally block re-enables the controls whether
    /// or not the action threw.
    /// </summary>
    private async Task Run(Func<Task> action)
    {
        if (_busy || _closed) return;
        _busy = true; _error.Text = ""; Enable();
        try { await action(); } catch (Exception ex) { ClearPreview(); _error.Text = PortalErrorLocalization.Message(ex, _language); }
        finally { _busy = false; Enable(); }
    }

    /// <summary>
    /// The first SourcesAsync call is used only for Header; its items are not shown. The picker is
    /// then set to the business date and the open list is loaded. The dialog opens only if not
    /// invalidated meanwhile, and it is always invalidated once it returns.
    /// </summary>
    internal async Task ShowAsync()
    {
        await Run(async () =>
        {
            var result = await _service.SourcesAsync(0);
            if (_closed) return;
            Header(result);
            _day.Date = AlmanacValues.PickerDate(_businessDate);
            await List("open");
        });
        if (!_closed) await _dialog.ShowAsync();
        Invalidate();
    }
    /// <summary>
    /// After this, loaders still awaiting the service return early and Run refuses new actions.
    /// </summary>
    internal void Invalidate()
    {
        _closed = true; _service.Invalidate(); _preview = _view = null;
        _rows.Children.Clear(); _summary.Children.Clear(); Enable();
    }
    /// <summary>
    /// Clears under _loading so Changed stays silent. The finally block records the emptied editor
    /// as the clean baseline. The source and list cursors are left for their loaders to set.
    /// </summary>
    private void Reset()
    {
        _loading = true;
        try
        {
            _view = _preview = null; _source.Items.Clear(); _guardian.Items.Clear();
            _identity.IsChecked = _confirm.IsChecked = false; _basis.Text = _sha.Text = _reason.Text = "";
            _summary.Children.Clear();
            _previewSummary.Children.Clear(); _rows.Children.Clear(); _historyCursor = 0; _dirty = false;
            _pending = null;
            _discardPanel.Visibility = Visibility.Collapsed;
        }
        finally { _loading = false; Baseline(); }
    }
    /// <summary>
    /// Runs on every response so permission and business date stay current. The picker is filled
    /// only when empty, so a date the user chose is kept.
    /// </summary>
    private void Header(JObject response)
    {
        _canWrite = response.Value<bool>("canWrite");
        _businessDate = response.Value<string>("businessDate")!;
        if (_day.Date is null) _day.Date = AlmanacValues.PickerDate(_businessDate);
    }
    /// <summary>
    /// Single throws if no item, or more than one, carries the tag; Run then shows the error.
    /// </summary>
    private void SelectCommand(string command) => _command.SelectedItem = _command.Items.OfType<ComboBoxItem>()
        .Single(i => i.Tag?.ToString() == command);
    /// <summary>
    /// Each booking item is kept as the DataContext of its entry, and Fields later reads it.
    /// Baseline runs again after the load because selecting "arrive" changes the fingerprint that
    /// Reset recorded.
    /// </summary>
    private async Task Sources(long before = 0)
    {
        Reset();
        var response = await _service.SourcesAsync(before);
        if (_closed) return;
        Header(response);
        _loading = true;
        try
        {
            SelectCommand("arrive");
            foreach (var item in ((JArray)response["items"]!).OfType<JObject>())
            {
                _source.Items.Add(new ComboBoxItem
                {
                    Content = $"{item.Value<string>("childName")} · {item.Value<string>("termName")} · {item.Value<string>("startTime")}–{item.Value<string>("endTime")} · #{item.Value<long>("bookingId")}",
                    DataContext = item
                });
            }
            _sourceCursor = response.Value<bool>("hasMore") ? response.Value<long>("nextBeforeId") : 0;
        }
        finally { _loading = false; }
        Baseline();
        Text(_summary, T("Изберете резервација. Полниот договор, периодот, ресурсите и отворената посета повторно се проверуваат при преглед."));
    }
    /// <summary>
    /// The date comes from the picker, else the business date, else today. It is read before Reset,
    /// which leaves the picker alone.
    /// </summary>
    private async Task List(string mode, long before = 0)
    {
        string date = AlmanacValues.WireDate(_day.Date);
        if (string.IsNullOrEmpty(date))
            date = _businessDate.Length > 0 ? _businessDate : AlmanacValues.WireDate(AlmanacValues.TodayForPicker);
        Reset();
        var response = await _service.PageAsync(mode, date, before);
        if (_closed) return;
        Header(response);
        _listMode = mode; _listCursor = response.Value<bool>("hasMore") ? response.Value<long>("nextBeforeId") : 0;
        Text(_summary, T(mode == "open" ? "Сите отворени посети" : "Посети за избраниот ден") + " · " + response.Value<string>("date"));
        foreach (var item in ((JArray)response["items"]!).OfType<JObject>())
        {
            Text(_rows, Describe(item));
            long id = item.Value<long>("id");
            var open = new Button();
            // Each Open button captures its own id. It goes through Navigate, so unsaved edits
            // prompt first.
            Wire(open, "Отвори", $"VisitOpen-{id}", () => Navigate(() => Get(id))); _rows.Children.Add(open);
        }
        Text(_rows, T("Вчитани посети") + ": " + ((JArray)response["items"]!).Count, "VisitListCount");
    }
    private string State(string? state) => T(state switch { "open" => "Во центарот", "closed" => "Заминато", "voided" => "Поништена затворена посета", _ => "Непознат статус" });
    /// <summary>
    /// Requires payload.source.child.name. A missing node throws inside the loader, and Run reports
    /// it.
    /// </summary>
    private string Describe(JObject item) => $"#{item.Value<long>("id")} · {item["payload"]!["source"]!["child"]!.Value<string>("name")} · {item.Value<string>("arrivalDate")} · {State(item.Value<string>("state"))} · r{item.Value<int>("revision")}";
    private string Attendance(JToken status) => T(status.ToString() switch { "present" => "Присутно", "absent" => "Отсутно", "announced" => "Најавено отсуство", "conflict" => "Присуството бара управно усогласување", _ => "Нема внесено присуство" });
    private void Stamp(string caption, JToken stamp)
    {
        Text(_summary, $"{T(caption)}: {stamp.Value<string>("localTime")} · #{stamp.Value<int>("actorUserId")}");
        if (stamp["recipient"] is JObject recipient)
            Text(_summary, $"{T("Преземач")}: {recipient.Value<string>("name")} · #{recipient.Value<long>("id")} · {T("Ревизија")} {recipient.Value<int>("policyRevision")}");
    }
    /// <summary>
    /// _view is set before the controls are filled, so Enable can test the visit state. An open
    /// visit selects depart. Any other state selects correct_departure for directors and depart for
    /// others. For a non-director with a closed visit, Preview stays disabled because depart needs
    /// state "open".
    /// </summary>
    private async Task Get(long id)
    {
        Reset();
        var response = await _service.GetAsync(id);
        if (_closed) return;
        Header(response);
        _view = response; _loading = true;
        try
        {
            var item = (JObject)response["item"]!;
            SelectCommand(item.Value<string>("state") == "open" ? "depart"
                : (_director ? "correct_departure" : "depart"));
            // The guardian JSON is kept as DataContext; Fields sends its id, revision and
            // policyRevision.
            foreach (var guardian in ((JArray)response["guardians"]!).OfType<JObject>())
                _guardian.Items.Add(new ComboBoxItem
                {
                    Content = $"{guardian.Value<string>("name")} · #{guardian.Value<long>("id")} · r{guardian.Value<int>("policyRevision")}",
                    DataContext = guardian
                });
            Text(_summary, Describe(item), "VisitItemState");
            var payload = item["payload"]!;
            Text(_summary, $"{T("Резервација")}: #{item.Value<long>("bookingId")} · {payload["source"]!["term"]!.Value<string>("name")}");
            Text(_summary, $"{T("Локација")}: {payload["source"]!["location"]!.Value<string>("name")}");
            Stamp("Пристигна", payload["arrival"]!);
            if (payload["departure"] is JObject departure)
            {
                Stamp("Замина", departure);
                Text(_summary, $"{T("Присуство на час при заминување")}: {Attendance(departure["attendance"]!["status"]!)}");
            }
            if (payload["lastCorrection"] is JObject correction)
                Stamp("Последна исправка на преземач", correction);
            if (payload["voidBasis"] is JObject voided)
                Stamp("Поништена затворена посета", voided);
            Text(_summary, T("Тековно присуство на час") + ": " + Attendance(response["attendance"]!["status"]!), "VisitClassAttendance");
            // This shows only for an open visit with no current guardians.
            if (item.Value<string>("state") == "open" && ((JArray)response["guardians"]!).Count == 0)
                Text(_summary, T("Нема тековно овластен преземач. Посетата останува отворена до управно усогласување; нема автоматско заминување."));
        }
        finally { _loading = false; }
        // Records the filled form, including the preselected command, as clean.
        Baseline();
    }
    /// <summary>
    /// Builds the request data for the current command and throws AlmanacValueException(false) when
    /// a needed selection is missing. The expected revisions are the values the user saw when the
    /// list loaded. The SHA is trimmed and uppercased, so " ab12 " becomes "AB12". The result comes
    /// from CenterVisitContract.Fields.
    /// </summary>
    private JObject Fields()
    {
        var command = Command;
        var data = new JObject();
        if (command == "arrive")
        {
            var selected = (_source.SelectedItem as ComboBoxItem)?.DataContext as JObject
                ?? throw new AlmanacValueException(false);
            data["bookingId"] = selected.Value<long>("bookingId"); data["childId"] = selected.Value<long>("childId");
            data["expectedBookingRevision"] = selected.Value<int>("bookingRevision");
            data["expectedChildRevision"] = selected.Value<int>("childRevision");
        }
        else if (command is "depart" or "correct_departure")
        {
            var guardian = (_guardian.SelectedItem as ComboBoxItem)?.DataContext as JObject
                ?? throw new AlmanacValueException(false);
            data["guardianId"] = guardian.Value<long>("id");
            data["expectedGuardianRevision"] = guardian.Value<int>("revision");
            data["expectedPolicyRevision"] = guardian.Value<int>("policyRevision");
            data["identityConfirmed"] = _identity.IsChecked == true;
        }
        if (command is "correct_departure" or "void_closed")
        {
            data["basisReference"] = _basis.Text.Trim();
            data["basisSha256"] = _sha.Text.Trim().ToUpperInvariant();
        }
        return CenterVisitContract.Fields(command, data);
    }
    /// <summary>
    /// The preview is cleared first, so a failed call leaves none behind. Fields runs before the
    /// opened-visit check, so a missing selection is reported first. Arrive sends 0 for both id and
    /// revision, and other commands send the opened visit's id and revision.
    /// </summary>
    private async Task Preview()
    {
        ClearPreview();
        string command = Command; var item = _view?["item"];
        var fields = Fields();
        if (command != "arrive" && item is null) throw new AlmanacValueException(false);
        var response = await _service.PreviewAsync(command, fields,
            command == "arrive" ? 0 : item!.Value<long>("id"), command == "arrive" ? 0 : item!.Value<int>("revision"));
        if (_closed) return;
        Header(response); _preview = response;
        Text(_previewSummary, T("Тековната посета и овластувањето се проверени. Прегледајте и потврдете ја постапката."), "VisitPreviewReady");
        if (response["proposal"]?["recipient"] is JObject r)
            Text(_previewSummary, $"{T("Преземач")}: {r.Value<string>("name")}");
        if (response["proposal"]?["source"] is JObject s)
            Text(_previewSummary, $"{s["child"]!.Value<string>("name")} · {s["term"]!.Value<string>("name")} · {s["location"]!.Value<string>("name")}");
    }
    /// <summary>
    /// This repeats the conditions Enable checks, then submits the stored preview with the trimmed
    /// reason. Afterwards the saved visit is reloaded by the id in the response, so the form shows
    /// its new revision and an empty, clean editor.
    /// </summary>
    private async Task Save()
    {
        if (_preview is null || _confirm.IsChecked != true || WriteRecovery.PendingId(_scope) is not null)
            throw new AlmanacValueException(false);
        var response = await _service.SaveAsync(_preview, _reason.Text.Trim(), true);
        if (_closed) return; _dirty = false;
        await Get(response["item"]!.Value<long>("id"));
    }
    /// <summary>
    /// Only _rows is replaced, so the visit summary stays in view. Any command other than the three
    /// named ones gets the void label.
    /// </summary>
    private async Task History(long before = 0)
    {
        if (_view?["item"] is not JObject current) throw new AlmanacValueException(false);
        var response = await _service.HistoryAsync(current.Value<long>("id"), before);
        if (_closed) return; _rows.Children.Clear();
        _historyCursor = response.Value<bool>("hasMore") ? response.Value<long>("nextBeforeId") : 0;
        foreach (var item in ((JArray)response["items"]!).OfType<JObject>())
        {
            string command = item.Value<string>("command") switch { "arrive" => "Пристигна", "depart" => "Замина", "correct_departure" => "Исправка на евидентиран преземач", _ => "Поништена затворена посета" };
            Text(_rows, $"#{item.Value<long>("id")} · r{item.Value<int>("revision")} · {T(command)} · {item.Value<string>("createdAtUtc")}");
            Text(_rows, item.Value<string>("reason") ?? "");
        }
    }
    /// <summary>
    /// Does nothing without a pending id. A completed status loads the visit named in the receipt.
    /// Any other status only adds a notice, and the controls stay as they are.
    /// </summary>
    private async Task Recover()
    {
        string? id = WriteRecovery.PendingId(_scope);
        if (id is null) return;
        var response = await _service.StatusAsync(id);
        if (_closed) return;
        if (response.Value<string>("status") == "completed")
        { _dirty = false; await Get(response["receipt"]!["item"]!.Value<long>("id")); }
        else Text(_summary, T("Исходот сè уште не е потврден. Не испраќајте ново барање."));
    }
}
