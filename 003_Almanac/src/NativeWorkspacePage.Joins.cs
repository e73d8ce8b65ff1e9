using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

/// <summary>
/// Members the workspace's files call and no file defines.
/// </summary>
public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// The settings card that LanguagesAsync fills with the group languages, and the language
    /// editor state its "add" action sets.
    /// </summary>
    StackPanel languages;
    long _languageId;
    string _languageView;
    /// <summary>
    /// Set while the page is closing; a save made then stays on the editor.
    /// </summary>
    bool _closing;

    /// <summary>
    /// Sends one period change under the given portal action.
    /// </summary>
    Task SaveAsync(JObject data, string action) => _service.PortalAsync(action, data);

    /// <summary>
    /// Edits a period's name and dates in the period editor ("period_save"). True only when the
    /// change was saved. copyOf is not sent, so a copy opens the editor on a new, empty period.
    /// </summary>
    async Task<bool> PeriodEditAsync(JObject? period, long? copyOf = null) =>
        await CenterPeriodDialogs.ChangeAsync(_service, XamlRoot, ActualTheme, _language, "period_save", period) is not null;

    /// <summary>
    /// True only for a JSON true; a missing value, null or any other type reads as false.
    /// </summary>
    static bool Bool(JToken? value) => value?.Type == JTokenType.Boolean && value.Value<bool>();

    static bool B(JObject row, string key) => Bool(row[key]);

    static long Id(JObject row) => row.Value<long>("id");

    /// <summary>
    /// The other half of the metric row editor: the result view it belongs to and its row.
    /// </summary>
    private sealed partial class MetricRowScope
    {
        public MetricResultsScope view;
        public JObject row;
    }

    /// <summary>
    /// State of the complaints list: the period filter and the new-complaint action.
    /// </summary>
    private sealed class ComplaintsView
    {
        public NativeWorkspacePage page;
        public ComboBox periods;

        internal bool IsSelectedPeriod(ComboBoxItem item) => item.Tag?.ToString() == page._complaintPeriodId.ToString();

        /// <summary>
        /// A missing or non-numeric tag falls back to 0, all periods; a new period restarts paging.
        /// </summary>
        internal async void OnPeriodChanged(object sender, SelectionChangedEventArgs e)
        {
            page._complaintPeriodId = long.TryParse((periods.SelectedItem as ComboBoxItem)?.Tag?.ToString(), out var period) ? period : 0;
            page._page = 0;
            await page.Run(page.ComplaintsAsync, true);
        }

        internal Task NewComplaintAsync() => page.ComplaintEditorAsync(null);
    }

    private sealed class ComplaintRow
    {
        public ComplaintsView view;
        public JObject row;

        internal Task OpenAsync() => view.page.ComplaintEditorAsync(row);

        internal Task HistoryAsync() => view.page.HistoryAsync("complaint_history", row);
    }

    /// <summary>
    /// Gives a group the chosen program, or none, in the server curriculum catalogue.
    /// </summary>
    Task UpdateGroupAssignment(long groupId, Guid? programId) => CenterCurriculumPreview.UpdateAsync(_navigation, _service, data =>
    {
        data.Assignments.RemoveAll(a => a.GroupId == groupId);
        if (programId is { } id) data.Assignments.Add(new CurriculumAssignment(groupId, id));
    });

    /// <summary>
    /// The child dossier's state that its section views and link scopes read: the page, the child
    /// and its module, the visible sections and the detail area with its loading indicator.
    /// </summary>
    private sealed partial class DossierPaths
    {
        public NativeWorkspacePage page;
        public string module;
        public long childId;
        public Func<Task>? backToList;
        public JObject? child;
        public Dictionary<string, ChildSection> visible;
        public StackPanel detail;
        public TextBlock loadingText;
        public ProgressRing sectionRing;
        public StackPanel sectionLoading;

        Task ShowDossierAsync(string key) => page.ShowChildDossierById(module, childId, backToList, key);

        internal Task ReopenSectionAsync(string key) => OpenSectionAsync(key);
    }

    private sealed partial class RecordHistory
    {
        /// <summary>
        /// Appends the next page of a lifecycle record's history. The page moves on only after a
        /// successful load, so a failed page is asked for again on the next click.
        /// </summary>
        public async Task LoadAsync()
        {
            Next!.IsEnabled = false;
            try
            {
                var response = await Owner!._lifecycle.HistoryAsync(Kind!, Id, Page);
                foreach (var item in ((JArray)response["items"]!).OfType<JObject>())
                    Entries!.Children.Add(Owner.Text(
                        item["date"]?.ToString() + " · #" + item["actorId"]?.ToString() + " · " + Owner.T(Owner.LifecycleAction(item.Value<string>("action") ?? "")) + "\n"
                        + item["decision"]?.ToString() + " · " + item["reason"]?.ToString(), 15));
                if (Page == 0 && Entries!.Children.Count == 0)
                    Entries.Children.Add(Owner.Text(Owner.T("Нема записи."), 15));
                Page++;
                Next.Visibility = response.Value<bool>("hasMore") ? Visibility.Visible : Visibility.Collapsed;
            }
            catch (Exception ex)
            {
                Error!.Message = PortalErrorLocalization.Message(ex, Owner!._language);
                Error.IsOpen = true;
                Error.Severity = InfoBarSeverity.Error;
            }
            finally { Next.IsEnabled = true; }
        }
    }

    /// <summary>
    /// Moves a year one step on (open, finish, close) with the decision evidence, then reloads the
    /// years.
    /// </summary>
    async Task NextYearActionAsync(long id, JObject row, string action)
    {
        var form = new NativeForm(_language);
        form.Children.Add(Text(F(row, "name"), 18));
        form.Evidence(true);
        if (await EditAsync(action == "year_open" ? "Отвори воспитна година" : action == "year_finish" ? "Започни завршување" : "Заклучи воспитна година", form, async values =>
        {
            var request = Request(row);
            request["requestId"] = values["_requestId"];
            foreach (var key in new[] { "decision", "reason", "signedOriginal" }) request[key] = values[key] ?? "";
            await _service.PortalAsync(action, request);
        })) await YearsAsync();
    }

    /// <summary>
    /// The template editor's state: the page, the template row, its form and document, the field
    /// picker and the two cached actions.
    /// </summary>
    private sealed partial class TemplateEditor
    {
        public NativeWorkspacePage page;
        public JObject row;
        public NativeForm form;
        public NativeDocumentEditor editor;
        public ComboBox placeholders;
        public Func<JObject, Task> insertFieldAction;
        public Func<Task> saveAction;
    }

    /// <summary>
    /// Stored HTML as plain text: tags become spaces.
    /// </summary>
    static string Clean(string? html) => System.Text.RegularExpressions.Regex.Replace(html ?? "", "<[^>]+>", " ").Trim();

    static Microsoft.UI.Xaml.Media.Brush Theme(string key) => (Microsoft.UI.Xaml.Media.Brush)Application.Current.Resources[key];

    /// <summary>
    /// The history lines' accent text and the rule under each entry.
    /// </summary>
    static Microsoft.UI.Xaml.Media.Brush Accent => Theme("AccentTextFillColorPrimaryBrush");
    static Microsoft.UI.Xaml.Media.Brush Rule => Theme("DividerStrokeColorDefaultBrush");

    /// <summary>
    /// Lessons and topics are written by centre administrators.
    /// </summary>
    bool CanWrite() => Center && Admin;

    /// <summary>
    /// Moves a topic or lesson to another state, then reloads the subject's outline.
    /// </summary>
    async Task TransitionRowAsync(string module, JObject row, string state)
    {
        await _service.PortalAsync("transitionObject", new JObject { ["module"] = module, ["objectId"] = row.Value<long>("id"), ["state"] = state, ["requestId"] = Guid.NewGuid().ToString() });
        await SubjectLessonsAsync(_subjectId);
    }
}

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Shows a failure on a status bar of its own, such as a dialog's, as Error does on the page's.
    /// </summary>
    void Error(InfoBar bar, Exception error)
    {
        bar.Message = T(error.Message);
        bar.Severity = InfoBarSeverity.Error; bar.IsOpen = true;
    }

    /// <summary>
    /// A form value that must be present: an empty or missing one is refused before any request.
    /// </summary>
    string RequiredValue(JObject values, string key) => values.Value<string>(key) is { Length: > 0 } value
        ? value : throw new InvalidOperationException(T("Пополнете ги задолжителните полиња."));

    /// <summary>
    /// An optional form value; a missing one, or one equal to the empty marker, is sent as null.
    /// </summary>
    static string? NullableValue(JObject values, string key, string empty) => values.Value<string>(key) is { } value && value != empty ? value : null;

    /// <summary>
    /// Evidence histories list each change as an event with its record under "record"; a page
    /// reads as those records, each carrying its event's revision, action, actor and time.
    /// </summary>
    private static class EvidenceHistory
    {
        internal static JObject Page(JObject data, string kind)
        {
            // Every evidence kind (consents, guardian rights, privacy requests) pages the same way.
            if (data["items"] is not JArray items) throw new AlmanacContractException();
            var page = (JObject)data.DeepClone();
            page["items"] = new JArray(items.OfType<JObject>().Select(item =>
            {
                if (item["record"] is not JObject record) return (JObject)item.DeepClone();
                var flat = (JObject)record.DeepClone();
                foreach (var key in new[] { "revision", "action", "actorId", "at" })
                    if (item[key] is { } value) flat[key] = value.DeepClone();
                return flat;
            }));
            return page;
        }
    }

    private sealed partial class CenterCalendarScope
    {
        /// <summary>
        /// True when a reservation of the location or room holds the term: the room itself, or a
        /// room at that location.
        /// </summary>
        internal bool ResourceBound(string resourceId, JObject term) => resourceBindings!.Any(binding =>
            binding.Value<long>("termId") == term.Value<long>("id")
            && (binding["roomId"]?.ToString() == resourceId || binding["snapshot"]?["locationId"]?.ToString() == resourceId));

        /// <summary>
        /// A booking's term is in view when it exists and its date falls on the given day, or in
        /// that day's week for the "week" scope.
        /// </summary>
        bool TermMatches(string termId, string? scope, string? date) =>
            byId!["ec_terms"].GetValueOrDefault(termId) is { } term
            && AlmanacValues.TryWireDate(page.F(term, "date"), out var day) && AlmanacValues.TryWireDate(date, out var selected)
            && CenterCalendarRules.InView(day, selected, scope == "week");
    }

    /// <summary>
    /// Applies a change that leaves the current view once its unsaved input may be dropped; false
    /// when the user keeps the input.
    /// </summary>
    async Task<bool> NavigateChecked(Action change)
    {
        if (!await ConfirmDiscardAsync()) return false;
        _dirty = false;
        change();
        return true;
    }

    /// <summary>
    /// The history entry of a centre link names the change the service recorded.
    /// </summary>
    string CenterIdentityActionLabel(string? action) => T(action switch
    {
        "center_identity_link" => "Поврзи",
        "center_identity_unlink" => "Повлечи поврзување",
        _ => action ?? ""
    });

    string CenterPublicationActionLabel(string? action) => T(action switch
    {
        "center_publication_publish" or "publish" => "Одобри објава",
        "center_publication_revoke" or "revoke" => "Повлечи објава",
        _ => action ?? ""
    });

    private static class CenterPublicationContract
    {
        /// <summary>
        /// The progress record's revision that a publication observed; 0 means none was.
        /// </summary>
        internal static string ObservationLabel(string revision) => revision == "0" ? "—" : "v" + revision;
    }

    /// <summary>
    /// A plain action button for a result list; the key names it for automation.
    /// </summary>
    Button Button(string key, string text, Action click)
    {
        var button = new Button { Content = text, HorizontalAlignment = HorizontalAlignment.Stretch, HorizontalContentAlignment = HorizontalAlignment.Left };
        if (key.Length > 0) Microsoft.UI.Xaml.Automation.AutomationProperties.SetAutomationId(button, key);
        button.Click += (_, _) => click();
        return button;
    }

    /// <summary>
    /// Counts child dossier renders, so a section that finishes loading after a newer render or
    /// after the page closed (generation 0) is dropped.
    /// </summary>
    int _dossierGeneration;
    int _pageGeneration => _disposed ? 0 : _dossierGeneration;

    /// <summary>
    /// The new-consent form's state: the page, the form, the last page of pair choices, its page
    /// number and the loader that fetches it.
    /// </summary>
    private sealed partial class NewConsentScope
    {
        public NativeWorkspacePage page;
        public NativeForm form;
        public JArray choices = [];
        public int optionPage;
        public Func<Task> loadOptions;
    }
}

internal static class NativeWorkspaceExtensions
{
    /// <summary>
    /// Runs the action on the value and returns the value, so a control can be wired inside an
    /// initializer.
    /// </summary>
    internal static T Also<T>(this T value, Action<T> action)
    {
        action(value);
        return value;
    }

    /// <summary>
    /// The values the selector gives, leaving out the nulls.
    /// </summary>
    internal static IEnumerable<TResult> Choose<T, TResult>(this IEnumerable<T> source, Func<T, TResult?> selector) where TResult : class =>
        source.Select(selector).OfType<TResult>();
}
