/*
 * A WinUI page that shows one school's kindergarten day, either per-child daily entries for a
 * chosen date or a form that links user profiles to staff and guardian records. OnNavigatedTo
 * builds the fixed header, then every load, refresh, link and save goes through Run, which admits
 * one action at a time and shows failures in the status bar. Load fetches JSON from
 * KindergartenService, drops the reply if a newer load or date change happened meanwhile, stores
 * it in _data and rebuilds the rows. _data also serves as the freshness token that link, unlink
 * and edit actions compare against. Label texts are kept as re-evaluable functions so
 * ApplyLanguage can switch language in place.
 */
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

/// <summary>Live kindergarten workflow. The portal remains authoritative.</summary>
public sealed partial class KindergartenPortalPage : Page
{
    /// <summary>
    /// Fields, Mk, En and Ro are parallel: index i names one daily field and its label in each
    /// language. Edit depends on positions, with 0 as status, 1–7 cleared for absence and 3–5 as
    /// meals, so any reorder must keep all four arrays and those ranges aligned.
    /// </summary>
    private static readonly string[] Fields =
        ["status", "arrival_time", "departure_time", "breakfast", "snack", "lunch", "sleep_start", "sleep_end", "activities", "note", "internal_note"];
    private static readonly string[] Mk =
        ["Статус", "Пристигнување", "Заминување", "Појадок", "Ужина", "Ручек", "Почеток на спиење", "Крај на спиење", "Активности", "Белешка за семејството", "Интерна белешка"];
    private static readonly string[] En =
        ["Status", "Arrival", "Departure", "Breakfast", "Snack", "Lunch", "Sleep start", "Sleep end", "Activities", "Note for family", "Internal note"];
    private static readonly string[] Ro =
        ["Stare", "Sosire", "Plecare", "Mic dejun", "Gustare", "Prânz", "Începutul somnului", "Sfârșitul somnului", "Activități", "Notă pentru familie", "Notă internă"];

    /// <summary>
    /// Root panel; _rows below holds only the content rebuilt on each render.
    /// </summary>
    private readonly StackPanel _body = new() { Spacing = 14, Padding = new Thickness(28) };
    private readonly StackPanel _rows = new() { Spacing = 14 };
    private readonly InfoBar _status = new() { IsClosable = true };
    /// <summary>
    /// Dates later than today cannot be picked.
    /// </summary>
    private readonly CalendarDatePicker _date = new() { Date = AlmanacValues.TodayForPicker, MaxDate = AlmanacValues.TodayForPicker };
    private readonly ProgressRing _loading = new();
    private KindergartenService? _service;
    private SchoolModuleNavigation? _pickupNavigation;
    private LanguageX _language;
    private bool _identities;
    /// <summary>
    /// Set only inside Run; while true, further Run calls return without doing anything.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// Bumped by each Load and by leaving the page; a Load whose captured value no longer matches
    /// discards its reply.
    /// </summary>
    private int _loadEpoch;
    /// <summary>
    /// Last accepted reply, or null when none is shown or a link request has consumed it.
    /// </summary>
    private JObject? _data;
    /// <summary>
    /// Each pair re-computes a label's text for the current language. Entries before
    /// _permanentLabels belong to the fixed header; later ones belong to the current rows.
    /// </summary>
    private readonly List<(TextBlock Block, Func<string> Text)> _translated = [];
    private int _permanentLabels;

    /// <summary>Applies one language to every loaded row and future editor.</summary>
    public void ApplyLanguage(LanguageX language)
    {
        _language = language;
        // Row texts not registered here are computed once at render time, so the rows are rebuilt
        // below rather than updated.
        foreach (var (block, text) in _translated) block.Text = text();
        ValueControls.Apply(_date, language);
        _date.Header = T("Датум", "Date", "Dată");
        if (_data is not null) RenderData();
    }

    public KindergartenPortalPage()
    {
        InitializeComponent();
        Content = new ScrollViewer { Content = _body };
    }

    /// <summary>
    /// Three languages pick the given literal directly; any other language is translated from the
    /// Macedonian text.
    /// </summary>
    private string T(string mk, string en, string ro) => _language switch
    {
        LanguageX.Angliski => en,
        LanguageX.Romanski => ro,
        LanguageX.Makedonski => mk,
        _ => KindergartenService.Translate(mk, _language),
    };

    /// <summary>
    /// The label is registered for retranslation, and the click goes through Run so the busy guard
    /// and error reporting apply to the work.
    /// </summary>
    private Button Action(string mk, string en, string ro, Func<Task> work, string glyph = "\uE8A5")
    {
        StackPanel content = new() { Orientation = Orientation.Horizontal, Spacing = 10 };
        content.Children.Add(new FontIcon { Glyph = glyph, FontFamily = new FontFamily("Segoe Fluent Icons"), FontSize = 18 });
        TextBlock label = new() { Text = T(mk, en, ro) };
        _translated.Add((label, () => T(mk, en, ro)));
        content.Children.Add(label);
        Button button = new() { Content = content };
        button.Click += async (_, _) => await Run(work);
        return button;
    }

    private async Task Run(Func<Task> work)
    {
        if (_busy) return;
        // Rows and the date picker are disabled for the duration, so no second action or date
        // change can start until finally re-enables them.
        _busy = true; _loading.IsActive = true; _rows.IsHitTestVisible = false; _date.IsEnabled = false; _status.IsOpen = false;
        try { await work(); }
        catch (Exception ex) { _status.Message = PortalErrorLocalization.Message(ex, _language); _status.Severity = InfoBarSeverity.Error; _status.IsOpen = true; }
        finally { _busy = false; _loading.IsActive = false; _rows.IsHitTestVisible = true; _date.IsEnabled = true; }
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        // Any other navigation parameter leaves the page empty.
        if (e.Parameter is not SchoolModuleNavigation navigation) return;
        _pickupNavigation = navigation;
        _service = new KindergartenService(navigation.User, navigation.School);
        _language = navigation.Language;
        _identities = navigation.Section == "identities";
        ValueControls.Apply(_date, _language);
        _body.Children.Add(new TextBlock { Text = navigation.School.Short_Name, FontSize = 28 });
        TextBlock heading = new() { FontSize = 22 };
        Func<string> sectionText = () => _identities
            ? T("Поврзи профили", "Link profiles", "Asociază profiluri")
            : T("Денес во групата", "Today in the group", "Astăzi în grupă");
        heading.Text = sectionText();
        _translated.Add((heading, sectionText));
        _body.Children.Add(heading);
        _body.Children.Add(_status);
        // The identity view has no date picker, so Load keeps sending the picker's initial date.
        if (!_identities)
        {
            _date.Header = T("Датум", "Date", "Dată");
            _body.Children.Add(_date);
            _date.DateChanged += async (_, _) => await Run(Load);
        }
        _body.Children.Add(Action("Освежи", "Refresh", "Reîncarcă", Load, "\uE72C"));
        _body.Children.Add(_loading);
        _body.Children.Add(_rows);
        // Everything registered so far is header text; labels added after this count are trimmed
        // on every render.
        _permanentLabels = _translated.Count;
        await Run(Load);
    }

    private async Task Load()
    {
        int loadEpoch = Interlocked.Increment(ref _loadEpoch);
        _data = null;
        _rows.Children.Clear();
        if (_translated.Count > _permanentLabels) _translated.RemoveRange(_permanentLabels, _translated.Count - _permanentLabels);
        // Cached daily data is discarded before every day-view fetch, so the reply reflects the
        // server rather than a cached copy.
        if (!_identities) _service!.InvalidateDailyScope();
        if (!_identities && _date.Date is null) throw new AlmanacValueException(false);
        string loadedDate = AlmanacValues.WireDate(_date.Date);
        JObject data = await _service!.PortalAsync(_identities ? "identity_options" : "portal", new JObject { ["date"] = loadedDate });
        // The reply is accepted only if no other load or navigation bumped the epoch and the
        // picker still shows the fetched date. For example, a load captures epoch 3, the user
        // leaves the page (epoch 4), and the reply raises a scope error instead of being
        // displayed.
        if (loadEpoch != Volatile.Read(ref _loadEpoch) || (!_identities && loadedDate != AlmanacValues.WireDate(_date.Date)))
        {
            _service.InvalidateDailyScope();
            throw new KindergartenScopeException();
        }
        _data = data;
        RenderData();
    }

    protected override void OnNavigatedFrom(NavigationEventArgs e)
    {
        // Makes any Load still awaiting the service reject its reply.
        Interlocked.Increment(ref _loadEpoch);
        _service?.InvalidateDailyScope();
        _data = null;
        _rows.Children.Clear();
        base.OnNavigatedFrom(e);
    }

    private void RenderData()
    {
        if (_data == null) return;
        if (_translated.Count > _permanentLabels) _translated.RemoveRange(_permanentLabels, _translated.Count - _permanentLabels);
        _rows.Children.Clear();
        if (_identities) { Identities(); return; }
        // Each child gets one card; a day with no children shows only the notice.
        JObject[] children = (_data["children"] as JArray)!.OfType<JObject>().ToArray();
        if (children.Length == 0) _rows.Children.Add(new TextBlock { Text = T("Нема доделени деца за овој датум.", "No assigned children for this date.", "Nu există copii repartizați pentru această dată.") });
        foreach (JObject child in children)
        {
            StackPanel card = new() { Spacing = 10 };
            StackPanel head = new() { Orientation = Orientation.Horizontal, Spacing = 18 };
            head.Children.Add(new FontIcon { Glyph = "\uE716", FontSize = 44, FontFamily = new FontFamily("Segoe Fluent Icons") });
            StackPanel name = new();
            name.Children.Add(new TextBlock { Text = "ID: " + child["id"] });
            name.Children.Add(new TextBlock { Text = child.Value<string>("name"), FontSize = 22 });
            name.Children.Add(new TextBlock { Text = child.Value<string>("groupName") });
            head.Children.Add(name);
            card.Children.Add(head);
            // The entry is the first item whose childId equals the child's id; a missing entry
            // leaves item null.
            JObject? item = (_data["items"] as JArray)!.OfType<JObject>().FirstOrDefault(x => x.Value<long>("childId") == child.Value<long>("id"));
            if (item is not null)
            {
                card.Children.Add(new TextBlock { Text = item.Value<bool>("published") ? T("Објавено", "Published", "Publicat") : T("Нацрт", "Draft", "Ciornă") });
                // Only keys listed in Fields with a non-empty value are shown, in the order the
                // server sent them, with coded values passed through Display.
                foreach (var f in (JObject)item["fields"]!)
                {
                    int i = Array.IndexOf(Fields, f.Key);
                    if (i >= 0 && !string.IsNullOrEmpty(f.Value?.ToString()))
                        card.Children.Add(new TextBlock { Text = $"{T(Mk[i], En[i], Ro[i])}: {Display(f.Value!.ToString())}", TextWrapping = TextWrapping.Wrap });
                }
            }
            else if (!_data.Value<bool>("canWrite")) card.Children.Add(new TextBlock { Text = T("Нема објавен запис за овој датум.", "No published entry for this date.", "Nu există o înregistrare publicată pentru această dată.") });
            // Pickup check needs both write access and the navigation data that holds user and
            // school.
            if (_data.Value<bool>("canWrite") && _pickupNavigation is { } pickup)
                card.Children.Add(Action("Проверка при преземање", "Pickup check", "Verificare preluare", () => GuardianPickupDialog.ShowAsync(XamlRoot, pickup.User, pickup.School, _language, child.Value<long>("id"))));
            if (_data.Value<bool>("canWrite")) card.Children.Add(Action("Преглед / промена", "View / edit", "Vezi / modifică", () => Edit(child, item), "\uE70F"));
            _rows.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(18), Child = card });
        }
    }

    /// <summary>
    /// Stored codes become localized words and anything else passes through unchanged. For example,
    /// "most" in English gives "Most", while "08:30" or free text stays as is.
    /// </summary>
    private string Display(string value) => value switch
    {
        "present" => T("Присутно", "Present", "Prezent"), "absent" => T("Отсутно", "Absent", "Absent"), "excused" => T("Оправдано", "Excused", "Motivat"),
        "none" => T("Ништо", "None", "Nimic"), "some" => T("Делумно", "Some", "Parțial"), "most" => T("Повеќето", "Most", "Majoritatea"), "all" => T("Сè", "All", "Tot"), _ => value,
    };

    /// <summary>
    /// Each item's Value goes into Tag. The item whose Value equals selected is preselected; when
    /// none matches, nothing is selected.
    /// </summary>
    private ComboBox Choice(IEnumerable<(string Value, string Text)> items, object? selected = null)
    {
        ComboBox box = new() { HorizontalAlignment = HorizontalAlignment.Stretch };
        foreach (var item in items)
        {
            ComboBoxItem boxItem = new() { Content = item.Text, Tag = item.Value };
            box.Items.Add(boxItem);
            if (Equals(item.Value, selected)) box.SelectedItem = boxItem;
        }
        return box;
    }

    /// <summary>
    /// Gives "" when nothing is selected or the tag is not a string, so callers compare against
    /// strings without null checks.
    /// </summary>
    private static string? Selected(ComboBox combo) => (combo.SelectedItem as ComboBoxItem)?.Tag as string ?? "";
    /// <summary>
    /// Builds the link form from the users, entities and links arrays; each is checked for
    /// duplicate keys on the listed fields before use.
    /// </summary>
    private void Identities()
    {
        JObject[] users = ((JArray)_data!["users"]!)
            .OfType<JObject>().ToArray();
        JObject[] entities = [.. ((JArray)_data!["entities"]!).OfType<JObject>()];
        JObject[] links = [.. ((JArray)_data!["links"]!).OfType<JObject>()];
        ProfileLinkSelection.RequireUnique(users, ["id"]);
        ProfileLinkSelection.RequireUnique(entities, ["kind", "id"]);
        ProfileLinkSelection.RequireUnique(links, ["userId", "kind", "recordId"]);
        // The exact reply object this form was built from; link and unlink compare by reference so
        // a reply loaded later invalidates this form.
        JObject snapshot = _data!;
        ComboBox user = Choice(users.Select(x => (x["id"]!.ToString(), $"{x["name"]} ({x["username"]}) · #{x["id"]}")));
        user.Header = T("Одобрен XNet профил", "Approved XNet profile", "Profil XNet aprobat");
        ComboBox entity = Choice([]);
        entity.Header = T("Запис за кадар / старател", "Staff / guardian record", "Înregistrare personal / tutore");
        // The selected user's role chooses the record kind: Teacher gives "staff", Parent gives
        // "guardian", anything else or no selection gives "".
        string Kind() => users.FirstOrDefault(x => x["id"]!.ToString() == Selected(user))?["role"]?.Value<int>() switch { (int)root.User_Role.Teacher => "staff", (int)root.User_Role.Parent => "guardian", _ => "" };
        user.SelectionChanged += (_, _) =>
        {
            entity.Items.Clear();
            // A record of that kind is offered unless some link to it is active or belongs to
            // another user. For example, record #7 whose only link is an inactive one to user 3 is
            // offered for user 3 but hidden for user 4.
            foreach (JObject x in entities.Where(x =>
                x.Value<string>("kind") == Kind() && !links.Any(l => l.Value<string>("kind") == Kind() && l["recordId"]!.ToString() == x["id"]!.ToString() && (l.Value<bool>("active") || l["userId"]!.ToString() != Selected(user)))))
                entity.Items.Add(new ComboBoxItem { Content = $"{x["name"]} · #{x["id"]}", Tag = x["id"]!.ToString() });
        };
        _rows.Children.Add(user);
        _rows.Children.Add(entity);
        async Task LinkAsync()
        {
            // Old-backend guard: never submit a link if the visible snapshot was
            // replaced between option rendering and this click.
            if (_data != snapshot) throw new KindergartenScopeException();
            JObject request = ProfileLinkSelection.KindergartenRequest(
                snapshot, Selected(user)!, Selected(entity)!, Kind());
            // A second click now finds _data different from snapshot and throws before sending
            // anything.
            _data = null; // Forbid a second in-flight link from the same snapshot.
            try
            {
                await _service!.PortalAsync("identity_link", request);
                await Load();
            }
            catch
            {
                // On failure the form built from the consumed snapshot is removed, so it cannot be
                // reused, and Run shows the error.
                _rows.Children.Clear();
                throw;
            }
        }
        _rows.Children.Add(Action("Поврзи", "Link", "Asociază", LinkAsync, "\uE71B"));
        // Only active links are listed with a revoke button; a user or record missing from the
        // arrays shows an empty name beside its id.
        foreach (var link in links.Where(x => x.Value<bool>("active")))
        {
            string kind = link.Value<string>("kind") == "staff" ? T("Кадар", "Staff", "Personal") : T("Старател", "Guardian", "Tutore");
            _rows.Children.Add(new TextBlock { Text = $"{users.FirstOrDefault(x => x.Value<int>("id") == link.Value<int>("userId"))?["name"]} (#{link["userId"]}) → {kind} · {entities.FirstOrDefault(x => x.Value<string>("kind") == link.Value<string>("kind") && x.Value<long>("id") == link.Value<long>("recordId"))?["name"]} (#{link["recordId"]})" });
            async Task UnlinkAsync()
            {
                // Revocation must consume the same old-backend freshness token
                // as linking and editing. If it is absent, a newer binding
                // exists and this request is stale.
                if (_data != snapshot) throw new KindergartenScopeException();
                _data = null;
                try
                {
                    // The link object itself, cloned, is the unlink request.
                    await _service!.PortalAsync("identity_unlink", (JObject)link.DeepClone());
                    await Load();
                }
                catch
                {
                    _rows.Children.Clear();
                    throw;
                }
            }
            _rows.Children.Add(Action("Повлечи врска", "Revoke link", "Revocă asocierea", UnlinkAsync, "\uE711"));
        }
    }

    private async Task Edit(JObject child, JObject? item)
    {
        // Only staff or admin replies with canWrite true may open the editor.
        if (_data?.Value<string>("kind") is not ("staff" or "admin") || _data?.Value<bool?>("canWrite") != true)
            throw new DesktopAccessException();
        // Freeze the day/child/publication context exactly as loaded. A late
        // navigation may retain an old view but cannot make its save target the
        // next day or another child.
        string editDate = _data?.Value<string>("date")
            ?? throw new KindergartenScopeException();
        StackPanel body = new() { Spacing = 12, MinWidth = 360 };
        Dictionary<string, Control> inputs = [];
        InfoBar message = new() { IsClosable = true };
        body.Children.Add(message);
        body.Children.Add(new TextBlock { Text = T("Промената на овој запис го ажурира и присуството.", "Updating this entry also updates attendance.", "Actualizarea acestei înregistrări actualizează și prezența."), TextWrapping = TextWrapping.Wrap });
        for (int i = 0; i < Fields.Length; i++)
        {
            string key = Fields[i];
            // Missing values default to "present" for status and to "" for every other field.
            string value = item?["fields"]?[key]?.ToString() ?? (key == "status" ? "present" : "");
            // Status uses three choices; breakfast, snack and lunch (indices 3–5) add a blank
            // first choice; the four time keys use time controls; the rest are text boxes of up to
            // 4000 characters.
            Control input = key == "status"
                ? Choice(new[] { "present", "absent", "excused" }.Select(x => (x, Display(x))), value)
                : i is >= 3 and <= 5
                    ? Choice(new[] { "", "none", "some", "most", "all" }.Select(x => (x, Display(x))), value)
                    : key is "arrival_time" or "departure_time" or "sleep_start" or "sleep_end"
                        ? ValueControls.Time(value, _language, T(Mk[i], En[i], Ro[i]))
                        : new TextBox { Header = T(Mk[i], En[i], Ro[i]), Text = value, MaxLength = 4000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
            // Choice has no header parameter, so combo boxes get their label here.
            if (input is ComboBox choice)
            {
                choice.Header = T(Mk[i], En[i], Ro[i]);
            }
            inputs[key] = input;
            body.Children.Add(input);
        }
        // Any status other than "present", including "excused" or no selection, disables fields
        // 1–7 (arrival through sleep end); times are cleared and meals reset to index 0, the blank
        // choice. Activities and notes stay editable.
        void SyncAbsenceMeals()
        {
            // A child who is not present keeps no attendance times, meal
            // observations or sleep times.
            bool absent = Selected((ComboBox)inputs["status"]) != "present";
            foreach (string key in Fields.Skip(1).Take(7))
            {
                inputs[key].IsEnabled = !absent;
                if (!absent)
                {
                    continue;
                }
                if (inputs[key] is TimePicker time)
                {
                    time.SelectedTime = null;
                }
                else if (inputs[key] is ComboBox meal)
                {
                    meal.SelectedIndex = 0;
                }
            }
        }
        ((ComboBox)inputs["status"]).SelectionChanged += (_, _) => SyncAbsenceMeals();
        // Runs once up front so an entry loaded as absent opens with those fields already
        // disabled.
        SyncAbsenceMeals();
        ContentDialog dialog = new()
        {
            XamlRoot = XamlRoot, Title = child.Value<string>("name"), Content = new ScrollViewer { Content = body, MaxHeight = 550 },
            PrimaryButtonText = T("Зачувај нацрт", "Save draft", "Salvează ciorna"), SecondaryButtonText = T("Објави за семејството", "Publish to family", "Publică pentru familie"), CloseButtonText = T("Назад", "Back", "Înapoi"),
        };
        // pending holds the built request so a retry resends it unchanged, with the same requestId
        // and published flag. conflicted ends all saving, and saving marks an active request.
        JObject? pending = null;
        bool conflicted = false;
        bool saving = false;
        // Prevents the dialog from closing while a request is in flight.
        dialog.Closing += (_, args) => { if (saving) args.Cancel = true; };
        // cancel(true) keeps the dialog open; a successful save never calls it, so the dialog
        // closes.
        async Task SaveAsync(bool publish, Action<bool> cancel)
        {
            if (conflicted || saving) { cancel(true); return; }
            saving = true; dialog.IsPrimaryButtonEnabled = false; dialog.IsSecondaryButtonEnabled = false;
            try
            {
                if (pending is null)
                {
                    JObject fields = [];
                    foreach (var (key, input) in inputs)
                    {
                        fields[key] = ValueControls.Value(input, _language);
                    }
                    // Revision comes from the loaded entry, or 0 when the child had none;
                    // published records which button started this request.
                    pending = new JObject { ["date"] = editDate, ["childId"] = child.Value<long>("id"), ["groupId"] = child.Value<long>("groupId"), ["revision"] = item?.Value<int>("revision") ?? 0, ["published"] = publish, ["requestId"] = Guid.NewGuid().ToString(), ["fields"] = fields };
                }
                // Inputs stay disabled after a send so the values cannot drift from the pending
                // request; only the rejection path below re-enables them.
                foreach (Control input in inputs.Values) input.IsEnabled = false;
                await _service!.PortalAsync("portal_save", pending);
                pending = null;
            }
            catch (Exception ex)
            {
                // Conflict, scope and access failures freeze the form for good, and the buttons
                // stay disabled through finally, leaving only the close action.
                if (EditConflicts.IsConflict(ex) || ex is KindergartenScopeException or DesktopAccessException)
                {
                    conflicted = true; pending = null;
                    EditConflictPresentation.Freeze(body);
                    dialog.CloseButtonText = KindergartenService.Translate("Назад и освежи", _language);
                }

                // A stable non-conflict contract rejection means this exact
                // pending save is poison. Clear it so the next attempt builds a
                // new request from the corrected values.
                // Transport/UI failures retain pending for a deliberate retry.
                if (ex is AlmanacApiException apiError
                    && new[] { "client-value-invalid", "invalid-choice", "invalid-daily-field", "invalid-daily-time", "invalid-daily-time-order", "invalid-daily-meal", "daily-absence-care", "unknown-field", "missing-fields" }.Contains(apiError.Code))
                {
                    pending = null;
                    foreach (Control input in inputs.Values) input.IsEnabled = true;
                    SyncAbsenceMeals();
                }

                // Keeps the dialog open so the message stays visible.
                cancel(true);
                message.IsOpen = true; message.Severity = InfoBarSeverity.Error; message.Message = PortalErrorLocalization.Message(ex, _language);
                if (pending is not null) message.Message += " " + T("Повторете го истото барање или откажете и освежете.", "Retry the same request or cancel and refresh.", "Reîncearcă aceeași cerere sau anulează și reîncarcă.");
                // The primary button reads "Retry" only while a pending request is kept.
                dialog.PrimaryButtonText = pending is null ? T("Зачувај нацрт", "Save draft", "Salvează ciorna") : T("Повтори зачувување", "Retry save", "Reîncearcă salvarea");
            }
            finally
            {
                saving = false;
                dialog.IsPrimaryButtonEnabled = !conflicted;
                // Publishing is offered only when no request is pending, so a retry is possible
                // only through the primary button.
                dialog.IsSecondaryButtonEnabled = !conflicted && pending is null;
            }
        }
        // The deferral makes the dialog wait for the asynchronous save before it decides whether
        // to close.
        dialog.PrimaryButtonClick += async (_, args) => { var d = args.GetDeferral(); try { await SaveAsync(false, cancel => args.Cancel = cancel); } finally { d.Complete(); } };
        dialog.SecondaryButtonClick += async (_, args) => { var d = args.GetDeferral(); try { await SaveAsync(true, cancel => args.Cancel = cancel); } finally { d.Complete(); } };
        await dialog.ShowAsync();
        // The page reloads however the dialog ended; Edit runs inside Run, so any load error is
        // reported there.
        await Load();
    }
}
