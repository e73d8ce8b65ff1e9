/*
 * A modal dialog for browsing, answering, authoring and moderating kindergarten center activities,
 * in which each screen clears and refills one StackPanel (_content). Screen methods such as List,
 * Detail, Editor, Review and History build their controls through Add, Field, Choice and Button.
 * Each button routes its work through Run, which allows one action at a time through the _busy
 * flag and turns exceptions into an InfoBar message. The user's role decides which loader and
 * which detail branch run: teachers and students get their own branches, and every other role
 * falls through to the admin branch. _dirty tracks unsaved input so that closing or navigating
 * asks for confirmation first. A write that WriteRecovery still holds as pending under _scope
 * keeps new write buttons disabled until its status is checked.
 */
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.UI;
using Windows.UI.Core;
using root;

namespace Almanac;

/// <summary>
/// Meant to be shown once per instance: after ShowAsync finishes or Invalidate runs, _closed makes
/// Run ignore every later action.
/// </summary>
internal sealed class CenterActivitiesDialog
{
    private readonly SchoolModuleNavigation _navigation;
    private readonly LanguageX _language;
    private readonly CenterActivityService _service;
    private readonly ContentDialog _dialog;
    /// <summary>
    /// Key under which WriteRecovery keeps a pending write id for this user, company and action;
    /// Button and Recovery both look it up.
    /// </summary>
    private readonly string _scope;
    /// <summary>
    /// _body stacks the error bar above _editorHost, so messages stay visible while _content is
    /// swapped between screens.
    /// </summary>
    private readonly StackPanel _body = new() { Spacing = 12, MinWidth = 420 };
    private readonly StackPanel _content = new() { Spacing = 12 };
    private readonly ContentControl _editorHost = new();
    private readonly InfoBar _error = new() { IsClosable = false };
    /// <summary>
    /// _busy is true while Run executes work, _dirty is set by any edit in the current form, and
    /// _closed stops all further work after teardown.
    /// </summary>
    private bool _busy, _dirty, _closed;
    /// <summary>
    /// Zero-based page of the activity list; List reads it, the Previous/Next buttons change it,
    /// and the teacher edit flow reuses it to refetch the roster.
    /// </summary>
    private int _page;
    /// <summary>
    /// Last list response, kept so the draft save can find the saved activity among its items; set
    /// back to null after an unexpected failure.
    /// </summary>
    private JObject? _list;
    /// <summary>
    /// Cast to int so that ordering comparisons such as Role &lt;= Manager use the enum's numeric
    /// values.
    /// </summary>
    private int Role => (int)_navigation.School.Role;
    internal static string Translate(string text, LanguageX language) => KindergartenService.Translate(text, language);
    private string T(string text) => Translate(text, _language);

    internal CenterActivitiesDialog(SchoolModuleNavigation navigation, LanguageX language, XamlRoot root, ElementTheme theme, string date = "", long term = 0)
    {
        _navigation = navigation;
        _language = language;
        _service = new(navigation.User, navigation.School, date, term);
        // The scope combines the username, the module name and a JObject holding the company id
        // and the action name, so pending writes are tracked per user and company.
        _scope = WriteRecovery.Scope(navigation.User.Username, "almanac.kindergarten", new JObject { ["companyGuid"] = navigation.School.Company_ID, ["action"] = "center_activity_status" });
        _editorHost.Content = _content;
        _body.Children.Add(_error);
        _body.Children.Add(_editorHost);
        _dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = T("Активности во центарот"), CloseButtonText = T("Затвори"), Content = new ScrollViewer { Content = _body, MaxHeight = 610 } };
        // Closing is cancelled while work runs. With unsaved input it is cancelled too, and the
        // discard prompt appears instead; that prompt's leave button clears _dirty before calling
        // Hide, so the second close goes through.
        _dialog.Closing += (_, args) =>
        {
            if (_busy) { args.Cancel = true; return; }
            if (_dirty) { args.Cancel = true; ConfirmDiscard(); }
        };
    }

    /// <summary>
    /// Entry point; it returns only after the dialog has closed and been torn down.
    /// </summary>
    internal async Task ShowAsync()
    {
        try
        {
            // The first list loads before the dialog appears, so it opens with data. A load
            // failure is caught inside Run, which shows the error and a reload button in its
            // place.
            await Run(List);
            await _dialog.ShowAsync();
        }
        finally
        {
            // Runs whether the dialog closed normally or showing it threw, so the service is
            // always invalidated and the controls are released.
            _closed = true;
            _service.Invalidate();
            _content.Children.Clear();
        }
    }

    /// <summary>
    /// Same teardown as the end of ShowAsync, for callers that must stop the dialog from outside;
    /// any Run call after this returns at once.
    /// </summary>
    internal void Invalidate()
    {
        _closed = true;
        _service.Invalidate();
        _content.Children.Clear();
    }

    private TextBlock Line(string text, string? id = null)
    {
        var output = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        if (id != null) AutomationProperties.SetAutomationId(output, id);
        return output;
    }

    private void Add(string text, string? id = null) => _content.Children.Add(Line(text, id));

    /// <summary>
    /// Write buttons are disabled at creation while a pending write id exists under _scope; this
    /// state is not checked again until the screen is rebuilt. With unsaved input, a non-write
    /// button first shows the discard prompt and runs its work only if the user discards. Write
    /// buttons skip the prompt because they submit that input.
    /// </summary>
    private Button Button(string title, string id, Func<Task> work, bool write = false)
    {
        var output = new Button { Content = T(title), IsEnabled = !write || WriteRecovery.PendingId(_scope) == null };
        AutomationProperties.SetAutomationId(output, id);
        output.Click += async (_, _) =>
        {
            if (_dirty && !write) { ConfirmDiscard(work); return; }
            await Run(work);
        };
        _content.Children.Add(output);
        return output;
    }

    /// <summary>
    /// The initial value is assigned before TextChanged is hooked, so prefilled text does not mark
    /// the form dirty; only later typing does.
    /// </summary>
    private TextBox Field(string title, string id, int limit, string value = "", bool multiline = false)
    {
        var output = new TextBox { Header = T(title), Text = value, MaxLength = limit, AcceptsReturn = multiline, TextWrapping = multiline ? TextWrapping.Wrap : TextWrapping.NoWrap };
        AutomationProperties.SetAutomationId(output, id);
        output.TextChanged += (_, _) => _dirty = true;
        _content.Children.Add(output);
        return output;
    }

    /// <summary>
    /// Selects the item whose Tag equals selected. Callers pass a tag that is in values, because
    /// Selected casts SelectedItem and needs a selection to exist.
    /// </summary>
    private ComboBox Choice(string title, string id, (string Tag, string Text)[] values, string selected)
    {
        var output = new ComboBox { Header = T(title), HorizontalAlignment = HorizontalAlignment.Stretch };
        foreach (var value in values) output.Items.Add(new ComboBoxItem { Tag = value.Tag, Content = T(value.Text) });
        output.SelectedItem = output.Items.OfType<ComboBoxItem>().FirstOrDefault(i => (string?)i.Tag == selected);
        AutomationProperties.SetAutomationId(output, id);
        output.SelectionChanged += (_, _) => _dirty = true;
        _content.Children.Add(output);
        return output;
    }

    /// <summary>
    /// Reads the Tag of the current item; the cast fails when nothing is selected.
    /// </summary>
    private static string? Selected(ComboBox output) => (string?)((ComboBoxItem)output.SelectedItem!).Tag;

    /// <summary>
    /// Clears the current screen and its unsaved state together, so each newly built screen starts
    /// clean.
    /// </summary>
    private void Reset()
    {
        _dirty = false;
        _content.Children.Clear();
    }

    /// <summary>
    /// Shows at most one prompt: if a panel with the prompt's automation id is already in _content,
    /// nothing is added. Staying removes the prompt and keeps the input. Leaving clears _dirty and
    /// then either hides the dialog (no next) or runs next through Run.
    /// </summary>
    private void ConfirmDiscard(Func<Task>? next = null)
    {
        if (_content.Children.OfType<StackPanel>().Any(e => AutomationProperties.GetAutomationId(e) == "ActivityDiscardPrompt")) return;
        var prompt = new StackPanel { Spacing = 8 };
        AutomationProperties.SetAutomationId(prompt, "ActivityDiscardPrompt");
        prompt.Children.Add(Line(T("Има незачуван внес. Да се отфрли?")));
        var stay = new Button { Content = T("Продолжи со внесот") };
        stay.Click += (_, _) => _content.Children.Remove(prompt);
        prompt.Children.Add(stay);
        var leave = new Button { Content = T(next == null ? "Отфрли и затвори" : "Отфрли и продолжи") };
        AutomationProperties.SetAutomationId(leave, "ActivityDiscardClose");
        leave.Click += async (_, _) => { _dirty = false; if (next == null) _dialog.Hide(); else await Run(next); };
        prompt.Children.Add(leave);
        // Inserted at index 0 so the prompt appears above the form it protects.
        _content.Children.Insert(0, prompt);
    }

    /// <summary>
    /// Drops the request when another action is running or the dialog is closed. Both the hit
    /// testing of _content and the editor host are switched off for the duration, and the finally
    /// block restores them.
    /// </summary>
    private async Task Run(Func<Task> work)
    {
        if (_busy || _closed) return;
        _busy = true;
        _error.IsOpen = false;
        _content.IsHitTestVisible = false;
        _editorHost.IsEnabled = false;
        try { await work(); }
        catch (AlmanacValueException error)
        {
            _error.Message = PortalErrorLocalization.Message(error, _language);
            _error.Severity = InfoBarSeverity.Error;
            _error.IsOpen = true;
        }
        catch (Exception error)
        {
            Reset();
            _list = null;
            _error.Message = PortalErrorLocalization.Message(error, _language);
            _error.Severity = InfoBarSeverity.Error;
            _error.IsOpen = true;
            Button("Освежи", "ActivityReload", List);
            Recovery();
        }
        finally { _busy = false; _content.IsHitTestVisible = true; _editorHost.IsEnabled = true; }
    }

    /// <summary>
    /// Does nothing unless WriteRecovery holds a pending request id for this scope. Otherwise it
    /// warns that the outcome is uncertain and adds a button that queries the status of that
    /// request.
    /// </summary>
    private void Recovery()
    {
        var request = WriteRecovery.PendingId(_scope);
        if (request == null) return;
        Add(T("Исходот е неизвесен. Не испраќај ново барање."));
        Button("Провери статус", "ActivityStatus", async () =>
        {
            await _service.StatusAsync(request);
            // Once the pending id is gone, the list is reloaded. If it is still pending, the
            // waiting screen is rebuilt with a reload button and calls itself again to offer
            // another status check.
            if (WriteRecovery.PendingId(_scope) == null) await List();
            else { Reset(); Add(T("Сè уште нема потврден исход.")); Button("Освежи", "ActivityReload", List); Recovery(); }
        });
    }

    /// <summary>
    /// Chooses the loader by role: TeacherAsync for teachers, ChildAsync for students, and
    /// AdminAsync for every other role, each for the current _page. Afterwards it rebuilds the list
    /// screen from the items of the response.
    /// </summary>
    private async Task List()
    {
        var data = Role == (int)User_Role.Teacher ? await _service.TeacherAsync(_page) : Role == (int)User_Role.Student ? await _service.ChildAsync(_page) : await _service.AdminAsync(_page);
        _list = data;
        Reset();
        Add(T("Учеството е доброволно. Одговорите се приватни."));
        Recovery();
        if (Role == (int)User_Role.Student && data.Value<bool>("assisted")) Add(T("Побарај помош од возрасен за читање и внесување."));
        // Creating is a write action, so it is disabled while a write is pending. The list
        // response is passed as the roster from which the editor draws its children.
        if (Role == (int)User_Role.Teacher && data.Value<bool>("canWrite"))
            Button("Нова активност", "ActivityCreate", () => { Editor(null, data); return Task.CompletedTask; }, true);
        if (Role == (int)User_Role.Student) Button("Мои пријавени проблеми", "ActivityReports", () => Reports(0));
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            Add($"{row.Value<string>("title")} · {State(row.Value<string>("state")!)}", "ActivityListTitle-" + row["id"]);
            Add($"{Kind(row.Value<string>("kind")!)} · {row.Value<string>("date")}");
            // The open report count is shown only to roles whose numeric value is at most Manager.
            if (Role <= (int)User_Role.Manager) Add($"{T("Отворени пријави")}: {row["openReports"]}");
            Button("Отвори", "ActivityOpen-" + row["id"], () => Detail(row, 0));
        }
        if (((JArray)data["items"]!).Count == 0) Add(T("Нема записи."));
        // Paging changes _page before reloading; on page 2, Previous sets _page to 1 and calls
        // List again. Next appears only while the server reports hasMore.
        if (_page > 0) Button("Претходна", "ActivityPrevious", async () => { _page--; await List(); });
        if (data.Value<bool>("hasMore")) Button("Следна", "ActivityNext", async () => { _page++; await List(); });
        Button("Освежи", "ActivityRefresh", List);
    }

    /// <summary>
    /// page is the page of responses (teacher) or reports (admin) inside the activity, not the list
    /// page. The shared header is built here, and the role then picks the branch that adds the
    /// rest.
    /// </summary>
    private async Task Detail(JObject row, int page = 0)
    {
        var data = await _service.GetAsync(row, page);
        var activity = (JObject)data["activity"]!;
        Reset();
        Button("Назад", "ActivityBack", List);
        Add(activity.Value<string>("title")!, "ActivityTitle");
        Add($"{State(activity.Value<string>("state")!)} · {Kind(activity.Value<string>("kind")!)}");
        Add(activity.Value<string>("instructions")!, "ActivityInstructions");
        // Any setting other than "home" is shown as the in-center label.
        Add(T(activity.Value<string>("setting") == "home" ? "Дома" : "Во центарот"));
        string? due = activity.Value<string>("dueDate");
        if (due is { Length: > 0 }) Add($"{T("Рок")}: {due}");
        Recovery();
        if (Role == (int)User_Role.Teacher) TeacherDetail(data, activity, page);
        else if (Role == (int)User_Role.Student) ChildDetail(data, activity);
        else AdminDetail(data, activity, page);
    }

    /// <summary>
    /// The buttons depend on state: a draft gets edit, publish and withdraw, a published activity
    /// gets close and withdraw, a closed one only withdraw, and a withdrawn one none. All of them
    /// require canWrite.
    /// </summary>
    private void TeacherDetail(JObject data, JObject activity, int page)
    {
        string state = activity.Value<string>("state")!;
        if (data.Value<bool>("canWrite"))
        {
            if (state == "draft")
            {
                // Editing refetches both the roster for the current list page and the activity
                // detail, so the editor starts from current server values. The fresh detail
                // supplies the targetIds that are pre-checked.
                Button("Промени нацрт", "ActivityEdit", async () => { var list = await _service.TeacherAsync(_page); var fresh = await _service.GetAsync(activity, page); Editor((JObject)fresh["activity"]!, list, fresh); }, true);
                Button("Објави", "ActivityPublish", () => Decision(activity, "publish"), true);
            }
            if (state == "published") Button("Затвори активност", "ActivityClose", () => Decision(activity, "close"), true);
            if (state != "withdrawn") Button("Повлечи активност", "ActivityWithdraw", () => Decision(activity, "withdraw"), true);
        }
        Add($"{T("Одговори во тековниот дозволен опфат")}: {data["totalResponses"]} / {data["targetCount"]}", "ActivityCounts");
        // Shown when the stored target count is larger than the current count, meaning some of the
        // children first chosen are no longer in scope.
        if (data.Value<long>("storedTargetCount") > data.Value<long>("targetCount")) Add(T("Дел од првичните деца веќе не се во тековниот дозволен опфат."));
        foreach (var option in ((JArray)activity["options"]!).OfType<JObject>())
        {
            // Each option must have exactly one entry in totals. A missing or duplicate entry
            // makes Single throw, and Run's general catch then replaces the screen with the error.
            var total = ((JArray)data["totals"]!).OfType<JObject>().Single(t => t.Value<string>("id") == option.Value<string>("id"));
            Add($"{OptionText(activity, option)}: {total["count"]}");
        }
        foreach (var target in ((JArray)data["targets"]!).OfType<JObject>())
        {
            var response = (JObject)target["response"]!;
            Add(target.Value<string>("name")!, "ActivityTarget-" + target["childId"]);
            ShowResponse(activity, response);
            // Reviewing is offered only when the child has submitted at least once (revision above
            // 0) and the user can write.
            if (response.Value<long>("revision") > 0 && data.Value<bool>("canWrite"))
                Button("Одговори на детето", "ActivityReview-" + target["childId"], () => { Review(data, activity, target); return Task.CompletedTask; }, true);
            Button("Историја", "ActivityHistory-" + target["childId"], () => History(activity, target.Value<long>("childId"), 0));
        }
        // Response paging reloads Detail with the activity object as the row and the neighbouring
        // page number.
        if (page > 0) Button("Претходна", "ActivityResponsesPrevious", () => Detail(activity, page - 1));
        if (data.Value<bool>("hasMoreResponses")) Button("Следна", "ActivityResponsesNext", () => Detail(activity, page + 1));
    }

    /// <summary>
    /// A saved choice must match exactly one option id, or Single throws. The internal note is
    /// rendered only for teachers, while feedback is shown to every role.
    /// </summary>
    private void ShowResponse(JObject activity, JObject response)
    {
        Add($"{T("Одговор")}: {ResponseState(response.Value<string>("state")!)}", "ActivityResponseState");
        string? choice = response.Value<string>("choice");
        if (!string.IsNullOrEmpty(choice))
        {
            var option = ((JArray)activity["options"]!).OfType<JObject>().Single(o => o.Value<string>("id") == choice);
            Add(OptionText(activity, option), "ActivitySavedChoice");
        }
        string? text = response.Value<string>("text");
        if (text is { Length: > 0 }) Add(text, "ActivitySavedText");
        string? feedback = response.Value<string>("feedback");
        if (feedback is { Length: > 0 }) Add($"{T("Наставнички одговор")}: {feedback}", "ActivityFeedback");
        if (Role == (int)User_Role.Teacher)
        {
            string? note = response.Value<string>("internalNote");
            if (note is { Length: > 0 }) Add($"{T("Интерна белешка")}: {note}", "ActivityInternalNote");
        }
    }

    /// <summary>
    /// Challenges take free text up to 1000 characters. Polls and self-assessments take one radio
    /// choice, and the saved answer is prefilled either way.
    /// </summary>
    private void ChildDetail(JObject data, JObject activity)
    {
        var response = (JObject)data["response"]!;
        ShowResponse(activity, response);
        if (data.Value<bool>("assisted")) Add(T("Побарај помош од возрасен за читање и внесување."));
        if (data.Value<bool>("canAnswer"))
        {
            if (activity.Value<string>("kind") == "challenge")
            {
                var answer = Field("Мој одговор", "ActivityAnswerText", 1000, response.Value<string>("text") ?? "", true);
                Button("Предај одговор", "ActivitySubmit", async () =>
                {
                    // Whitespace-only answers are rejected as invalid input, so the typed text
                    // stays on screen.
                    if (string.IsNullOrWhiteSpace(answer.Text)) throw new AlmanacValueException(false);
                    await _service.AnswerAsync(activity, "", answer.Text);
                    await Detail(activity);
                }, true);
            }
            else
            {
                var radios = new List<RadioButton>();
                // A fresh GUID group name per render keeps these radios in a group of their own.
                string group = Guid.NewGuid().ToString("N");
                foreach (var option in ((JArray)activity["options"]!).OfType<JObject>())
                {
                    // IsChecked is set before the Checked handler is attached, so restoring the
                    // saved choice does not mark the form dirty.
                    var radio = new RadioButton { Content = OptionText(activity, option), Tag = option.Value<string>("id"), GroupName = group, FontSize = 20, MinHeight = 48, IsChecked = response.Value<string>("choice") == option.Value<string>("id") };
                    AutomationProperties.SetAutomationId(radio, "ActivityOption-" + option["id"]);
                    radio.Checked += (_, _) => _dirty = true;
                    _content.Children.Add(radio);
                    radios.Add(radio);
                }
                Button("Предај одговор", "ActivitySubmit", async () =>
                {
                    // Submitting with no radio checked counts as invalid input. Otherwise the Tag
                    // (the option id) is sent with empty text.
                    var selected = radios.SingleOrDefault(r => r.IsChecked == true) ?? throw new AlmanacValueException(false);
                    await _service.AnswerAsync(activity, (string)selected.Tag!, "");
                    await Detail(activity);
                }, true);
            }
        }
        if (data.Value<bool>("canWrite")) Button("Пријави проблем приватно", "ActivityReport", () => { Report(activity); return Task.CompletedTask; }, true);
        Button("Историја", "ActivityHistory", () => History(activity, data.Value<long>("childId"), 0));
    }

    /// <summary>
    /// activity is null when creating. roster is a list response whose children become checkboxes.
    /// detail, when present, provides the children to pre-check.
    /// </summary>
    private void Editor(JObject? activity, JObject roster, JObject? detail = null)
    {
        Reset();
        Add(T("Нацртот не им се прикажува на децата до објавување."));
        var kind = Choice("Вид активност", "ActivityKind", [("poll", "Анкета"), ("selfassessment", "Самопроцена"), ("challenge", "Предизвик")], activity?.Value<string>("kind") ?? "selfassessment");
        var title = Field("Наслов", "ActivityDraftTitle", 150, activity?.Value<string>("title") ?? "");
        var instructions = Field("Упатство", "ActivityDraftInstructions", 4000, activity?.Value<string>("instructions") ?? "", true);
        var setting = Choice("Место", "ActivitySetting", [("center", "Во центарот"), ("home", "Дома")], activity?.Value<string>("setting") ?? "center");
        // A saved due date is parsed strictly as yyyy-MM-dd with the invariant culture; an empty
        // or missing value leaves the picker without a date.
        var due = new CalendarDatePicker { Header = T("Рок (незадолжителен)"), Date = activity?.Value<string>("dueDate") is { Length: > 0 } d ? new DateTimeOffset(DateTime.ParseExact(d, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)) : null };
        ValueControls.Apply(due, _language);
        AutomationProperties.SetAutomationId(due, "ActivityDueDate");
        due.DateChanged += (_, _) => _dirty = true;
        _content.Children.Add(due);
        // For an existing poll, the option texts are prefilled one per line; any other kind starts
        // with an empty box.
        var options = Field("Опции за анкета: една во секој ред, од 2 до 8", "ActivityDraftOptions", 1608, activity?.Value<string>("kind") == "poll" ? string.Join("\n", ((JArray)activity["options"]!).OfType<JObject>().Select(o => o.Value<string>("text")!)) : "", true);
        options.Visibility = Selected(kind) == "poll" ? Visibility.Visible : Visibility.Collapsed;
        // The options box is visible only while the selected kind is poll, both at build time and
        // after every kind change.
        kind.SelectionChanged += (_, _) => options.Visibility = Selected(kind) == "poll" ? Visibility.Visible : Visibility.Collapsed;
        Add(T("Избери деца"));
        var targetIds = detail?["targetIds"] as JArray;
        // Without a detail (new activity) no child starts checked.
        var ids = targetIds != null ? targetIds.Select(i => i.Value<long>()).ToHashSet() : new HashSet<long>();
        var choices = new List<CheckBox>();
        if (detail != null && detail.Value<long>("storedTargetCount") > ids.Count) Add(T("Дел од првичните деца веќе не се во тековниот дозволен опфат."));
        foreach (var child in ((JArray)roster["children"]!).OfType<JObject>())
        {
            var c = new CheckBox { Content = child.Value<string>("name"), Tag = child.Value<long>("id"), IsChecked = ids.Contains(child.Value<long>("id")) };
            AutomationProperties.SetAutomationId(c, "ActivityChild-" + child["id"]);
            c.Checked += (_, _) => _dirty = true; c.Unchecked += (_, _) => _dirty = true;
            choices.Add(c); _content.Children.Add(c);
        }
        Button("Зачувај нацрт", "ActivityDraftSave", async () =>
        {
            string selectedKind = Selected(kind)!;
            var opts = new JArray();
            if (selectedKind == "poll")
            {
                // The input is normalised by dropping carriage returns, splitting on newlines,
                // trimming, and removing blank lines. For example, "Yes\r\n\r\n No \n" becomes
                // ["Yes", "No"].
                string[] texts = options.Text.Replace("\r", "").Split('\n').Select(s => s.Trim()).Where(s => s.Length > 0).ToArray();
                // A poll needs from 2 to 8 options of at most 200 characters each; anything else
                // is rejected as invalid input.
                if (texts.Length < 2 || texts.Length > 8 || texts.Any(s => s.Length > 200)) throw new AlmanacValueException(false);
                // Ids are assigned by position (o1, o2, …), so reordering lines on an edit gives a
                // text a different id.
                for (int i = 0; i < texts.Length; i++) opts.Add(new JObject { ["id"] = "o" + (i + 1), ["text"] = texts[i] });
            }
            var selected = new JArray(choices.Where(c => c.IsChecked == true).Select(c => (long)c.Tag!));
            // At least one child, a title and instructions are required; options for other kinds
            // are sent as an empty array.
            if (selected.Count == 0 || string.IsNullOrWhiteSpace(title.Text) || string.IsNullOrWhiteSpace(instructions.Text)) throw new AlmanacValueException(false);
            // A missing due date is sent as an empty string, and a chosen date is formatted
            // through WireDate.
            var draft = new JObject { ["kind"] = selectedKind, ["title"] = title.Text, ["instructions"] = instructions.Text, ["setting"] = Selected(setting), ["dueDate"] = due.Date == null ? "" : AlmanacValues.WireDate(due.Date), ["options"] = opts };
            var saved = await _service.DraftAsync(activity, draft, selected);
            // After saving, the list is reloaded and the saved activity is opened only if its
            // activityId is among the items of the current page; otherwise the list stays shown.
            await List();
            if (((JArray)_list!["items"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("id") == saved.Value<long>("activityId")) is { } row) await Detail(row);
        }, true);
        // With unsaved input, the discard prompt is shown with no next action, so discarding hides
        // the whole dialog. Without changes, Cancel returns to the list.
        Button("Откажи", "ActivityDraftCancel", () => { if (_dirty) ConfirmDiscard(); else return List(); return Task.CompletedTask; });
        // Leaves the freshly built form clean, so only edits the user makes afterwards count as
        // unsaved.
        _dirty = false;
    }

    /// <summary>
    /// A reason is optional for publish but required for close and withdraw. The method returns a
    /// completed Task so it can serve directly as a Button action.
    /// </summary>
    private Task Decision(JObject activity, string command)
    {
        Reset();
        Add(activity.Value<string>("title")!);
        Add(T(command == "publish" ? "Објави ја оваа верзија за избраните деца?" : "Потврди ја промената со причина."));
        var reason = Field("Причина", "ActivityReason", 1000, "", true);
        Button(command == "publish" ? "Објави" : command == "close" ? "Затвори активност" : "Повлечи активност", "ActivityStateConfirm", async () =>
        {
            if (command != "publish" && string.IsNullOrWhiteSpace(reason.Text)) throw new AlmanacValueException(false);
            await _service.StateAsync(activity, command, reason.Text);
            await List();
        }, true);
        Button("Откажи", "ActivityStateCancel", () => Detail(activity));
        _dirty = false;
        return Task.CompletedTask;
    }

    /// <summary>
    /// The "return" decision is offered only when the detail response allows it, and the default
    /// decision is "reply". Feedback is required; the internal note may be empty.
    /// </summary>
    private void Review(JObject data, JObject activity, JObject target)
    {
        Reset();
        Add(target.Value<string>("name")!);
        var response = (JObject)target["response"]!;
        ShowResponse(activity, response);
        var feedback = Field("Наставнички одговор", "ActivityReviewFeedback", 1000, response.Value<string>("feedback") ?? "", true);
        var note = Field("Интерна белешка", "ActivityReviewInternal", 1000, response.Value<string>("internalNote") ?? "", true);
        var choices = new List<(string, string)> { ("reply", "Одговор"), ("accept", "Прифати"), ("decline", "Не е прифатено") };
        if (data.Value<bool>("canReturn")) choices.Add(("return", "Врати за доработка"));
        var decision = Choice("Постапка", "ActivityReviewDecision", choices.ToArray(), "reply");
        Button("Зачувај", "ActivityReviewSave", async () =>
        {
            if (string.IsNullOrWhiteSpace(feedback.Text)) throw new AlmanacValueException(false);
            await _service.ReviewAsync(activity, target.Value<long>("childId"), feedback.Text, note.Text, Selected(decision)!);
            // After saving, the detail reopens at the response page recorded in the detail data,
            // so the teacher returns to where the child is listed.
            await Detail(activity, data.Value<int>("responsePage"));
        }, true);
        Button("Откажи", "ActivityReviewCancel", () => Detail(activity, data.Value<int>("responsePage")));
        _dirty = false;
    }

    /// <summary>
    /// The default category is "help". The description is not checked before sending; after
    /// sending, the child's own report list is shown from its first page.
    /// </summary>
    private void Report(JObject activity)
    {
        Reset();
        Add(T("Пријавата ја гледа управата. Наставникот не ја гледа содржината на пријавата."));
        var kind = Choice("Проблем", "ActivityReportKind", [("technical", "Технички проблем"), ("inappropriate", "Несоодветна содржина"), ("help", "Ми треба помош"), ("other", "Друго")], "help");
        var detail = Field("Опис", "ActivityReportDetail", 1000, "", true);
        Button("Испрати пријава", "ActivityReportSend", async () => { await _service.ReportAsync(activity, Selected(kind)!, detail.Text); await Reports(0); }, true);
        Button("Откажи", "ActivityReportCancel", () => Detail(activity));
        _dirty = false;
    }

    /// <summary>
    /// Paging is passed as an argument rather than stored, so leaving through Back and coming in
    /// again starts at page 0.
    /// </summary>
    private async Task Reports(int page)
    {
        var data = await _service.ReportsAsync(page);
        Reset();
        Button("Назад", "ActivityReportsBack", List);
        foreach (var x in ((JArray)data["items"]!).OfType<JObject>())
        {
            Add($"{T("Пријава")} {x["id"]} · {T(x.Value<string>("state") == "open" ? "Отворена" : "Разрешена")}", "ActivityOwnReport-" + x["id"]);
            string? reply = x.Value<string>("reply");
            if (reply is { Length: > 0 }) Add(reply, "ActivityReportReply-" + x["id"]);
        }
        if (((JArray)data["items"]!).Count == 0) Add(T("Нема записи."));
        if (page > 0) Button("Претходна", "ActivityReportsPrevious", () => Reports(page - 1));
        if (data.Value<bool>("hasMore")) Button("Следна", "ActivityReportsNext", () => Reports(page + 1));
    }

    /// <summary>
    /// Withdrawing opens Moderate with no report. Each open report gets a resolve button that opens
    /// Moderate with that report. Both require canWrite.
    /// </summary>
    private void AdminDetail(JObject data, JObject activity, int page)
    {
        if (data.Value<bool>("canWrite") && activity.Value<string>("state") != "withdrawn")
            Button("Повлечи активност", "ActivityAdminWithdraw", () => { Moderate(activity, null); return Task.CompletedTask; }, true);
        foreach (var report in ((JArray)data["reports"]!).OfType<JObject>())
        {
            Add($"{T("Пријава")} {report["id"]} · {T("Дете")} {report["childId"]} · {T(report.Value<string>("state") == "open" ? "Отворена" : "Разрешена")}");
            Add(report.Value<string>("detail") ?? "", "ActivityAdminReport-" + report["id"]);
            string? reply = report.Value<string>("reply");
            if (reply is { Length: > 0 }) Add(reply);
            if (data.Value<bool>("canWrite") && report.Value<string>("state") == "open")
                Button("Разреши пријава", "ActivityResolve-" + report["id"], () => { Moderate(activity, report); return Task.CompletedTask; }, true);
        }
        if (page > 0) Button("Претходна", "ActivityAdminPrevious", () => Detail(activity, page - 1));
        if (data.Value<bool>("hasMoreReports")) Button("Следна", "ActivityAdminNext", () => Detail(activity, page + 1));
    }

    /// <summary>
    /// A reason is always required. A reply to the child is required only when a report is being
    /// resolved, because the reply field exists only then; a withdrawal sends an empty reply.
    /// </summary>
    private void Moderate(JObject activity, JObject? report)
    {
        Reset();
        Add(activity.Value<string>("title")!);
        var reason = Field("Причина", "ActivityModerationReason", 1000, "", true);
        var reply = report == null ? null : Field("Одговор до детето", "ActivityModerationReply", 1000, "", true);
        Button("Потврди", "ActivityModerationConfirm", async () =>
        {
            if (string.IsNullOrWhiteSpace(reason.Text) || (reply != null && string.IsNullOrWhiteSpace(reply.Text))) throw new AlmanacValueException(false);
            await _service.ModerateAsync(activity, report, reason.Text, reply?.Text ?? "");
            await List();
        }, true);
        Button("Откажи", "ActivityModerationCancel", () => Detail(activity));
        _dirty = false;
    }

    /// <summary>
    /// History pages by cursor: before is 0 for the newest entries, and "older" passes the
    /// nextBeforeId from the response. Back returns to the first page of the activity's detail.
    /// </summary>
    private async Task History(JObject activity, long child, long before)
    {
        var data = await _service.HistoryAsync(activity, child, before);
        Reset();
        Button("Назад", "ActivityHistoryBack", () => Detail(activity));
        foreach (var e in ((JArray)data["items"]!).OfType<JObject>())
        {
            Add($"{AlmanacValues.DisplayInstant(e.Value<string>("at")!, _language)} · {Event(e.Value<string>("kind")!)}");
            var payload = (JObject)e["payload"]!;
            // Shows text, feedback and reply from each event payload when they are non-empty; the
            // internal note is added only for teachers.
            foreach (string key in new[] { "text", "feedback", "reply" })
            {
                string? text = payload.Value<string>(key);
                if (text is { Length: > 0 }) Add(text);
            }
            if (Role == (int)User_Role.Teacher)
            {
                string? note = payload.Value<string>("internalNote");
                if (note is { Length: > 0 }) Add($"{T("Интерна белешка")}: {note}");
            }
        }
        if (((JArray)data["items"]!).Count == 0) Add(T("Нема записи."));
        if (data.Value<bool>("hasMore")) Button("Постари записи", "ActivityHistoryMore", () => History(activity, child, data.Value<long>("nextBeforeId")));
    }

    /// <summary>
    /// These mappings fall through to their last label. An unknown state shows as withdrawn, an
    /// unknown kind as challenge, an unknown response state as reviewed, and an unknown event as
    /// resolved.
    /// </summary>
    private string State(string state) => T(state == "draft" ? "Нацрт" : state == "published" ? "Објавено" : state == "closed" ? "Затворено" : "Повлечено");
    private string Kind(string kind) => T(kind == "poll" ? "Анкета" : kind == "selfassessment" ? "Самопроцена" : "Предизвик");
    private string ResponseState(string state) => T(state == "none" ? "Нема предаден одговор" : state == "submitted" ? "Предадено" : state == "returned" ? "Вратено за доработка" : "Прегледано");
    /// <summary>
    /// Self-assessment options are labelled by id, with any id other than "understood" or "help"
    /// taking the third label; options of other kinds show their own text.
    /// </summary>
    private string OptionText(JObject activity, JObject option) => activity.Value<string>("kind") == "selfassessment" ? T(option.Value<string>("id") == "understood" ? "Разбрав" : option.Value<string>("id") == "help" ? "Ми треба помош" : "Сакам уште вежбање") : option.Value<string>("text")!;
    private string Event(string kind) => T(kind == "create" ? "Создаден нацрт" : kind == "edit" ? "Променет нацрт" : kind == "publish" ? "Објавено" : kind == "close" ? "Затворено" : kind is "withdraw" or "moderation" ? "Повлечено" : kind == "answer" ? "Предадено" : kind == "review" ? "Наставнички одговор" : kind == "report" ? "Пријава" : "Разрешена");
}
