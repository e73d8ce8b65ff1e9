/*
 * Builds the center-admin screens that link center records to approved profiles and that approve
 * or revoke publications, drawing each into the shared _records panel from a paged server read.
 * Each list method registers itself with BeginList, requires admin rights and a contract version
 * in _profile, creates its service once from the current navigation, and drops its result if the
 * page was disposed or navigation changed during the await. Decision dialogs run the service call
 * inside EditAsync. Only when that reports a save do they rebuild the list through Run and show
 * IdentitySaved. History dialogs load entries in pages keyed by a nextBefore cursor and append
 * each page to the same panel.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Each call redraws the whole screen from a fresh read. Search text and page index live in
    /// fields, so the search, paging and post-save handlers change those fields and call this
    /// method again instead of patching controls.
    /// </summary>
    private async Task CenterIdentitiesAsync()
    {
        BeginList(CenterIdentitiesAsync);
        await RequireCenterAdminAsync();
        AlmanacContract.RequireVersion(_profile, "centerIdentityVersion");
        var navigation = _navigation!;
        // The service is created on the first call only and reused afterwards, keeping the user
        // and school of the navigation that existed then.
        _centerIdentities ??= new(navigation.User, navigation.School);
        var service = _centerIdentities;
        var data = await service.ReadAsync(_centerIdentitySearch, _centerIdentityPage);
        // The navigation is captured before the awaits. If _navigation was replaced or the page
        // disposed while waiting, the stale data is discarded so it never draws into another
        // screen.
        if (_disposed || !ReferenceEquals(navigation, _navigation)) return;
        _records.Children.Add(Text(T("Поврзувањето потврдува идентитет. Не доделува старателски права, согласност или пристап до детски податоци."), 15));
        var search = new TextBox { Header = T("Пребарај центарски запис"), Text = _centerIdentitySearch, MaxLength = 100 };
        AutomationProperties.SetAutomationId(search, "CenterIdentitySearch");
        _records.Children.Add(search);
        ActionButton(_records, "Пребарај", async () =>
        {
            // The new search text and page 0 are stored, and the list reloaded, only when
            // NavigateChecked returns true. Resetting to page 0 keeps a new search from opening on
            // a later page of the old results.
            if (!await NavigateChecked(() =>
            {
                _centerIdentitySearch = search.Text.Trim();
                _centerIdentityPage = 0;
            })) return;
            await CenterIdentitiesAsync();
        });
        // Either truncation flag alone is enough to show the hint.
        if (data.Value<bool>("peopleTruncated") || data.Value<bool>("usersTruncated")) _records.Children.Add(Text(T("Изборот е ограничен. Прецизирајте го пребарувањето или проверете ги одобрените институциски профили."), 15));

        var form = new NativeForm(_language, _service!.SelectionScope);
        var kind = form.Choice("kind", "Улога", new[]
        {
            ("staff", T("Наставник")),
            ("child", T("Дете")),
            ("guardian", T("Родител / старател"))
        }, "staff");
        form.Reference("userId", "Одобрен XNet профил", _service.SelectionScope, "xnet_users", [], "");
        form.Text("reason", "Причина", "");
        ((TextBox)form.Inputs["reason"]).MaxLength = 1000;
        // The form's state object adds the record picker and narrows the profiles to the kind's
        // role; it runs before the default profile is chosen.
        var identity = new CenterIdentityLinkForm { page = this, search = search, form = form, data = data, service = service };
        kind.SelectionChanged += identity.OnKindChanged;
        identity.RefreshRecordChoices();
        // Preselects the first approved profile whose role matches the chosen kind, by its id;
        // index 0, the leading empty entry, leaves nothing selected when no profile fits.
        void SelectDefaultUser()
        {
            var selectedKind = form.Value("kind");
            var expected = CenterIdentityContract.Role(selectedKind);
            var users = Items(data, "users");
            for (var index = 0; index < users.Count; index += 1)
                if (users[index].Value<int>("role") == expected) { form.Set("userId", users[index]["id"]!.ToString()); return; }
            form.Select("userId", 0);
        }
        kind.SelectionChanged += (_, _) => SelectDefaultUser();
        SelectDefaultUser();
        ((TextBox)form.Inputs["reason"]).TextChanged += (_, _) => _dirty = true;
        var link = ActionButton(form, "Поврзи", async () =>
        {
            var selectedKind = form.Value("kind");
            // Picker index 0 is the empty entry, so subtracting 1 gives -1 when no profile is
            // chosen and the handler throws before freezing or sending anything. Index 3 becomes
            // 2.
            var userIndex = form.SelectedIndex("userId") - 1;
            if (userIndex < 0) throw new AlmanacValueException(false);
            // The id is parsed with the invariant culture. A non-numeric value throws here, still
            // before the form is frozen.
            var selectedUserId = int.Parse(form.Value("userId"), CultureInfo.InvariantCulture);
            var reason = form.Value("reason");
            // All values are read first, then every input is disabled so nothing can change while
            // the request runs.
            FreezeCenterIdentityForm(form);
            await Run(async () =>
            {
                // recordId is read and parsed here, inside Run, from the record picker that the
                // identity form adds.
                await service.LinkAsync(selectedKind, long.Parse(form.Value("recordId"), CultureInfo.InvariantCulture), selectedUserId, reason);
                // The dirty flag is cleared before the redraw, and the success status is shown
                // only after the rebuilt list is in place.
                _dirty = false;
                await CenterIdentitiesAsync();
                IdentitySaved();
            }, true);
        });
        AutomationProperties.SetAutomationId(link, "CenterIdentityLink");
        // Without write rights the form still renders, so the choices are visible, but the link
        // button is disabled.
        link.IsEnabled = data.Value<bool>("canWrite");
        _records.Children.Add(form);
        // Each link row becomes a card. An effective row reads as current, an active but not
        // effective row as needing a recheck, and any other row as withdrawn. Automation ids join
        // kind and recordId, for example CenterIdentityState-child-42.
        foreach (var row in ((JArray)data["links"]!).OfType<JObject>())
        {
            var card = Card($"{CenterIdentityKindLabel(row.Value<string>("kind"))} · {row.Value<string>("recordName")}", row.Value<string>("userName"));
            card.Children.Add(Text(T(row.Value<bool>("effective") ? "Поврзувањето е тековно" : row.Value<bool>("active") ? "Потребна е повторна проверка на поврзувањето" : "Поврзувањето е повлечено"), 15));
            var state = Text(T("Верзија") + ": " + row["revision"]!, 15);
            AutomationProperties.SetAutomationId(state, "CenterIdentityState-" + row["kind"]! + "-" + row["recordId"]!);
            card.Children.Add(state);
            var actions = new FlowPanel { Spacing = 8 };
            card.Children.Add(actions);
            var history = ActionButton(actions, "Историја", () => CenterIdentityHistoryAsync(service, row));
            AutomationProperties.SetAutomationId(history, "CenterIdentityHistory-" + row["kind"]! + "-" + row["recordId"]!);
            // Unlink is offered for active rows. Renew is offered only for inactive rows whose
            // record is still active, so a card shows at most one of the two.
            if (data.Value<bool>("canWrite") && row.Value<bool>("active"))
            {
                var unlink = ActionButton(actions, "Повлечи поврзување", () => CenterIdentityDecisionAsync(service, row, options: data, unlink: true));
                AutomationProperties.SetAutomationId(unlink, "CenterIdentityUnlink-" + row["kind"]! + "-" + row["recordId"]!);
            }
            if (data.Value<bool>("canWrite") && !row.Value<bool>("active") && row.Value<bool>("recordActive"))
            {
                var renew = ActionButton(actions, "Поврзи повторно", () => CenterIdentityDecisionAsync(service, row, options: data, unlink: false));
                AutomationProperties.SetAutomationId(renew, "CenterIdentityRenew-" + row["kind"]! + "-" + row["recordId"]!);
            }
        }
        if (((JArray)data["links"]!).Count == 0) _records.Children.Add(Text(T("Нема центарски поврзувања."), 15));
        var page = new FlowPanel { Spacing = 10 }; _records.Children.Add(page);
        page.Children.Add(Text(T("Страница") + " " + (_centerIdentityPage + 1).ToString(), 15));
        // Previous appears only past the first page, and Math.Max keeps the index at 0 or above.
        // Next appears only when the server reports hasMore.
        if (_centerIdentityPage > 0) ActionButton(page, "Претходна", async () =>
        {
            _centerIdentityPage = Math.Max(0, _centerIdentityPage - 1);
            await CenterIdentitiesAsync();
        });
        if (data.Value<bool>("hasMore")) ActionButton(page, "Следна", async () =>
        {
            _centerIdentityPage += 1;
            await CenterIdentitiesAsync();
        });
        // A freshly drawn screen starts clean.
        _dirty = false;
    }
    /// <summary>
    /// Blocks pointer input to the whole form and disables each input. Every value in Inputs is
    /// cast to Control, so a non-control entry would throw here.
    /// </summary>
    private static void FreezeCenterIdentityForm(NativeForm form)
    {
        form.IsHitTestVisible = false;
        foreach (Control input in form.Inputs.Values) input.IsEnabled = false;
    }
    private void IdentitySaved()
    {
        _status.Message = T("Промената е зачувана.");
        _status.Severity = InfoBarSeverity.Success;
        _status.IsOpen = true;
    }
    /// <summary>
    /// Returns at once while busy or disposed. Renew asks for a profile and a reason, unlink only
    /// for a reason. The list is rebuilt only when EditAsync reports that the save ran.
    /// </summary>
    private async Task CenterIdentityDecisionAsync(
        CenterIdentityService service,
        JObject row,
        JObject options,
        bool unlink)
    {
        if (_busy || _disposed) return;
        var form = new NativeForm(_language, _service!.SelectionScope);
        form.Children.Add(Text($"{CenterIdentityKindLabel(row.Value<string>("kind"))} · " +
            $"{row.Value<string>("recordName")}", 15));
        form.Children.Add(Text(row.Value<string>("userName")!, 15));
        if (!unlink)
        {
            // The renew picker offers only users from the list's last read whose role number
            // equals CenterIdentityContract.Role of the row's kind.
            form.Reference("userId", "Одобрен XNet профил", _service.SelectionScope,
                "xnet_users", ((JArray)options["users"]!).OfType<JObject>().Where(user =>
                    user.Value<int>("role") == CenterIdentityContract.Role(
                        row.Value<string>("kind")!)), "");
        }

        form.Text("reason", "Причина", "");
        ((TextBox)form.Inputs["reason"]).MaxLength = 1000;
        form.Children.Add(Text(T("Промената важи само за ова центарско поврзување. " +
            "Не ја менува институциската улога."), 15));
        var saved = await EditAsync(unlink ? "Повлечи поврзување" : "Поврзи повторно",
            form, async values =>
        {
            if (unlink) await service.UnlinkAsync(row, values.Value<string>("reason")!);
            else await service.RenewAsync(row,
                int.Parse(values.Value<string>("userId")!, CultureInfo.InvariantCulture),
                values.Value<string>("reason")!);
        }, "Зачувај", preferredWidth: 360);
        if (!saved) return;
        await Run(async () =>
        {
            _dirty = false;
            await CenterIdentitiesAsync();
            IdentitySaved();
        }, true);
    }
    /// <summary>
    /// The cursor starts at 0 for the first page. Every page that reports hasMore must carry
    /// nextBefore, or AlmanacContractException is thrown. The first page loads before the dialog
    /// opens, so a failure there shows no dialog.
    /// </summary>
    private async Task CenterIdentityHistoryAsync(CenterIdentityService service, JObject row)
    {
        var panel = new StackPanel { Spacing = 12 };
        var entries = new StackPanel { Spacing = 12 };
        panel.Children.Add(entries);
        long before = 0;
        var more = new Button { Content = T("Постари записи") };
        panel.Children.Add(more);
        async Task LoadAsync()
        {
            var data = await service.HistoryAsync(row, before);
            foreach (var entry in Items(data, "entries"))
            {
                // observedAt is shown as its raw number in invariant culture, not as a formatted
                // date.
                var item = Card(entry.Value<long>("observedAt").ToString(CultureInfo.InvariantCulture) +
                    " · " + CenterIdentityActionLabel(entry.Value<string>("action")), "");
                foreach (var (key, label) in new[] { ("actorDisplayName", "Извршител"),
                    ("beforeUserDisplayName", "Претходен профил"), ("afterUserDisplayName", "Нов профил"),
                    ("beforeActive", "Претходно активно"), ("afterActive", "Ново активно"),
                    ("beforeRevision", "Претходна верзија"), ("afterRevision", "Нова верзија"), ("reason", "Причина") })
                {
                    var value = entry[key];
                    // Keys that are absent or hold JSON null are skipped. Any other value is shown
                    // as its token text.
                    if (value is not null and not JValue { Value: null }) item.Children.Add(Text(T(label) + ": " + value.ToString(), 15));
                }
                entries.Children.Add(item);
            }
            if (data.Value<bool>("hasMore"))
            {
                before = data.Value<long?>("nextBefore") ?? throw new AlmanacContractException();
                more.Visibility = Visibility.Visible;
            }
            else more.Visibility = Visibility.Collapsed;
        }
        // Each click loads the page before the stored cursor and appends it below the entries
        // already shown.
        more.Click += async (_, _) => await Run(LoadAsync, true);
        await LoadAsync();
        await ShowReadOnlyDialogAsync("Историја на центарското поврзување", panel);
    }
    /// <summary>
    /// Maps the three audience codes to labels. Any other code, including a null passed to the
    /// switch, throws AlmanacValueException.
    /// </summary>
    private string PublicationAudience(string value) => T(value switch
    {
        "family" => "Родители со право за преглед",
        "child" => "Поврзаното дете",
        "both" => "Родител и дете",
        _ => throw new AlmanacValueException(false)
    });
    /// <summary>
    /// Follows the same steps as the identity list but keeps only a page index and has no search.
    /// </summary>
    private async Task CenterPublicationsAsync()
    {
        BeginList(CenterPublicationsAsync);
        await RequireCenterAdminAsync();
        AlmanacContract.RequireVersion(_profile, "centerPublicationVersion");
        var navigation = _navigation!;
        _centerPublications ??= new(navigation.User, navigation.School);
        var service = _centerPublications;
        var data = await service.ReadAsync(_centerPublicationPage);
        if (_disposed || !ReferenceEquals(navigation, _navigation)) return;
        _records.Children.Add(Text(T("Се објавува само одобрената верзија. " +
            "Интерните белешки никогаш не се објавуваат. Родителот мора одделно да има важечко право за преглед."), 15));
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            var card = Card($"{row.Value<string>("childName")} · {row.Value<string>("programName")}",
                row.Value<string>("date"));
            card.Children.Add(Text(row.Value<string>("achievements")!, 15));
            var note = row.Value<string>("familyNote");
            if (!string.IsNullOrEmpty(note)) card.Children.Add(Text(T("Белешка наменета за родител") + ": " + note, 15));
            // An effective publication reads as current, an active but not effective one as
            // needing new approval after its source changed, and any other as inactive. The
            // audience and revision follow on the same line.
            var state = Text((row.Value<bool>("effective") ? T("Објавата е тековна") :
                row.Value<bool>("active") ? T("Изворот е променет. Потребно е ново одобрување.") : T("Објавата не е активна")) +
                " · " + PublicationAudience(row.Value<string>("audience")!) + " · " +
                T("Верзија") + ": " + row["publicationRevision"]!, 15);
            AutomationProperties.SetAutomationId(state, "CenterPublicationState-" + row["sourceId"]!);
            card.Children.Add(state);
            var actions = new FlowPanel { Spacing = 8 };
            card.Children.Add(actions);
            // Approve needs both canWrite and the row's canPublish. Revoke needs canWrite and an
            // active row, so a card can show both buttons.
            if (data.Value<bool>("canWrite") && row.Value<bool>("canPublish"))
            {
                var approve = ActionButton(actions, "Одобри објава", () => CenterPublicationDecisionAsync(service, row, false));
                AutomationProperties.SetAutomationId(approve, "CenterPublicationApprove-" + row["sourceId"]!);
            }
            if (data.Value<bool>("canWrite") && row.Value<bool>("active"))
            {
                var revoke = ActionButton(actions, "Повлечи објава", () => CenterPublicationDecisionAsync(service, row, true));
                AutomationProperties.SetAutomationId(revoke, "CenterPublicationRevoke-" + row["sourceId"]!);
            }
            var history = ActionButton(actions, "Историја", () => Run(() => CenterPublicationHistoryAsync(service, row), true));
            AutomationProperties.SetAutomationId(history, "CenterPublicationHistory-" + row["sourceId"]!);
        }
        if (((JArray)data["items"]!).Count == 0) _records.Children.Add(Text(T("Нема записи."), 15));
        var nav = new FlowPanel { Spacing = 8 };
        _records.Children.Add(nav);
        // The decrement is not clamped, but the button exists only when the page index is above 0.
        if (_centerPublicationPage > 0) ActionButton(nav, "Претходна", () =>
            Run(async () => { _centerPublicationPage--; await CenterPublicationsAsync(); }, true));
        if (data.Value<bool>("hasMore")) ActionButton(nav, "Следна", () =>
            Run(async () => { _centerPublicationPage++; await CenterPublicationsAsync(); }, true));
        _dirty = false;
    }
    /// <summary>
    /// Also returns while any dialog is open, so two decision dialogs cannot stack.
    /// </summary>
    private async Task CenterPublicationDecisionAsync(CenterPublicationService service, JObject row, bool revoke)
    {
        if (_busy || _disposed || _dialogs > 0) return;
        var form = new NativeForm(_language, _service!.SelectionScope);
        form.Children.Add(Text(row.Value<string>("childName") + " · " + row.Value<string>("programName"), 15));
        form.Children.Add(Text(row.Value<string>("achievements")!, 15));
        // Only approval asks for an audience, preselecting the row's current one. On revoke the
        // form has no audience value, so the call below falls back to the row's audience.
        if (!revoke) form.Choice("audience", "Кој ја гледа објавата", new[]
        {
            ("family", PublicationAudience("family")), ("child", PublicationAudience("child")), ("both", PublicationAudience("both"))
        }, row.Value<string>("audience"));
        form.Text("reason", "Причина", "");
        ((TextBox)form.Inputs["reason"]).MaxLength = 1000;
        // Approve and revoke use the same ChangeAsync call, told apart by the revoke flag. A
        // cancelled dialog returns without reloading.
        if (!await EditAsync(revoke ? "Повлечи објава" : "Одобри објава", form, async values =>
            await service.ChangeAsync(row, values.Value<string>("reason")!,
                values.Value<string>("audience") ?? row.Value<string>("audience")!, revoke), revoke ? "Повлечи" : "Објави", preferredWidth: 360)) return;
        await Run(async () => { _dirty = false; await CenterPublicationsAsync(); IdentitySaved(); }, true);
    }
    /// <summary>
    /// Uses the same cursor paging as the identity history. Audience codes pass through
    /// PublicationAudience and observation revisions through ObservationLabel. Null values are
    /// skipped before mapping, so neither mapper receives a JSON null.
    /// </summary>
    private async Task CenterPublicationHistoryAsync(CenterPublicationService service, JObject row)
    {
        var panel = new StackPanel { Spacing = 12 };
        var entries = new StackPanel { Spacing = 10 };
        panel.Children.Add(entries);
        long before = 0;
        var more = new Button { Content = T("Постари записи") };
        panel.Children.Add(more);
        async Task LoadAsync()
        {
            var data = await service.HistoryAsync(row, before);
            foreach (var entry in Items(data, "entries"))
            {
                var item = Card(entry.Value<long>("observedAt").ToString(CultureInfo.InvariantCulture) + " · " +
                    CenterPublicationActionLabel(entry.Value<string>("action")), "");
                foreach (var (key, label) in new[]
                {
                    ("actorDisplayName", "Извршител"), ("beforeAudience", "Претходна публика"), ("afterAudience", "Нова публика"),
                    ("beforeActive", "Претходно активна"), ("afterActive", "Ново активна"),
                    ("beforePublicationRevision", "Претходна верзија"), ("afterPublicationRevision", "Нова верзија"),
                    ("beforeObservationRevision", "Претходно набљудувана"), ("afterObservationRevision", "Ново набљудувана"), ("reason", "Причина")
                })
                {
                    var value = entry[key];
                    if (value is null or JValue { Value: null }) continue;
                    var text = key switch
                    {
                        "beforeAudience" or "afterAudience" => PublicationAudience(value.ToString()),
                        "beforeObservationRevision" or "afterObservationRevision" =>
                            CenterPublicationContract.ObservationLabel(value.ToString()),
                        _ => value.ToString()!
                    };
                    item.Children.Add(Text(T(label) + ": " + text, 15));
                }
                entries.Children.Add(item);
            }
            if (data.Value<bool>("hasMore"))
            {
                before = data.Value<long?>("nextBefore") ?? throw new AlmanacContractException();
                more.Visibility = Visibility.Visible;
            }
            else more.Visibility = Visibility.Collapsed;
        }
        more.Click += async (_, _) => await Run(LoadAsync, true);
        await LoadAsync();
        await ShowReadOnlyDialogAsync("Историја на центарската објава", panel);
    }
}
