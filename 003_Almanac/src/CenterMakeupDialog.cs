/*
 * Runs a dialog in which a user picks a cancelled kindergarten session, ticks pending children,
 * chooses a replacement term, previews the service's plan and saves it with a reason. Every screen
 * is rebuilt inside _content by calling Reset and then the Text and Button helpers. Each action
 * goes through Run, which blocks re-entry and, on any exception, replaces the screen with a reload
 * button, a recovery notice and an error bar. _dirty guards closing and navigation behind a
 * discard prompt, and _closed, set once ShowAsync ends, makes late async results and clicks do
 * nothing.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Foundation;

namespace Almanac;

/// <summary>
/// Once ShowAsync has returned, _closed stays true, so Run and every button ignore further work;
/// showing the dialog again needs a new instance.
/// </summary>
internal sealed class CenterMakeupDialog
{
    private readonly CenterMakeupService _service;
    private readonly LanguageX _language;
    private readonly ContentDialog _dialog;
    private readonly StackPanel _content = new() { Spacing = 12, MinWidth = 440 };
    private readonly ContentControl _host = new();
    private readonly InfoBar _error = new() { IsClosable = false };
    /// <summary>
    /// Maps booking id to its checkbox on the source screen; Preview sends the keys of checked
    /// boxes, and a duplicate pending id makes Add throw into Run's error view.
    /// </summary>
    private readonly Dictionary<long, CheckBox> _children = new();
    private readonly string _scope;
    /// <summary>
    /// _busy blocks overlapping actions, _closed is set only by Invalidate, and _dirty marks child,
    /// target or reason edits not yet saved or discarded.
    /// </summary>
    private bool _busy, _closed, _dirty;
    /// <summary>
    /// Survives Reset, so paging and reloads keep the chosen filter.
    /// </summary>
    private bool _all;
    /// <summary>
    /// Cancellation id of the source screen last built; Reset leaves it, and Preview reads it.
    /// </summary>
    private long _source;
    /// <summary>
    /// Whole PlanAsync response; cleared on every selection change so a stale plan cannot reach
    /// SaveAsync.
    /// </summary>
    private JObject? _plan;
    private StackPanel? _preview;
    private ComboBox? _target; private TextBox? _reason; private CheckBox? _confirm; private Button? _save;
    private string T(string value) => KindergartenService.Translate(value, _language);

    internal CenterMakeupDialog(SchoolModuleNavigation n, LanguageX language, XamlRoot root, ElementTheme theme)
    {
        _service = new(n.User, n.School); _language = language;
        // Keys pending writes to this user and company; Recovery, EnableSave and Save all ask
        // WriteRecovery.PendingId with it.
        _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten",
            new JObject { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_makeup_status" });
        var panel = new StackPanel { Spacing = 12 }; panel.Children.Add(_error); _host.Content = _content;
        panel.Children.Add(_host);
        _dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = T("Надоместни часови"),
            CloseButtonText = T("Затвори"), Content = new ScrollViewer { Content = panel, MaxHeight = 640 } };
        // While busy the close is refused; with unsaved edits it is refused and the discard prompt
        // shown, whose confirm clears _dirty before Hide so the second Closing passes.
        _dialog.Closing += (_, a) => {
            if (_busy) a.Cancel = true;
            else if (_dirty)
            {
                a.Cancel = true;
                Discard(null);
            }
        };
    }

    internal async Task ShowAsync()
    {
        try
        {
            // Loads options page 0 before the dialog opens; a failure here still leaves the error
            // view as the dialog content.
            await Run(() => Options(0));
            await _dialog.ShowAsync();
        }
        finally { Invalidate(); }
    }

    internal void Invalidate()
    {
        // Set before Reset so awaits still in flight see _closed and skip redrawing.
        _closed = true;
        _service.Invalidate();
        Reset();
    }

    private void Reset()
    {
        // Drops the old screen's control references so ClearPlan and EnableSave do nothing until
        // Source builds new ones; _error, _source and _all are kept.
        _content.Children.Clear(); _children.Clear(); _plan = null; _preview = null; _target = null;
        _reason = null; _confirm = null; _save = null;
        _dirty = false;
    }

    private void Text(Microsoft.UI.Xaml.Controls.Panel panel, string value, string? id = null)
    {
        var text = new TextBlock { Text = value, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        if (id != null) AutomationProperties.SetAutomationId(text, id);
        panel.Children.Add(text);
    }

    private Button Button(Microsoft.UI.Xaml.Controls.Panel panel, string label, string id,
        Func<Task> action, bool navigate = false)
    {
        var button = new Button { Content = T(label) };
        AutomationProperties.SetAutomationId(button, id);
        panel.Children.Add(button);
        button.Click += async (_, _) =>
        {
            // Ignored while busy or closed; a navigating button with unsaved edits shows the
            // discard prompt instead, and its confirm runs the action.
            if (_busy || _closed) return;
            if (navigate && _dirty) Discard(action);
            else await Run(action);
        };
        return button;
    }

    private void Discard(Func<Task>? next)
    {
        // At most one prompt: if one is already in _content, nothing new is added.
        if (_content.Children.OfType<StackPanel>().Any(p =>
            AutomationProperties.GetAutomationId(p) == "MakeupDiscardPrompt")) return;
        var prompt = new StackPanel { Spacing = 8 };
        AutomationProperties.SetAutomationId(prompt, "MakeupDiscardPrompt");
        Text(prompt, T("Има незачуван внес. Да се отфрли?"));
        var stay = new Button { Content = T("Продолжи со внесот") };
        // Staying only removes the prompt; _dirty remains true, so the next close or navigation
        // asks again.
        stay.Click += (_, _) => _content.Children.Remove(prompt);
        prompt.Children.Add(stay);
        var confirm = new Button { Content = T(next == null ? "Отфрли и затвори" : "Отфрли и продолжи") };
        AutomationProperties.SetAutomationId(confirm, "MakeupDiscardConfirm");
        confirm.Click += async (_, _) =>
        {
            // Clearing _dirty first lets the Closing handler accept the Hide, or lets later
            // navigation run without a prompt.
            _dirty = false;
            if (next == null) _dialog.Hide(); else await Run(next);
        };
        prompt.Children.Add(confirm);
        // Inserted at index 0 so it appears above the current screen.
        _content.Children.Insert(0, prompt);
    }

    private async Task Run(Func<Task> action)
    {
        if (_busy || _closed) return;
        // Closing the error bar at start hides a previous failure once a new action begins.
        _busy = true; _host.IsEnabled = false; _error.IsOpen = false;
        try { await action(); }
        catch (Exception ex)
        {
            // On failure the screen is wiped and replaced by a reload to page 0 plus the recovery
            // notice if a write is pending.
            Reset(); DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, ex);
            Button(_content, "Освежи", "MakeupReload", () => Options(0), false);
            Recovery(); _error.Message = PortalErrorLocalization.Message(ex, _language);
            _error.Severity = InfoBarSeverity.Error; _error.IsOpen = true;
        }
        finally { _busy = false; _host.IsEnabled = true; EnableSave(); }
    }

    private void ClearPlan()
    {
        // Any selection change voids the preview and unticks confirmation, so the user must
        // confirm against a freshly fetched plan.
        _plan = null;
        _preview?.Children.Clear();
        if (_confirm is not null) _confirm.IsChecked = false;
        EnableSave();
    }

    private void EnableSave()
    {
        // Enabled only with a plan whose canWrite is true, confirmation ticked, a non-blank reason
        // and no pending write; for example canWrite true, ticked, reason of spaces gives
        // disabled.
        if (_save is not null) _save.IsEnabled = !_busy && (_plan?.Value<bool>("canWrite") ?? false)
            && _confirm?.IsChecked == true && !string.IsNullOrWhiteSpace(_reason?.Text)
            && WriteRecovery.PendingId(_scope) == null;
    }

    private void Recovery()
    {
        // Shown only while a write in this scope is unresolved, warning against a new request and
        // offering a status check.
        string? request = WriteRecovery.PendingId(_scope); if (request == null) return;
        Text(_content, T("Исходот е неизвесен. Не испраќај ново барање."));
        Button(_content, "Провери статус", "MakeupStatus", async () =>
        {
            var status = await _service.StatusAsync(request);
            // The receipt is shown only if the pending id has cleared and status is completed;
            // otherwise the screen is rebuilt with a not-yet notice and Recovery adds the check
            // button again.
            if (WriteRecovery.PendingId(_scope) == null && status.Value<string>("status") == "completed")
                Result((JObject)status["receipt"]!);
            else { Reset(); Text(_content, T("Сè уште нема потврден исход.")); Recovery(); }
        }, false);
    }

    private async Task Options(int page)
    {
        var data = await _service.OptionsAsync(page, _all);
        // A response arriving after close is dropped without touching the UI.
        if (_closed) return;
        Reset();
        Text(_content, T(_all ? "Сите откажувања" : "Откажани места за надоместување"), "MakeupOptionsLoaded");
        // Flips _all and reloads from page 0, since page numbers differ between filters.
        Button(_content, _all ? "Необработени места" : "Сите откажувања", "MakeupOptionsFilter", async () =>
        { _all = !_all; await Options(0); }, false);
        Recovery();
        foreach (var item in ((JArray)data["items"]!).OfType<JObject>())
        {
            long source = item.Value<long>("sourceEventId");
            Text(_content, $"{T("Откажување")} #{source} · {T("Термин")} #{item.Value<long>("sourceTermId")} · {T("Необработени места")}: {item.Value<int>("pendingCount")}");
            // Selection is offered only for cancellations with pending places; history is always
            // offered.
            if (item.Value<int>("pendingCount") > 0) Button(_content, "Избери откажување",
                "MakeupSource-" + source, () => Source(source), false);
            Button(_content, "Историја на промени", "MakeupEventHistory-" + source,
                () => History(source, 0), false);
        }
        if (((JArray)data["items"]!).Count == 0) Text(_content, T("Нема необработени надоместни места."));
        // Previous appears only above page 0; Next only when the server reports hasMore.
        if (page > 0) Button(_content, "Претходна", "MakeupPrevious", () => Options(page - 1), false);
        if (data.Value<bool>("hasMore")) Button(_content, "Следна", "MakeupNext", () => Options(page + 1), false);
    }

    private async Task Source(long source)
    {
        var response = await _service.SourceAsync(source);
        var data = (JObject)response["source"]!;
        // Replacement terms are fetched from the loaded source data, so both calls finish before
        // anything is drawn.
        var targets = await _service.TargetsAsync(data);
        if (_closed) return;
        Reset(); _source = source;
        var sourceFields = data["sourceTerm"]!["fields"]!;
        Text(_content, $"{T("Стар час")}: {sourceFields.Value<string>("title")} · {sourceFields.Value<string>("date")} · {sourceFields.Value<string>("start_time")} – {sourceFields.Value<string>("end_time")}",
            "MakeupSourceLoaded-" + source);
        Text(_content, T("Резервираното надоместување не значи одржан час, наплата или поврат."));
        // These two are navigating buttons, so unsaved selections trigger the discard prompt
        // first.
        Button(_content, "Назад", "MakeupBack", () => Options(0), true);
        Button(_content, "Историја на промени", "MakeupHistory", () => History(source, 0), true);
        Recovery();
        foreach (var child in ((JArray)data["pending"]!).OfType<JObject>())
        {
            long id = child["booking"]!.Value<long>("id");
            var check = new CheckBox { Content = $"{child["child"]!["fields"]!.Value<string>("title")} · #{id}", IsChecked = false };
            AutomationProperties.SetAutomationId(check, "MakeupChild-" + id);
            _children.Add(id, check); _content.Children.Add(check);
            // Ticking or unticking marks the screen dirty and voids any plan.
            check.Checked += (_, _) => { _dirty = true; ClearPlan(); };
            check.Unchecked += (_, _) => { _dirty = true; ClearPlan(); };
        }
        Text(_content, $"{T("Веќе резервирани надоместувања")}: {((JArray)data["allocations"]!).Count}");
        foreach (var allocation in ((JArray)data["allocations"]!).OfType<JObject>())
            Text(_content, $"#{allocation.Value<long>("sourceBookingId")} → #{allocation.Value<long>("targetBookingId")} · {T("Термин")} #{allocation.Value<long>("targetTermId")} · {T(allocation.Value<string>("targetBookingStatus") == "cancelled" ? "Откажан" : "Резервирано")}");
        // With no pending children the screen ends after the allocations, so no target, reason or
        // save controls exist.
        if (((JArray)data["pending"]!).Count == 0) return;
        _target = new ComboBox { Header = T("Заменски час"), MinWidth = 400 };
        AutomationProperties.SetAutomationId(_target, "MakeupTarget");
        foreach (var target in targets)
            _target.Items.Add(new ComboBoxItem { Content = $"{target["fields"]!.Value<string>("date")} · {target["fields"]!.Value<string>("start_time")} · {target["fields"]!.Value<string>("title")}", Tag = target.Value<long>("id") });
        _target.SelectionChanged += (_, _) => { _dirty = true; ClearPlan(); };
        _content.Children.Add(_target);
        _reason = new TextBox { Header = T("Причина"), AcceptsReturn = true, MaxLength = 1000, TextWrapping = TextWrapping.Wrap };
        AutomationProperties.SetAutomationId(_reason, "MakeupReason");
        // Editing the reason only rechecks Save; the plan stays valid because the reason is sent
        // only at save time.
        _reason.TextChanged += (_, _) => { _dirty = true; EnableSave(); };
        _content.Children.Add(_reason);
        Button(_content, "Прегледај последици", "MakeupPreview", Preview, false);
        _preview = new StackPanel { Spacing = 8 }; _content.Children.Add(_preview);
        _confirm = new CheckBox { Content = T("Ги прегледав резервациите и последиците"), IsChecked = false };
        AutomationProperties.SetAutomationId(_confirm, "MakeupConfirm");
        _confirm.Checked += (_, _) => EnableSave(); _confirm.Unchecked += (_, _) => EnableSave();
        _content.Children.Add(_confirm);
        // Starts disabled; only EnableSave turns it on.
        _save = Button(_content, "Резервирај надоместување", "MakeupSave", Save, false);
        _save.IsEnabled = false;
    }

    private async Task Preview()
    {
        ClearPlan();
        // Without a selected target this throws, and Run replaces the screen with the error view.
        if (_target?.SelectedItem is not ComboBoxItem { Tag: long target }) throw new AlmanacValueException(false);
        // The selection may be empty; it is sent to PlanAsync as is.
        long[] selected = _children.Where(p => p.Value.IsChecked == true).Select(p => p.Key).ToArray();
        var response = await _service.PlanAsync(_source, target, selected);
        // Skips drawing if the dialog closed or the screen was reset while planning.
        if (_closed || _preview is null) return;
        _plan = response; var plan = (JObject)response["plan"]!; var fields = plan["target"]!["fields"]!;
        Text(_preview, $"{T("Заменски час")}: {fields.Value<string>("title")} · {fields.Value<string>("date")} · {fields.Value<string>("start_time")} – {fields.Value<string>("end_time")}");
        Text(_preview, $"{T("Избрани надоместни места")}: {plan.Value<int>("affectedCount")}", "MakeupPlanCount");
        Text(_preview, $"{T("Капацитет на заменската просторија")}: {plan.Value<int>("targetRoomCapacity")}");
        foreach (var item in ((JArray)plan["selected"]!).OfType<JObject>())
            Text(_preview, $"{item["child"]!["fields"]!.Value<string>("title")} · #{item["booking"]!.Value<long>("id")}");
        Text(_preview, T("Старите резервации остануваат откажани. Се создаваат нови поврзани места."));
        Text(_preview, T("Известувањата и финансиските последици остануваат за обработка."));
    }

    private async Task Save()
    {
        // Repeats the save gate except canWrite, throwing into Run's error view; _reason is
        // non-null below because the blank check returned false.
        if (_plan is null || _confirm?.IsChecked != true || string.IsNullOrWhiteSpace(_reason?.Text) || WriteRecovery.PendingId(_scope) != null) throw new AlmanacValueException(false);
        var result = await _service.SaveAsync(_plan, _reason.Text);
        if (!_closed) Result(result);
    }

    private void Result(JObject result)
    {
        // Reset clears _dirty, so the buttons below need no discard prompt.
        Reset(); Text(_content, T("Надоместувањето е резервирано") + $" · #{result.Value<long>("eventId")}", "MakeupCommitted");
        Text(_content, T("Резервираното надоместување не значи одржан час, наплата или поврат."));
        Text(_content, T("Известувањата и финансиските последици остануваат за обработка."));
        long source = result.Value<long>("sourceEventId");
        // Uses the source id echoed in the result, not _source.
        Button(_content, "Историја на промени", "MakeupHistory", () => History(source, 0), false);
        Button(_content, "Назад", "MakeupBack", () => Options(0), false);
    }

    private async Task History(long source, long before)
    {
        var result = await _service.HistoryAsync(source, before);
        if (_closed) return;
        // Back returns to options page 0, not to the source screen.
        Reset(); Button(_content, "Назад", "MakeupBack", () => Options(0), false);
        foreach (var item in ((JArray)result["items"]!).OfType<JObject>())
        {
            Text(_content, $"#{item.Value<long>("id")} · {item.Value<string>("createdAtUtc")} · {item.Value<string>("reason")}");
            foreach (var mapping in ((JArray)item["payload"]!["mappings"]!).OfType<JObject>())
                Text(_content, $"#{mapping.Value<long>("sourceBookingId")} → #{mapping.Value<long>("targetBookingId")} · {T("Термин")} #{item.Value<long>("targetTermId")}");
        }
        if (result.Value<bool>("hasMore")) Button(_content, "Следна", "MakeupHistoryNext",
            () => History(source, result.Value<long>("nextBeforeId")), false);
    }
}
