/*
 * Builds and drives a dialog that cancels or reschedules one session through
 * CenterScheduleService. The user picks a command and, for a reschedule, a target session, then
 * asks for a preview plan, ticks the confirmation and commits with a reason; the stored plan is
 * sent back on save. Every button action runs through Run, which allows one action at a time,
 * disables the controls while it runs, and on failure drops the plan, shows a localized error and
 * rechecks recovery. Any change to the command, target or preserve option discards the plan, so a
 * save can only send the plan currently shown. While WriteRecovery holds a pending request id for
 * this scope, saving stays blocked and a status check is offered instead.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

/// <summary>Child readback, exceptional schedule preview, and exact-hash commit.</summary>
internal sealed class CenterScheduleDialog
{
    private readonly CenterScheduleService _service;
    private readonly LanguageX _language;
    private readonly ContentDialog _dialog;
    /// <summary>
    /// Recovery key built from the username, module name, company and action; EnableSave, Save and
    /// Recovery all look up the pending write id under it.
    /// </summary>
    private readonly string _scope;
    /// <summary>
    /// Id of the session being changed, taken from the source object's "id"; it is also excluded
    /// from the target list.
    /// </summary>
    private readonly long _source;
    private string T(string value)
    {
        return KindergartenService.Translate(value, _language);
    }

    /// <summary>
    /// Last PlanAsync response, or null when no preview is shown; its "canWrite" flag gates the
    /// save button and Save sends it back as is.
    /// </summary>
    private JObject _plan;
    /// <summary>
    /// True while Run executes an action; blocks new actions and the dialog's Closing.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// Set once the dialog has closed; async results that arrive afterwards are dropped.
    /// </summary>
    private bool _closed;
    /// <summary>
    /// Set after a confirmed save or a completed status check, which keeps saving disabled for the
    /// rest of the dialog.
    /// </summary>
    private bool _committed;

    /// <summary>
    /// Tag of the selected command item; falls back to "cancel" when nothing is selected.
    /// </summary>
    private string Command
    {
        get
        {
            object tag = (_command.SelectedItem as ComboBoxItem)?.Tag;
            return tag?.ToString() ?? "cancel";
        }
    }

    /// <summary>
    /// 0 for a cancel, and also when no target is selected or its tag does not parse; e.g. a
    /// reschedule with no target chosen sends 0.
    /// </summary>
    private long Target
    {
        get
        {
            return Command == "cancel"
                ? 0
                : long.TryParse((_target.SelectedItem as ComboBoxItem)?.Tag?.ToString(), out long v)
                    ? v : 0;
        }
    }

    private readonly StackPanel _body = new() { Spacing = 12, MinWidth = 440 };
    private readonly StackPanel _controls = new() { Spacing = 10 };
    private readonly StackPanel _preview = new() { Spacing = 8 };
    private readonly InfoBar _error = new() { IsClosable = false };
    /// <summary>
    /// Holds the controls panel so Run can disable every input by toggling this one control.
    /// </summary>
    private readonly ContentControl _host = new();
    private readonly ComboBox _command = new();
    private readonly ComboBox _target = new();
    private readonly TextBox _reason = new()
    { AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MaxLength = 1000 };
    private readonly CheckBox _confirm = new();
    private readonly CheckBox _preserveAnnounced = new();
    private readonly Button _save = new();

    internal CenterScheduleDialog(
        SchoolModuleNavigation navigation,
        LanguageX language,
        XamlRoot root,
        ElementTheme theme,
        JObject source,
        IEnumerable<JObject> terms,
        bool supportsAnnounced = false)
    {
        _language = language;
        _service = new CenterScheduleService(navigation.User, navigation.School);
        _source = source.Value<long>("id");
        _scope = WriteRecovery.Scope(
            navigation.User.Username,
            "almanac.kindergarten",
            new JObject
            {
                ["companyGuid"] = navigation.School.Company_ID,
                ["action"] = "center_schedule_status"
            });
        _body.Children.Add(_error);
        _host.Content = _controls;
        _body.Children.Add(_host);
        _controls.Children.Add(new TextBlock
        {
            Text = source["fields"].Value<string>("title"),
            TextWrapping = TextWrapping.Wrap
        });
        _command.Header = T("Постапка");
        _command.Items.Add(new ComboBoxItem { Content = T("Откажување"), Tag = "cancel" });
        _command.Items.Add(new ComboBoxItem { Content = T("Презакажување"), Tag = "reschedule" });
        _command.SelectedIndex = 0;
        AutomationProperties.SetAutomationId(_command, "ScheduleCommand");
        _controls.Children.Add(_command);
        _target.Header = T("Заменски час");
        _target.MinWidth = 400;
        AutomationProperties.SetAutomationId(_target, "ScheduleTarget");
        // Offers only other sessions in draft state, with status "scheduled" and the same
        // program_id, ordered by date and then start time as strings.
        foreach (JObject row in terms
            .Where(t => t.Value<long>("id") != _source
                && t.Value<string>("state") == "draft"
                && t["fields"].Value<string>("status") == "scheduled"
                && t["fields"].Value<string>("program_id") == source["fields"].Value<string>("program_id"))
            .OrderBy(t => t["fields"].Value<string>("date"))
            .ThenBy(t => t["fields"].Value<string>("start_time")))
        {
            _target.Items.Add(new ComboBoxItem
            {
                Content = row["fields"].Value<string>("date") + " · "
                    + row["fields"].Value<string>("start_time") + " · "
                    + row["fields"].Value<string>("title"),
                Tag = row.Value<long>("id").ToString(CultureInfo.InvariantCulture)
            });
        }
        // Stays disabled until "reschedule" is chosen; the command's SelectionChanged handler
        // toggles it.
        _target.IsEnabled = false;
        _controls.Children.Add(_target);
        _reason.Header = T("Причина");
        AutomationProperties.SetAutomationId(_reason, "ScheduleReason");
        _controls.Children.Add(_reason);
        if (supportsAnnounced)
        {
            _preserveAnnounced.Content = T(
                "Зачувај ги најавените отсуства на стариот иден час");
            _preserveAnnounced.IsChecked = false;
            AutomationProperties.SetAutomationId(
                _preserveAnnounced, "SchedulePreserveAnnounced");
            _controls.Children.Add(_preserveAnnounced);
            // The preserve option is part of the plan request, so any toggle invalidates the
            // preview.
            _preserveAnnounced.Checked += (_, _) => ClearPlan();
            _preserveAnnounced.Unchecked += (_, _) => ClearPlan();
        }
        AddButton("Прегледај последици", "SchedulePreview", Preview);
        AddButton("Историја на промени", "ScheduleHistory", () => History());
        _controls.Children.Add(_preview);
        _confirm.Content = T("Ги прегледав резервациите и последиците");
        AutomationProperties.SetAutomationId(_confirm, "ScheduleConfirm");
        _controls.Children.Add(_confirm);
        _save.Content = T("Потврди промена");
        _save.IsEnabled = false;
        AutomationProperties.SetAutomationId(_save, "ScheduleSave");
        _save.Click += async (_, _) => await Run(Save);
        _controls.Children.Add(_save);
        // A stale target selection is kept when switching back to cancel, but Target ignores it in
        // that case.
        _command.SelectionChanged += (_, _) =>
        {
            _target.IsEnabled = Command == "reschedule";
            ClearPlan();
        };
        _target.SelectionChanged += (_, _) => ClearPlan();
        // Confirmation and reason changes only re-evaluate the button; the reason is not part of
        // the plan, so it does not clear the preview.
        _confirm.Checked += (_, _) => EnableSave();
        _confirm.Unchecked += (_, _) => EnableSave();
        _reason.TextChanged += (_, _) => EnableSave();
        _dialog = new ContentDialog
        {
            XamlRoot = root,
            RequestedTheme = theme,
            Title = T("Откажување / презакажување"),
            CloseButtonText = T("Затвори"),
            Content = new ScrollViewer { Content = _body, MaxHeight = 640 }
        };
        // Prevents closing while an action is in flight, so _closed is not set under a running
        // request.
        _dialog.Closing += (_, e) =>
        {
            if (_busy) e.Cancel = true;
        };
    }

    private void AddButton(string label, string id, Func<Task> action)
    {
        Button button = new() { Content = T(label) };
        AutomationProperties.SetAutomationId(button, id);
        button.Click += async (_, _) => await Run(action);
        _controls.Children.Add(button);
    }

    private void Text(string value)
    {
        _preview.Children.Add(new TextBlock
        {
            Text = value,
            TextWrapping = TextWrapping.Wrap,
            IsTextSelectionEnabled = true
        });
    }

    private void Session(JObject row, string label)
    {
        JObject f = (JObject)row["fields"];
        Text(T(label) + ": " + f.Value<string>("title") + " · "
            + f.Value<string>("date") + " · "
            + f.Value<string>("start_time") + " – "
            + f.Value<string>("end_time"));
    }

    /// <summary>
    /// Also unticks the confirmation, so each new preview must be confirmed again.
    /// </summary>
    private void ClearPlan()
    {
        _plan = null;
        _preview.Children.Clear();
        _confirm.IsChecked = false;
        EnableSave();
    }

    /// <summary>
    /// Save is enabled only when idle, not yet committed, the plan reports canWrite (a missing flag
    /// counts as false), the box is ticked, the reason is not blank and no write is pending.
    /// </summary>
    private void EnableSave()
    {
        _save.IsEnabled = !_busy
            && !_committed
            && (_plan?.Value<bool>("canWrite") ?? false)
            && _confirm.IsChecked == true
            && !string.IsNullOrWhiteSpace(_reason.Text)
            && WriteRecovery.PendingId(_scope) == null;
    }

    internal async Task ShowAsync()
    {
        try
        {
            // Shown before the dialog opens, so a write left pending by an earlier dialog is
            // visible at once.
            Recovery();
            await _dialog.ShowAsync();
        }
        finally
        {
            // Runs even if showing fails, so later callbacks see _closed.
            Invalidate();
        }
    }

    internal void Invalidate()
    {
        _closed = true;
        // After this, Run refuses any further action.
        _service.Invalidate();
        _plan = null;
        _preview.Children.Clear();
    }

    private async Task Run(Func<Task> action)
    {
        // Clicks during a running action, or after close, are ignored rather than queued.
        if (_busy || _closed) return;
        _busy = true;
        _host.IsEnabled = false;
        _error.IsOpen = false;
        try
        {
            await action();
        }
        catch (Exception ex)
        {
            // The plan is dropped on any failure, and Recovery then shows the status check if the
            // failed call left a pending write.
            ClearPlan();
            DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, ex);
            _error.Message = PortalErrorLocalization.Message(ex, _language);
            _error.Severity = InfoBarSeverity.Error;
            _error.IsOpen = true;
            Recovery();
        }
        finally
        {
            _busy = false;
            _host.IsEnabled = true;
            EnableSave();
        }
    }

    private async Task Preview()
    {
        // Cleared first so a failed request leaves no stale plan behind.
        ClearPlan();
        JObject result = await _service.PlanAsync(
            _source,
            Target,
            Command,
            _preserveAnnounced.IsChecked == true);
        // A plan that arrives after the dialog closed is not stored.
        if (_closed) return;
        _plan = result;
        // The response must carry plan.source, releaseBindings and bookings; a missing one throws
        // here and is reported through Run.
        JObject plan = (JObject)result["plan"];
        Session((JObject)plan["source"], "Стар час");
        if (plan["target"] is JObject target)
        {
            Session(target, "Заменски час");
            Text(T("Капацитет на заменската просторија") + ": "
                + plan.Value<int>("targetRoomCapacity"));
        }
        Text(T("Засегнати резервации") + ": " + plan.Value<int>("affectedCount"));
        Text(T("Ресурсни резервации за ослободување") + ": "
            + ((JArray)plan["releaseBindings"]).Count);
        AnnouncedSummary(plan);
        // Lists only bookings that carry an enrollment object, each by child title and booking id.
        foreach (JObject booking in ((JArray)plan["bookings"]).OfType<JObject>()
            .Where(b => b["enrollment"] is JObject))
        {
            Text(booking["child"]["fields"].Value<string>("title")
                + " · #" + booking.Value<long>("id"));
        }
        Text(T("Стариот час и резервациите остануваат во историјата. Старите ресурси се ослободуваат."));
        Text(T(Command == "cancel"
            ? "Надоместувањето останува за обработка."
            : "Заменските места се проверуваат за секое дете при потврдување."));
        Text(T("Известувањата и финансиските последици остануваат за обработка."));
        // Exposes the plan hash through the automation id, so UI automation can tell which plan is
        // on screen.
        AutomationProperties.SetAutomationId(
            _preview,
            "SchedulePlan-" + result.Value<string>("planHash"));
    }

    private async Task Save()
    {
        // Repeats EnableSave's checks at the moment of the call; a failing check throws, and Run
        // reports it as an error.
        if (_plan == null || _confirm.IsChecked != true
            || _committed || WriteRecovery.PendingId(_scope) != null)
            throw new AlmanacValueException(false);
        JObject result = await _service.SaveAsync(
            _source, Target, Command, _plan, _reason.Text);
        if (_closed) return;
        // Set before ClearPlan, so the EnableSave inside ClearPlan already keeps the button
        // disabled.
        _committed = true;
        ClearPlan();
        Text(T("Промената е потврдена") + " · #" + result.Value<long>("eventId"));
        AnnouncedSummary(result);
        Text(T("Известувањата и финансиските последици остануваат за обработка."));
        AutomationProperties.SetAutomationId(
            _preview,
            "ScheduleCommitted-" + result.Value<long>("eventId"));
    }

    /// <summary>
    /// Shared by the plan, the save result and the status receipt; it adds nothing unless
    /// preserveAnnouncedAbsences is true, with null counting as false.
    /// </summary>
    private void AnnouncedSummary(JObject value)
    {
        if (value.Value<bool?>("preserveAnnouncedAbsences") != true) return;
        TextBlock summary = new()
        {
            Text = T("Зачувани најавени отсуства") + ": "
                + value.Value<int>("preservedAnnouncedCount"),
            TextWrapping = TextWrapping.Wrap
        };
        AutomationProperties.SetAutomationId(summary, "ScheduleAnnouncedCount");
        _preview.Children.Add(summary);
        foreach (JObject item in ((JArray)value["preservedAnnouncedAbsences"]).OfType<JObject>())
        {
            Text("#" + item.Value<long>("id") + " · "
                + T("Резервација") + " #" + item.Value<long>("bookingId") + " · "
                + T("Ревизија") + " " + item.Value<int>("revision"));
        }
        Text(T(
            "Најавеното отсуство останува на стариот час. "
            + "За замената се внесува одделно."));
    }

    /// <summary>
    /// The before value pages backwards through the history; 0 requests the first page. Clearing
    /// the plan here means a fresh preview is needed before saving.
    /// </summary>
    private async Task History(long before = 0)
    {
        ClearPlan();
        JObject result = await _service.HistoryAsync(_source, before);
        if (_closed) return;
        foreach (JObject item in ((JArray)result["items"]).OfType<JObject>())
        {
            Text("#" + item.Value<long>("id") + " · "
                + T(item.Value<string>("command") == "cancel"
                    ? "Откажување" : "Презакажување")
                + " · " + item.Value<string>("createdAtUtc")
                + " · " + item.Value<string>("reason"));
        }
        if (result.Value<bool>("hasMore"))
        {
            // The next page is loaded through Run with the server's nextBeforeId; History clears
            // the panel first, so each page replaces the previous one.
            Button more = new() { Content = T("Следна") };
            more.Click += async (_, _) => await Run(
                () => History(result.Value<long>("nextBeforeId")));
            _preview.Children.Add(more);
        }
    }

    private void Recovery()
    {
        // The captured request id is what the status button queries, even if the scope's pending
        // id changes later.
        string request = WriteRecovery.PendingId(_scope);
        if (request == null) return;
        ClearPlan();
        Text(T("Исходот е неизвесен. Не испраќај ново барање."));
        Button check = new() { Content = T("Провери статус") };
        AutomationProperties.SetAutomationId(check, "ScheduleStatus");
        check.Click += async (_, _) => await Run(async () =>
        {
            JObject result = await _service.StatusAsync(request);
            ClearPlan();
            // Counted as committed only when the pending id has been cleared and the server
            // reports "completed"; otherwise Recovery runs again and rebuilds the status view if
            // the write is still pending.
            if (WriteRecovery.PendingId(_scope) == null
                && result.Value<string>("status") == "completed")
            {
                _committed = true;
                Text(T("Промената е потврдена") + " · #"
                    + result["receipt"].Value<long>("eventId"));
                AnnouncedSummary((JObject)result["receipt"]);
            }
            else
            {
                Text(T("Сè уште нема потврден исход."));
                Recovery();
            }
        });
        _preview.Children.Add(check);
    }
}
