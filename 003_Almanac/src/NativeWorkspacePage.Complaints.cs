/*
 * Builds parts of the page from portal calls: a list of group languages with delete and add
 * actions, a complaints list filtered by archived period, a complaint editor whose person search
 * feeds its target picker, and a paged history panel for a child. Each list is rebuilt from
 * scratch by clearing its panel and calling the same method again after a change. State shared
 * through fields such as _languageView, _complaintPeriodId, _page and _items decides what the next
 * rebuild shows. ComplaintsAsync awaits EnsureComplaintListingAsync before it reads
 * _complaintPeriods, and reads the rows from _items only after LoadPageAsync has run.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// Every change, whether a delete, an add or a switch to the editor, ends by calling this
    /// method again, so the panel always reflects the latest portal data.
    /// </summary>
    async Task LanguagesAsync()
    {
        var data = await _service.PortalAsync("group_options");
        languages.Children.Clear();
        languages.Children.Add(Text(T("Јазици на групите"), 19));
        foreach (var language in Items(data, "languages").OfType<JObject>())
        {
            var row = new FlowPanel { Spacing = 8 };
            row.Children.Add(Text(language.Value<string>("name") ?? "", 15));
            ActionButton(row, "Избриши", async () =>
            {
                // The delete runs only when the dialog ends with the primary button. It sends the
                // row's revision along with its id.
                if (await new ContentDialog { XamlRoot = XamlRoot, RequestedTheme = ActualTheme, Title = T("Потврди"), Content = language.Value<string>("name"), PrimaryButtonText = T("Избриши"), CloseButtonText = T("Откажи") }.ShowAsync() == ContentDialogResult.Primary)
                    await Run(async () =>
                    {
                        await _service.PortalAsync("language_delete", new JObject { ["id"] = language["id"], ["revision"] = language["revision"] });
                        await LanguagesAsync();
                    }, true);
            });
            languages.Children.Add(row);
        }
        ActionButton(languages, "Додај јазик", () => { _languageId = 0; _languageView = "editor"; return LanguagesAsync(); });
        // In list mode the method stops here, after the rows and the add button are drawn.
        if (_languageView != "editor") return;
        // The editor adds a language by name; once saved, the rebuilt list shows it.
        _languageView = null;
        var form = new NativeForm(_language); form.Text("name", "Јазик", "", true);
        if (await EditAsync("Додај јазик", form, fields => _service.PortalAsync("language_add", new JObject { ["name"] = fields["name"] }))) await LanguagesAsync();
    }

    /// <summary>
    /// Rebuilds the filter bar and the rows on each call. A period change or a save therefore calls
    /// this method again.
    /// </summary>
    async Task ComplaintsAsync()
    {
        await EnsureComplaintListingAsync();
        root.Children.Clear();

        var controls = new FlowPanel { Spacing = 8 };
        var periods = new ComboBox { Width = compact ? 220 : 320 };
        // Tag 0L is the "all previous" entry, and only archived periods follow it.
        periods.Items.Add(new ComboBoxItem { Content = T("Сите претходни"), Tag = 0L });
        foreach (var period in _complaintPeriods.Where(p => p.Value<bool>("archived")))
            periods.Items.Add(new ComboBoxItem { Content = period.Value<string>("name"), Tag = period["id"] });
        // Tags are compared as strings because the first tag is a long and the others are JTokens.
        // For example, a JToken 5 and a _complaintPeriodId of 5 both give "5". If the stored id is
        // not among the archived periods, the first entry is selected.
        var filter = periods.Items.OfType<ComboBoxItem>().FirstOrDefault(i => i.Tag.ToString() == _complaintPeriodId.ToString());
        periods.SelectedItem = filter ?? periods.Items[0];
        // The handler is attached after the initial selection is set, so setting that selection
        // does not start a reload.
        periods.SelectionChanged += async (_, _) =>
        {
            // A missing or non-numeric tag becomes 0. The page index is reset so the new filter
            // starts at its first page.
            _complaintPeriodId = long.TryParse((periods.SelectedItem as ComboBoxItem)?.Tag?.ToString(), out var period) ? period : 0;
            _page = 0;
            await Run(ComplaintsAsync, true);
        };
        controls.Children.Add(periods);
        controls.Children.Add(PageSearchBox("complaints"));
        controls.Children.Add(PagerButton(-1)); controls.Children.Add(PagerButton(1));
        ActionButton(controls, "Нова претставка", () => ComplaintEditorAsync(null));
        root.Children.Add(controls);
        await LoadPageAsync("complaint_page", "complaints", new JObject { ["context"] = "quick", ["mode"] = _complaintMode, ["periodId"] = _complaintPeriodId });
        // Iterates a snapshot of the rows.
        foreach (var row in _items.OfType<JObject>().ToList())
        {
            // In "incoming" mode every row can be edited. In other modes only rows whose
            // "editable" flag is set can be edited.
            var entry = ListingRow(row, _complaintMode == "incoming" || row.Value<bool>("editable"), () => ComplaintEditorAsync(row), () => HistoryAsync("complaint_history", row));
            // Trim drops separators left at either end by empty parts. For example, an empty
            // targetKind would otherwise leave the title starting with " · ".
            Child(entry,
                $"{T(row.Value<string>("targetKind") ?? "")} · {row["targetName"]} · {T(row.Value<string>("status") ?? "")} · {row.Value<string>("title")}".Trim(' ', '·'),
                Text($"{T("Претставка")} · {T(row.Value<string>("complainantKind") ?? "")} · {row["complainantName"]} · {row.Value<string>("createdAt")} · {row.Value<string>("description")} · {T("Одговор")}: {row.Value<string>("response")}", 15));
        }
    }

    /// <summary>
    /// A null row means a new complaint. The people list starts empty and is filled only by a
    /// search.
    /// </summary>
    async Task ComplaintEditorAsync(JObject row = null)
    {
        var people = new List<JObject>();
        var form = new NativeForm(this, T("Претставка"));
        // Offers the periods that are not archived, plus the complaint's own period even if it is
        // archived, so an older complaint keeps its period. A new complaint defaults to the
        // current filter id.
        form.AddChoice("periodId", T("Период"),
            _complaintPeriods.Where(p => !p.Value<bool>("archived") || p["id"]?.ToString() == row?["periodId"]?.ToString())
                .Select(p => (p["id"]?.ToString() ?? "", p.Value<string>("name") ?? "")).ToList(),
            row?["periodId"]?.ToString() ?? _complaintPeriodId.ToString());
        var kinds = form.AddChoice("targetKind", T("Се однесува на"),
            new List<(string, string)> { ("general", T("Општо")), ("teacher", T("Вработен")), ("child", T("Дете")) },
            row?.Value<string>("targetKind") ?? "general");
        form.AddText("search", T("Пребарај лице"), "");
        form.AddButton(T("Пребарај"), SearchAsync);
        var targets = form.AddChoice("targetId", T("Лице"), new List<(string, string)>(), row?["targetId"]?.ToString() ?? "");
        form.AddText("title", T("Наслов"), row?.Value<string>("title") ?? "");
        form.AddText("description", T("Опис"), row?.Value<string>("description") ?? "");

        // Remembers the last kind so RefreshTargets can tell whether the kind really changed.
        var lastKind = form.Value("targetKind");

        // Changing the kind clears the chosen target. If nothing is chosen and the kind matches
        // the saved row, the row's target is restored. Teachers are found among "ec_staff" unless
        // isTeacher is explicitly false, and every other kind is found among "ec_children". A
        // selected id missing from the results is kept by adding it under the row's targetName.
        // For example, when editing a teacher complaint for target 42 before any search, the list
        // becomes just ("42", targetName).
        void RefreshTargets()
        {
            var kind = form.Value("targetKind");
            var selected = form.Value("targetId");
            if (kind != lastKind)
                selected = "";
            lastKind = kind;
            if (selected == "" && row?.Value<string>("targetKind") == kind)
                selected = row?["targetId"]?.ToString() ?? "";
            var choices = people
                .Where(p => p.Value<string>("kind") == (kind == "teacher" ? "ec_staff" : "ec_children") && (kind != "teacher" || p.Value<bool?>("isTeacher") != false))
                .Select(p => (p["id"].ToString(), p.Value<string>("name") ?? ""))
                .ToList();
            if (selected != "" && selected != "0" && choices.All(c => c.Item1 != selected))
                choices.Add((selected, row?.Value<string>("targetName") ?? selected));
            form.SetChoices("targetId", choices, selected);
            targets.Visibility = kind == "general" ? Visibility.Collapsed : Visibility.Visible;
        }

        async Task SearchAsync()
        {
            // Queries shorter than 3 characters are rejected by throwing an exception. Each search
            // replaces the people list entirely.
            if (form.Value("search").Length < 3)
                throw new InvalidOperationException(T("Внесете најмалку 3 знаци."));
            var options = await _service.PortalAsync("complaint_options", new JObject { ["search"] = form.Value("search") });
            people = Items(options, "people").OfType<JObject>().ToList();
            RefreshTargets();
        }

        // Starts from Request(row). periodId and targetId are parsed with long.Parse, and targetId
        // is forced to 0 for "general". The complainant comes from the existing row, or for a new
        // complaint from _listing's ownKind with id 0. This form adds no status or response field,
        // so those values fall back to "new" and "" unless the values supply them.
        async Task SaveAsync(JObject values)
        {
            var request = Request(row);
            request["periodId"] = long.Parse(values.Value<string>("periodId"));
            request["complainantKind"] = row?.Value<string>("complainantKind") ?? _listing.Value<string>("ownKind");
            request["complainantId"] = row?.Value<long?>("complainantId") ?? 0;
            request["targetKind"] = values["targetKind"];
            request["targetId"] = values.Value<string>("targetKind") == "general" ? 0L : long.Parse(values.Value<string>("targetId"));
            request["title"] = values["title"];
            request["description"] = values["description"];
            request["status"] = values["status"] ?? "new";
            request["response"] = values["response"] ?? "";
            request["requestId"] = values["_requestId"];
            await _service.PortalAsync("complaint_save", request);
        }

        // The initial refresh fills and shows the target picker for an existing row before the
        // form is displayed.
        kinds.SelectionChanged += (_, _) => RefreshTargets();
        RefreshTargets();
        await form.ShowAsync(SaveAsync);
    }

    /// <summary>
    /// Pages backwards through events, using the "before" cursor returned by the previous call. The
    /// first page loads before the panel is returned, so an error there reaches the caller. Errors
    /// from later clicks are passed to Error instead.
    /// </summary>
    async Task<UIElement> ChildHistoryAsync(string module, JObject child)
    {
        var events = new StackPanel { Spacing = 12 };
        var more = new Button { Content = T("Прикажи повеќе") };
        var before = "";

        async Task LoadAsync()
        {
            // The button stays disabled while a load runs and is re-enabled in the finally block
            // even if the call fails.
            more.IsEnabled = false;
            try
            {
                var data = await _service.PortalAsync("child_history", new JObject { ["module"] = module, ["id"] = child["id"], ["before"] = before });
                foreach (var item in Items(data, "items").OfType<JObject>())
                {
                    var entry = new StackPanel { Spacing = 6 };
                    entry.Children.Add(Text($"{item["date"]} · {item["userName"]} · #{item["userId"]} · {T("Ревизија")} {item["revision"]}", 15));
                    entry.Children.Add(Text($"{T(item.Value<string>("module") ?? "")} · #{item["recordId"]} · {T(item.Value<string>("action") ?? "")}", 15));
                    // The state and group lines are shown when either side is present, with "—"
                    // standing in for a missing side.
                    foreach (var (oldKey, newKey, label) in new[] { ("previousState", "state", "Статус"), ("oldGroupName", "newGroupName", "Група") })
                    {
                        if (item[oldKey] is not null || item[newKey] is not null)
                            entry.Children.Add(Text($"{T(label)}: {T(item[oldKey]?.ToString() ?? "—")} → {T(item[newKey]?.ToString() ?? "—")}", 15));
                    }
                    foreach (var key in new[] { "decision", "reason" })
                    {
                        if (item.Value<string>(key) is { Length: > 0 } note)
                            entry.Children.Add(Text($"{Label(key)}: {note}", 15));
                    }
                    // Compares every field name found in either object and lists only those whose
                    // values differ. For example, previous {a:1} and fields {a:1,b:2} produce only
                    // "b: — → 2".
                    var previous = item["previousFields"] as JObject ?? new JObject();
                    var fields = item["fields"] as JObject ?? new JObject();
                    foreach (var name in previous.Properties().Select(p => p.Name).Union(fields.Properties().Select(p => p.Name)))
                    {
                        if (!JToken.DeepEquals(previous[name], fields[name]))
                            entry.Children.Add(Text($"{Label(name)}: {previous[name]?.ToString() ?? "—"} → {fields[name]?.ToString() ?? "—"}", 15));
                    }
                    events.Children.Add(entry);
                }
                // The next request continues from nextBefore. hasMore decides whether the button
                // stays visible.
                before = data.Value<string>("nextBefore") ?? "";
                more.Visibility = data.Value<bool>("hasMore") ? Visibility.Visible : Visibility.Collapsed;
            }
            finally
            {
                more.IsEnabled = true;
            }
        }

        more.Click += async (_, _) =>
        {
            try { await LoadAsync(); }
            catch (Exception ex) { Error(ex); }
        };
        await LoadAsync();
        return new StackPanel { Spacing = 12, Children = { events, more } };
    }
}
