/*
 * Shows kindergarten class-change notices in a single dialog whose content panel is rebuilt for
 * each screen. Users in the Owner, Direktor or Manager roles list source lessons by kind, open an
 * editor to preview, publish or withdraw a notice, and view recipients or change history; everyone
 * else sees their own notices and can acknowledge reading them. Every action goes through Run,
 * which allows one task at a time, disables the content while it works and reports failures in the
 * InfoBar. Writes are refused while WriteRecovery reports a pending id for this dialog's scope,
 * and a status check is offered instead.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;
using root;

namespace Almanac;

internal sealed class CenterNoticeDialog
{
    private readonly CenterNoticeService _service;
    private readonly LanguageX _language;
    private readonly ContentDialog _dialog;
    private readonly StackPanel _content = new() { Spacing = 12, MinWidth = 440 };
    private readonly ContentControl _host = new();
    private readonly InfoBar _error = new() { IsClosable = false };
    private readonly bool _manager;
    private readonly string _scope;
    /// <summary>
    /// _busy is true only while Run is awaiting work; _closed is set by Invalidate and never
    /// cleared, so later clicks and late results are ignored; _dirty marks unsaved editor input and
    /// is cleared by Reset or by confirming a discard.
    /// </summary>
    private bool _busy, _closed, _dirty;
    /// <summary>
    /// _kind switches between "schedule" and "makeup" and only affects the manager listing;
    /// _preview holds the latest preview response that Publish sends, and _item is the listing row
    /// being edited.
    /// </summary>
    private string _kind = "schedule"; private JObject? _preview, _item; private CalendarDatePicker? _from, _until;
    private TextBox? _reason; private CheckBox? _confirm; private Button? _publish, _withdraw; private StackPanel? _projection;
    private string T(string text) => KindergartenService.Translate(text, _language);

    internal CenterNoticeDialog(SchoolModuleNavigation n, LanguageX language, XamlRoot root, ElementTheme theme)
    {
        _service = new(n.User, n.School); _language = language;
        _manager = n.School.Role is global::root.User_Role.Owner or global::root.User_Role.Direktor or global::root.User_Role.Manager;
        // The scope key combines the user, company and action, and every pending-write check in
        // this dialog uses it.
        _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten", new JObject { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_notice_status" });
        _host.Content = new ScrollViewer { Content = _content, MaxHeight = 580 };
        var panel = new StackPanel { Spacing = 10 };
        panel.Children.Add(_error); panel.Children.Add(_host);
        _dialog = new()
        {
            XamlRoot = root, RequestedTheme = theme,
            Title = T("Известувања за часови"),
            CloseButtonText = T("Затвори"), Content = panel
        };
        // Closing is cancelled while work runs; with unsaved input it is cancelled and the discard
        // prompt is shown with no follow-up, so confirming it clears _dirty and hides the dialog,
        // and that second close passes through.
        _dialog.Closing += (_, e) =>
        {
            if (_busy) { e.Cancel = true; return; }
            if (_dirty) { e.Cancel = true; Discard(null); }
        };
    }

    internal async Task ShowAsync()
    {
        // The first page loads before the dialog appears; Run catches load failures, so the dialog
        // still opens showing the error. It is skipped if Invalidate ran meanwhile, and the
        // finally block ensures the instance cannot be reused after closing.
        try { await Run(() => Home(0)); if (!_closed) await _dialog.ShowAsync(); }
        finally { Invalidate(); }
    }
    internal void Invalidate() { _closed = true; _service.Invalidate(); Reset(); }
    /// <summary>
    /// Clearing the editor references lets Enable and Preview detect that the editor is gone and
    /// leave removed controls alone.
    /// </summary>
    private void Reset() { _content.Children.Clear(); _preview = _item = null; _from = _until = null; _reason = null; _confirm = null; _publish = _withdraw = null; _projection = null; _dirty = false; }
    private void Text(Panel panel, string text, string? id = null) { var block = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true }; if (id is not null) AutomationProperties.SetAutomationId(block, id); panel.Children.Add(block); }
    /// <summary>
    /// Clicks are ignored while busy or closed; buttons marked as navigation show the discard
    /// prompt first when input is unsaved, and run the action only after confirmation.
    /// </summary>
    private Button Button(Panel panel, string text, string id, Func<Task> action, bool navigation = false)
    {
        var button = new Button { Content = T(text) }; AutomationProperties.SetAutomationId(button, id); panel.Children.Add(button);
        async void handle(object sender, RoutedEventArgs e)
        {
            if (_busy || _closed) return;
            if (navigation && _dirty) Discard(action); else await Run(action);
        }
        button.Click += handle;
        return button;
    }
    private void Discard(Func<Task>? next)
    {
        // Only one discard prompt exists at a time, found by its automation id among the content's
        // panels.
        if (_content.Children.OfType<StackPanel>().Any(p => AutomationProperties.GetAutomationId(p) == "NoticeDiscard")) return;
        var prompt = new StackPanel { Spacing = 8 }; AutomationProperties.SetAutomationId(prompt, "NoticeDiscard");
        Text(prompt, T("Има незачуван внес. Да се отфрли?"));
        var keep = new Button { Content = T("Продолжи со внесот") };
        keep.Click += (_, _) => _content.Children.Remove(prompt); prompt.Children.Add(keep);
        var exit = new Button { Content = T(next is null ? "Отфрли и затвори" : "Отфрли и продолжи"), }; AutomationProperties.SetAutomationId(exit, "NoticeDiscardConfirm");
        // _dirty is cleared before hiding or running the next step so the Closing handler does not
        // show the prompt again; the prompt is inserted at the top and "keep" simply removes it.
        exit.Click += async (_, _) => { _dirty = false; if (next is null) _dialog.Hide(); else await Run(next); }; prompt.Children.Add(exit); _content.Children.Insert(0, prompt);
    }
    private async Task Run(Func<Task> work)
    {
        // Re-entrant calls are dropped rather than queued, so a second click during a request does
        // nothing.
        if (_closed || _busy) return;
        _busy = true; _host.IsEnabled = false; _error.IsOpen = false;
        try { await work(); }
        catch (Exception ex) { var keep = _dirty && WriteRecovery.PendingId(_scope) is null; if (!keep) Reset(); DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, ex); _error.Message = PortalErrorLocalization.Message(ex, _language); _error.Severity = InfoBarSeverity.Error; _error.IsOpen = true; if (!keep) { Button(_content, "Освежи", "NoticeReload", () => Home(0)); Recovery(); } }
        finally { _busy = false; _host.IsEnabled = true; Enable(); }
    }
    /// <summary>
    /// Adds nothing when no write is pending. A "completed" status is shown as a receipt only once
    /// the pending id has cleared; otherwise the screen is reset and the check button is added
    /// again.
    /// </summary>
    private void Recovery()
    {
        var id = WriteRecovery.PendingId(_scope); if (id is null) return;
        Text(_content, T("Исходот е неизвесен. Не испраќај ново барање."));
        Button(_content, "Провери статус", "NoticeStatus", async () =>
        {
            var status = await _service.StatusAsync(id);
            if (status.Value<string>("status") == "completed" && WriteRecovery.PendingId(_scope) is null) Committed((JObject)status["receipt"]!);
            else { Reset(); Text(_content, T("Сè уште нема потврден исход.")); Recovery(); }
        });
    }
    private async Task Home(int page)
    {
        // Managers page through sources of the current kind; other users page through their own
        // notices. Page numbers start at zero.
        var data = _manager ? await _service.OptionsAsync(_kind, page) : await _service.ReadAsync(page);
        // The dialog may have closed during the request, so the result is dropped instead of drawn
        // into a dead dialog.
        if (_closed) return;
        Reset(); Text(_content, T("Известувања за часови"), "NoticeListLoaded"); Text(_content, T("Потврдата за читање не е согласност, потпис или потврда за присуство."));
        Recovery();
        // The button names the other kind; clicking flips _kind and reloads from page zero.
        if (_manager) Button(_content, _kind == "schedule" ? "Известувања за надоместување" : "Известувања за откажување", "NoticeKind", async () => { _kind = _kind == "schedule" ? "makeup" : "schedule"; await Home(0); });
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            var panel = new StackPanel { Spacing = 8 }; _content.Children.Add(panel);
            if (_manager)
            {
                Text(panel, row.Value<string>("adminTitle") + " · #" + row.Value<long>("sourceId") + " · " + State(row.Value<string>("noticeState")!));
                Text(panel, T("Деца") + ": " + row.Value<int>("childCount") + " · " + T("Наставници") + ": " + row.Value<int>("staffCount"));
                Button(panel, "Прегледај известување", "NoticeSource-" + _kind + "-" + row.Value<long>("sourceId"), () => Editor(row, data.Value<bool>("canPublish")));
                // A noticeId above zero means a notice already exists for this source; the
                // revision captured here is passed on to the recipients view.
                if (row.Value<long>("noticeId") > 0)
                {
                    var noticeId = row.Value<long>("noticeId"); var revision = row.Value<int>("noticeRevision");
                    Button(panel, "Примачи и читање", "NoticeRecipients-" + noticeId, () => Recipients(noticeId, revision, 0));
                    Button(panel, "Историја на промени", "NoticeHistory-" + noticeId, () => History(noticeId, 0));
                }
                continue;
            }
            if (row.Value<long>("childId") > 0) Text(panel, row.Value<string>("childName") ?? "");
            Projection(panel, (JObject)row["public"]!);
            // Only a string seenAtUtc counts as read, so a missing or JSON null value shows the
            // row as unread.
            var seen = row["seenAtUtc"] is not null && row["seenAtUtc"]!.Type == JTokenType.String;
            Text(panel, T(seen ? "Прочитано" : "Непрочитано"), "NoticeSeenState-" + row.Value<long>("id") + "-" + row.Value<long>("childId"));
            if (seen) Text(panel, AlmanacValues.DisplayInstant(row.Value<string>("seenAtUtc")!, _language));
            else if (row.Value<bool>("canAcknowledge"))
            {
                // The handler checks for a pending write again because one can appear after the
                // button was drawn; the receipt screen appears only if the dialog is still open.
                var acknowledge = Button(panel, "Потврди дека прочитав", "NoticeSeen-" + row.Value<long>("id") + "-" + row.Value<long>("childId"), async () => { if (WriteRecovery.PendingId(_scope) is not null) throw new AlmanacValueException(false); var receipt = await _service.SeenAsync(row); if (!_closed) Committed(receipt); });
                acknowledge.IsEnabled = WriteRecovery.PendingId(_scope) is null;
            }
        }
        if (((JArray)data["items"]!).Count == 0) Text(_content, T("Нема достапни известувања."));
        if (page > 0) Button(_content, "Претходна", "NoticePrevious", () => Home(page - 1));
        // The next button appears only when the server reports more rows; previous appears on any
        // page after zero.
        if (data.Value<bool>("hasMore")) Button(_content, "Следна", "NoticeNext", () => Home(page + 1));
    }
    /// <summary>
    /// Builds the editor synchronously. Both dates default to today, and the back button counts as
    /// navigation so unsaved input triggers the discard prompt.
    /// </summary>
    private Task Editor(JObject row, bool writable)
    {
        Reset(); _item = row; Text(_content, row.Value<string>("adminTitle") ?? "", "NoticeEditorLoaded"); Button(_content, "Назад", "NoticeBack", () => Home(0), true);
        _from = new CalendarDatePicker { Header = T("Важи од"), Date = AlmanacValues.TodayForPicker };
        _until = new CalendarDatePicker { Header = T("Важи до"), Date = AlmanacValues.TodayForPicker };
        ValueControls.Apply(_from, _language); ValueControls.Apply(_until, _language);
        AutomationProperties.SetAutomationId(_from, "NoticeValidFrom"); AutomationProperties.SetAutomationId(_until, "NoticeValidUntil");
        _content.Children.Add(_from); _content.Children.Add(_until);
        _from.DateChanged += (_, _) => Changed(); _until.DateChanged += (_, _) => Changed();
        _reason = new TextBox { Header = T("Причина"), MaxLength = 1000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
        AutomationProperties.SetAutomationId(_reason, "NoticeReason");
        // Typing a reason marks input unsaved but, unlike a date change, keeps the current preview
        // and confirmation.
        _reason.TextChanged += (_, _) => { _dirty = true; Enable(); }; _content.Children.Add(_reason);
        Button(_content, "Прегледај примачи и содржина", "NoticePreview", Preview);
        _projection = new StackPanel { Spacing = 8 }; _content.Children.Add(_projection);
        _confirm = new CheckBox { Content = T("Ги прегледав содржината и примачите"), IsChecked = false }; AutomationProperties.SetAutomationId(_confirm, "NoticeConfirm");
        _confirm.Checked += (_, _) => Enable(); _confirm.Unchecked += (_, _) => Enable(); _content.Children.Add(_confirm);
        if (writable)
        {
            _publish = Button(_content, "Објави известување", "NoticePublish", Publish);
            // Withdraw is offered only for an existing notice in the published, scheduled or
            // expired state, and only when the listing allowed publishing.
            if (row.Value<long>("noticeId") > 0 && row.Value<string>("noticeState") is "published" or "scheduled" or "expired")
                _withdraw = Button(_content, "Повлечи известување", "NoticeWithdraw", Withdraw);
        }
        Enable(); Recovery(); return Task.CompletedTask;
    }
    /// <summary>
    /// A date change invalidates the preview and unticks the confirmation, so the user has to
    /// preview again before publishing.
    /// </summary>
    private void Changed() { _dirty = true; _preview = null; _projection?.Children.Clear(); if (_confirm is not null) _confirm.IsChecked = false; Enable(); }
    /// <summary>
    /// Both writes need idle state, a ticked confirmation, a non-blank reason and no pending write;
    /// publish also needs a preview whose canPublish is true, while withdraw needs no preview.
    /// </summary>
    private void Enable() { var valid = !_busy && _confirm?.IsChecked == true && !string.IsNullOrWhiteSpace(_reason?.Text) && WriteRecovery.PendingId(_scope) is null; if (_publish is not null) _publish.IsEnabled = valid && _preview?.Value<bool>("canPublish") == true; if (_withdraw is not null) _withdraw.IsEnabled = valid; }
    private async Task Preview()
    {
        // Both dates must be set.
        if (_item is null || _from?.Date is null || _until?.Date is null) throw new AlmanacValueException(false);
        // The old preview is cleared before the request, so a failed request leaves no stale
        // preview behind.
        _preview = null; _projection?.Children.Clear(); if (_confirm is not null) _confirm.IsChecked = false;
        var preview = await _service.PreviewAsync(_item.Value<string>("sourceKind")!, _item.Value<long>("sourceId"), _item.Value<long>("noticeId"), AlmanacValues.WireDate(_from.Date), AlmanacValues.WireDate(_until.Date));
        // A null projection panel means Reset ran while waiting, so the result is discarded.
        if (_closed || _projection is null) return;
        _preview = preview; Projection(_projection, (JObject)preview["public"]!); Text(_projection, T("Деца") + ": " + ((JArray)preview["childTargets"]!).Count, "NoticePreviewLoaded");
        foreach (var child in ((JArray)preview["childTargets"]!).OfType<JObject>()) Text(_projection, child.Value<string>("name") ?? "");
        Text(_projection, T("Наставници") + ": " + ((JArray)preview["staffTargetIds"]!).Count);
    }
    private async Task Publish()
    {
        // Enable's checks are repeated here because the button state can lag behind the form.
        if (_preview is null || _confirm?.IsChecked != true || string.IsNullOrWhiteSpace(_reason?.Text) || WriteRecovery.PendingId(_scope) is not null) throw new AlmanacValueException(false);
        var receipt = await _service.PublishAsync(_preview, _reason!.Text);
        if (!_closed) Committed(receipt);
    }
    private async Task Withdraw()
    {
        if (_item is null || _confirm?.IsChecked != true || string.IsNullOrWhiteSpace(_reason?.Text) || WriteRecovery.PendingId(_scope) is not null) throw new AlmanacValueException(false);
        // The revision sent is the one read from the listing row when the editor opened.
        var receipt = await _service.WithdrawAsync(_item.Value<long>("noticeId"), _item.Value<int>("noticeRevision"), _reason!.Text);
        if (!_closed) Committed(receipt);
    }
    private void Committed(JObject receipt) { Reset(); Text(_content, T("Известувањето е обработено") + " · #" + receipt.Value<long>("id"), "NoticeCommitted"); Text(_content, T("Потврдата за читање не е согласност, потпис или потврда за присуство.")); Button(_content, "Назад", "NoticeBack", () => Home(0)); }
    private async Task History(long id, long before)
    {
        // History pages by cursor: the first call passes 0 and each next page passes the server's
        // nextBeforeId, so there is no previous button.
        var data = await _service.HistoryAsync(id, before); if (_closed) return; Reset(); Text(_content, T("Историја на промени"), "NoticeHistoryLoaded"); Button(_content, "Назад", "NoticeBack", () => Home(0));
        // Only the "publish" command is labelled as published; any other command is labelled as
        // withdrawn.
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>()) Text(_content, "#" + row.Value<long>("eventId") + " · " + row.Value<int>("revision") + " · " + T(row.Value<string>("command") == "publish" ? "Објавено" : "Повлечено") + " · " + AlmanacValues.DisplayInstant(row.Value<string>("atUtc")!, _language) + " · " + row.Value<string>("reason"));
        if (data.Value<bool>("hasMore")) Button(_content, "Следна", "NoticeHistoryNext", () => History(id, data.Value<long>("nextBeforeId")));
    }
    private async Task Recipients(long id, int revision, int page)
    {
        // Unlike history, recipients page by index, and every page re-sends the same notice
        // revision.
        var data = await _service.RecipientsAsync(id, revision, page); if (_closed) return; Reset(); Text(_content, T("Примачи и читање"), "NoticeRecipientsLoaded"); Text(_content, T("Достапноста во апликацијата не докажува доставена е-пошта или СМС.")); Button(_content, "Назад", "NoticeBack", () => Home(0));
        // Role values other than Teacher and Student are labelled as parent; the seen time is
        // appended only when seenAtUtc is a string.
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>()) Text(_content, "#" + row.Value<int>("userId") + " · " + T(row.Value<int>("role") == (int)User_Role.Teacher ? "Наставник" : row.Value<int>("role") == (int)User_Role.Student ? "Дете" : "Родител") + " · " + row.Value<string>("childName") + " · " + State(row.Value<string>("state")!) + (row["seenAtUtc"]is not null&&row["seenAtUtc"]!.Type==JTokenType.String?" · "+AlmanacValues.DisplayInstant(row.Value<string>("seenAtUtc")!,_language):""));
        Text(_content, T("Без активна сметка") + ": " + ((JArray)data["targetsWithoutActiveAccount"]!).Count);
        if (page > 0) Button(_content, "Претходна", "NoticeRecipientsPrevious", () => Recipients(id, revision, page - 1));
        if (data.Value<bool>("hasMore")) Button(_content, "Следна", "NoticeRecipientsNext", () => Recipients(id, revision, page + 1));
    }
    /// <summary>
    /// Renders the change kind, the original lesson with its current status and, when the
    /// projection has a target object, the replacement lesson with its status.
    /// </summary>
    private void Projection(Panel panel, JObject projection)
    {
        // Dates must be exactly yyyy-MM-dd; ParseExact throws on anything else, and Run turns that
        // into an error.
        void Clock(string label, JObject row) { Text(panel, T(label) + ": " + AlmanacValues.DisplayDate(DateOnly.ParseExact(row.Value<string>("date")!, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None), _language) + " · " + row.Value<string>("startTime") + " – " + row.Value<string>("endTime")); }
        // "cancel" and "reschedule" get their own labels; any other changeKind is shown with the
        // makeup label.
        Text(panel, T(projection.Value<string>("changeKind") == "cancel" ? "Откажување" : projection.Value<string>("changeKind") == "reschedule" ? "Презакажување" : "Надоместување"));
        Clock("Стар час", (JObject)projection["source"]!); Text(panel, State(projection.Value<string>("currentSourceStatus")!));
        if (projection["target"] is JObject target) { Clock("Заменски час", target); Text(panel, State(projection.Value<string>("currentTargetStatus")!)); }
    }
    /// <summary>
    /// Unknown states fall through to a generic needs-checking label instead of throwing.
    /// </summary>
    private string State(string state) => T(state switch
    {
        "published"=>"Објавено","scheduled"=>"Закажано","completed"=>"Одржано","cancelled"=>"Откажан","archived"=>"Архивирано","withdrawn"=>"Повлечено","expired"=>"Истечено","unpublished"=>"Необјавено","unavailable"=>"Недостапно","seen"=>"Прочитано","read_only"=>"Само преглед","assistance_required"=>"Потребна е помош од родител","not_seen"=>"Непрочитано",_=>"Потребна е проверка"
    });
}
