/*
 * Handles paging and search for the center identity list. Builds "load more" history views for
 * identity and publication records, and renders child cards and the child identity panel. Page and
 * search changes first ask whether to discard unsaved edits. They then clear the dirty flag and
 * reload through CenterIdentitiesAsync, using the shared _centerIdentityPage and
 * _centerIdentitySearch fields. HistoryPager returns a loader whose captured cursor moves forward
 * on each load, and the same loader is wired to the more button.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// The step is added as given, with no bounds check here: from page 2, a step of -1 loads page
    /// 1. The dirty flag is cleared only once the user agrees to discard.
    /// </summary>
    private async Task ChangeCenterIdentityPageAsync(int step)
    {
        if (!await ConfirmDiscardAsync())
            return;
        _dirty = false;
        _centerIdentityPage = _centerIdentityPage + step;
        await CenterIdentitiesAsync();
    }

    /// <summary>
    /// The trimmed text becomes the filter, so a search of only spaces acts as an empty search. The
    /// page resets to 0 so a new query starts at its first page.
    /// </summary>
    private async Task SearchCenterIdentitiesAsync(TextBox search)
    {
        if (!await ConfirmDiscardAsync())
            return;
        _dirty = false;
        _centerIdentitySearch = search.Text.Trim();
        _centerIdentityPage = 0;
        await CenterIdentitiesAsync();
    }

    private Task OpenCenterIdentityHistoryAsync(CenterIdentityService service, JObject row) =>
        Run(() => CenterIdentityHistoryAsync(service, row), true);

    private Func<Task> CenterIdentityHistoryPager(CenterIdentityService service, JObject row, Button more, StackPanel entries, long before) =>
        HistoryPager(more, entries, before, next => service.HistoryAsync(row, next), CenterIdentityHistoryLine);

    private Func<Task> CenterPublicationHistoryPager(CenterPublicationService service, JObject row, Button more, StackPanel entries, long before) =>
        HistoryPager(more, entries, before, next => service.HistoryAsync(row, next), CenterPublicationHistoryLine);

    /// <summary>
    /// LoadAsync closes over the before parameter, so each run moves the shared cursor forward. The
    /// returned delegate loads the first page, and later clicks on more fetch older entries. The
    /// button is disabled while a request runs and re-enabled in finally, even if the request
    /// throws.
    /// </summary>
    private Func<Task> HistoryPager(Button more, StackPanel entries, long before, Func<long, Task<JObject>> history, Func<JObject, string> describe)
    {
        async Task LoadAsync()
        {
            more.IsEnabled = false;
            try
            {
                JObject page = await history(before);
                foreach (JObject entry in ((JArray)page["items"]).OfType<JObject>())
                    entries.Children.Add(Text(describe(entry), 15));
                // The placeholder is added only when entries is still empty, counting lines from
                // earlier pages too.
                if (entries.Children.Count == 0)
                    entries.Children.Add(Text(T("Нема записи."), 15));
                // If a page returns nextBeforeId 120, the next load requests history before 120.
                // More is hidden once hasMore is false.
                before = page.Value<long>("nextBeforeId");
                more.Visibility = page.Value<bool>("hasMore") ? Visibility.Visible : Visibility.Collapsed;
            }
            finally
            {
                more.IsEnabled = true;
            }
        }
        // Errors from a click are shown as a line in entries. The first load, returned below, is
        // not wrapped here, so its caller sees any failure.
        more.Click += async (_, _) =>
        {
            try
            {
                await LoadAsync();
            }
            catch (Exception exception)
            {
                entries.Children.Add(Text(T(exception.Message), 15));
            }
        };
        return LoadAsync;
    }

    /// <summary>
    /// An action equal to center_identity_link shows the link label, and any other action shows the
    /// unlink label. A missing revision, userId or actorId gives null from ?.ToString(), which
    /// Concat treats as empty.
    /// </summary>
    private string CenterIdentityHistoryLine(JObject entry) => string.Concat(
        AlmanacValues.DisplayInstant(entry.Value<string>("at"), _language),
        " · ",
        T(entry.Value<string>("action") == "center_identity_link" ? "Поврзи" : "Повлечи поврзување"),
        " · ",
        T("Верзија"),
        " ",
        entry["revision"]?.ToString(),
        "\nXNet #",
        entry["userId"]?.ToString(),
        " · ",
        T("Одобрил"),
        " #",
        entry["actorId"]?.ToString(),
        "\n",
        entry.Value<string>("reason"));

    /// <summary>
    /// The active flag picks the published or withdrawn label. The audience text comes from
    /// PublicationAudience.
    /// </summary>
    private string CenterPublicationHistoryLine(JObject entry) => string.Concat(
        AlmanacValues.DisplayInstant(entry.Value<string>("at"), _language),
        " · ",
        T(entry.Value<bool>("active") ? "Објавено" : "Повлечено"),
        " · ",
        T("Верзија"),
        " ",
        entry["revision"]?.ToString(),
        " · ",
        PublicationAudience(entry.Value<string>("audience")),
        "\n",
        entry.Value<string>("reason"));

    private void RenderChildCards(
        TextBox search,
        FlowPanel cards,
        List<JObject> rows,
        CenterChildPortraitService portraits,
        string module,
        bool serverPortraits,
        Func<Task> backToList)
    {
        string query = search.Text.Trim();
        cards.Children.Clear();
        // An empty query matches every row, because Contains with an empty string is true.
        foreach (JObject row in rows.Where(row => NativeChildIdentity.Name(row).Contains(query, StringComparison.CurrentCultureIgnoreCase)))
        {
            long childId = row.Value<long>("id");
            // childId is a fresh local on each pass, so each card's portrait loader and activation
            // use its own row.
            Button card = NativeChildIdentity.CreateCard(row, T, () => portraits.DisplayAsync(module, childId, serverPortraits));
            BindHomeCardActivation(card, () => Run(() => ShowChildDossierById(module, childId, backToList, "overview"), true));
            cards.Children.Add(card);
        }
        if (cards.Children.Count == 0)
            cards.Children.Add(Text(T("нема записи"), 15));
    }

    private static bool IsChildRow(JObject row, long childId) =>
        row.Value<long>("id") == childId;

    /// <summary>
    /// True only when both the id matches and the state is archived.
    /// </summary>
    private static bool IsArchivedChildRow(JObject row, long childId) =>
        row.Value<long>("id") == childId && row.Value<string>("state") == "archived";

    /// <summary>
    /// A section opens only if it has a definition and the school role is allowed to open that
    /// module key.
    /// </summary>
    private bool CanOpenChildSection(Dictionary<string, JObject> definitions, string key) =>
        definitions.ContainsKey(key) && SensitiveDataAccess.CanOpenModule(_navigation.School.Role, key);

    private async void OnChildDossierBack(object sender, RoutedEventArgs e)
    {
        // The delegate is read into a local before the null check, and nothing happens when no
        // handler is set.
        Func<Task> back = ChildDossierBackRequested;
        if (back != null)
            await back();
    }

    private void ShowChildIdentity(
        ContentControl identityHost,
        JObject child,
        long childId,
        CenterChildPortraitService portraits,
        string module,
        bool serverPortraits,
        Func<Task> serverPortraitEdit,
        Func<Task> localPortraitEdit)
    {
        // Editing needs Admin and a state other than archived or calculated. serverPortraits picks
        // which editor is passed, and null means the panel gets no edit action.
        bool canEdit = Admin && child.Value<string>("state") is not ("archived" or "calculated");
        identityHost.Content = NativeChildIdentity.Create(
            child,
            T("Досие на детето"),
            T,
            () => portraits.DisplayAsync(module, childId, serverPortraits),
            canEdit ? serverPortraits ? serverPortraitEdit : localPortraitEdit : null);
    }
}
