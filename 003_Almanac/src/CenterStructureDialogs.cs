/*
 * Builds two dialogs for a kindergarten center's group setup. One activates a catalog entry or an
 * existing group in a chosen period, with an optional earlier group to copy from. The other lists
 * the programs attached to one group. Each dialog loads its data through `service.PortalAsync`
 * before it opens, and passes every label through `KindergartenService.Translate` for the given
 * language.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

internal static class CenterStructureDialogs
{
    /// <summary>
    /// Fills the source list with catalog entries first and existing groups after them, and
    /// preselects the entry whose id equals `initial`'s id. The task completes when the dialog
    /// closes, whether or not activation happened.
    /// </summary>
    internal static async Task ActivateAsync(KindergartenService service, XamlRoot root, ElementTheme theme, LanguageX language, JArray periods, string year, JObject? initial)
    {
        var options = await service.PortalAsync("center_structure_options");
        var groups = options["groups"]!.OfType<JObject>().ToList();
        var catalog = options["catalog"]!.OfType<JObject>().ToList();
        var panel = new StackPanel { Spacing = 12 };
        string T(string value) => KindergartenService.Translate(value, language);
        var source = new ComboBox { Header = T("Група од каталог или претходен период"), HorizontalAlignment = HorizontalAlignment.Stretch };
        foreach (var item in catalog.Concat(groups))
        {
            var entry = new ComboBoxItem { Content = $"{item["fields"]?["title"]} · {item["fields"]?["year"]}", Tag = item };
            source.Items.Add(entry);
            if (item.Value<long>("id") == initial?.Value<long>("id")) source.SelectedItem = entry;
        }
        var target = CenterPeriodDialogs.Selector(periods, year, T("Период"), false, false, false, service.SelectionScope); var copy = new ComboBox { Header = T("Преземи предмети од претходен период"), HorizontalAlignment = HorizontalAlignment.Stretch };
        // Rebuilds the copy list from scratch each time it runs. The first item carries a null
        // Tag, which later means "copy nothing".
        void RefreshCopy()
        {
            copy.Items.Clear();
            copy.Items.Add(new ComboBoxItem { Content = T("Без преземање"), Tag = null });
            copy.SelectedIndex = 0;
            if ((source.SelectedItem as ComboBoxItem)?.Tag is not JObject chosen) return;
            // A catalog entry is matched by its own id, while a group is matched by its
            // `catalog_id` field. `targetStart` is the start of the period whose name equals the
            // selected target Tag.
            var catalogId = chosen.Value<string>("module") == "ec_group_catalog" ? chosen["id"]?.ToString() : chosen["fields"]?["catalog_id"]?.ToString(); var targetName = (target.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? ""; string? targetStart = periods.OfType<JObject>().FirstOrDefault(p => p.Value<string>("name") == targetName)?.Value<string>("start");
            // A candidate is any other group with the same `catalog_id` (or every other group when
            // `catalogId` is empty), or the group named by the chosen item's `legacy_source_id`.
            // It is kept only if its period starts strictly before the target period's start.
            // Starts are compared as ordinal strings, so they must sort lexically, for example
            // "2023-09-01" before "2024-09-01".
            foreach (var prior in groups.Where(g => g.Value<long>("id") != chosen.Value<long>("id") && (string.IsNullOrEmpty(catalogId) || g["fields"]?["catalog_id"]?.ToString() == catalogId || chosen["fields"]?["legacy_source_id"]?.ToString() == g["id"]?.ToString())).Where(g => { var start = periods.OfType<JObject>().FirstOrDefault(p => p.Value<string>("name") == g["fields"]?["year"]?.ToString())?.Value<string>("start"); return !string.IsNullOrEmpty(start) && !string.IsNullOrEmpty(targetStart) && string.CompareOrdinal(start!, targetStart!) < 0; }).OrderBy(g => periods.OfType<JObject>().FirstOrDefault(p => p.Value<string>("name") == g["fields"]?["year"]?.ToString())?.Value<string>("start")))
            {
                var item = new ComboBoxItem { Content = prior["fields"]?["year"]?.ToString(), Tag = prior };
                // Candidates arrive in ascending start order, so selecting each one in turn leaves
                // the latest earlier period selected.
                copy.Items.Add(item); copy.SelectedItem = item;
            }
        }
        // Changing either source or target recomputes the candidates. The direct call fills the
        // list once before the dialog is shown.
        source.SelectionChanged += (_, _) => RefreshCopy(); target.SelectionChanged += (_, _) => RefreshCopy(); RefreshCopy();
        panel.Children.Add(new TextBlock { Text = T("Прво дефинирајте група во Каталог на групи. Постоечка група може да се преземе без промена на историјата."), TextWrapping = TextWrapping.Wrap });
        panel.Children.Add(source); panel.Children.Add(target); panel.Children.Add(copy);
        var error = new TextBlock { TextWrapping = TextWrapping.Wrap }; panel.Children.Add(error);
        var dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = T("Активирај група во период"), Content = panel, PrimaryButtonText = T("Активирај"), CloseButtonText = T("Откажи"), DefaultButton = ContentDialogButton.Primary };
        dialog.PrimaryButtonClick += async (a, args) =>
        {
            // Setting Cancel keeps the dialog open unless the request succeeds. The deferral holds
            // the close decision across the await, and disabling the button blocks a second submit
            // while it runs.
            args.Cancel = true;
            var deferral = args.GetDeferral();
            dialog.IsPrimaryButtonEnabled = false;
            try
            {
                var chosen = (source.SelectedItem as ComboBoxItem)?.Tag as JObject;
                var copyFrom = (copy.SelectedItem as ComboBoxItem)?.Tag as JObject;
                if (chosen == null) throw new InvalidOperationException(T("Изберете група."));
                // Each id is sent with its revision. With no copy source, 0 is sent for both copy
                // fields.
                await service.PortalAsync("center_group_activate", new JObject { ["sourceId"] = chosen["id"], ["sourceRevision"] = chosen["revision"], ["year"] = (target.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "", ["copyFromId"] = copyFrom?["id"] ?? 0, ["copyRevision"] = copyFrom?["revision"] ?? 0 });
                args.Cancel = false;
            }
            catch (Exception exception) { error.Text = T(exception.Message); }
            finally { dialog.IsPrimaryButtonEnabled = true; deferral.Complete(); }
        };
        await dialog.ShowAsync();
    }
    /// <summary>
    /// Returns whether the primary button was pressed, plus the program whose button was clicked. A
    /// program button hides the dialog itself, so Selected is false with Program set. The primary
    /// button gives true with Program null.
    /// </summary>
    internal static async Task<(bool Selected, JObject? Program)> SubjectsAsync(KindergartenService service, XamlRoot root, ElementTheme theme, LanguageX language, JObject group)
    {
        string T(string value) => KindergartenService.Translate(value, language);
        var references = await service.PortalAsync("references", new JObject { ["modules"] = new JArray("ec_programs", "ec_subjects") });
        // Subjects are keyed by id string; `ToDictionary` throws if two subjects share an id.
        var subjects = references["references"]!["ec_subjects"]!.OfType<JObject>().ToDictionary(r => r["id"]!.ToString());
        var panel = new StackPanel { Spacing = 10 };
        JObject? selected = null; var dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = $"{T("Предмети на групата")} · {group["fields"]?["title"]} · {group["fields"]?["year"]}", Content = new ScrollViewer { Content = panel, MaxHeight = 500 }, PrimaryButtonText = T("Додај предмет од каталог"), CloseButtonText = T("Затвори") };
        foreach (var program in references["references"]!["ec_programs"]!.OfType<JObject>().Where(p => p["fields"]?["group_id"]?.ToString() == group["id"]?.ToString()))
        {
            var fields = program["fields"]!; var subject = subjects.GetValueOrDefault(fields["subject_id"]?.ToString() ?? "");
            // Falls back to the program's own title when no subject matches its `subject_id`.
            panel.Children.Add(new TextBlock { Text = $"{subject?["fields"]?["title"] ?? fields["title"]} · {T("Наставник")}: #{fields["teacher_id"]} · {T("Планирани часови")}: {fields["planned_hours"]}", TextWrapping = TextWrapping.Wrap });
            var open = new Button { Content = T("Лекции во програмата") }; open.Click += (_, _) => { selected = program; dialog.Hide(); }; panel.Children.Add(open);
        }
        // A placeholder message is shown when no program belongs to this group.
        if (panel.Children.Count == 0) panel.Children.Add(new TextBlock { Text = T("Нема додадени предмети.") });
        return (await dialog.ShowAsync() == ContentDialogResult.Primary, selected);
    } }
