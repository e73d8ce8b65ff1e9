using System.Diagnostics;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

/// <summary>
/// The child dossier's section views, overview, documents, progress and history search.
/// </summary>
public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// The open dossier's state: its child, sections and detail area, through which the section
    /// tables read the records linked to the child.
    /// </summary>
    DossierPaths? _dossierPaths;

    ChildTimeline? _activeTimeline;

    LanguageX CurrentLanguage() => _language;

    /// <summary>
    /// A dossier link back to a record above the section: the module and reference column it
    /// names, the record's id, and the button that returns there.
    /// </summary>
    private sealed record DossierParentLink(string Module, string Reference, long Id, string Filter, string Title, Action Back, bool Shared);

    /// <summary>
    /// The record chosen on the module a dossier link leads to, and that module.
    /// </summary>
    long RouteSelection;
    string _routeModule = "";

    /// <summary>
    /// The section the workspace was opened under.
    /// </summary>
    string RouteRoot => _navigation.Section ?? "";

    void SelectModule(string module) => _routeModule = module;

    /// <summary>
    /// Shows the selected module: the dossier of the chosen child on the module the workspace was
    /// opened on, that module's own list otherwise.
    /// </summary>
    Task RenderAsync() => _routeModule == _navigation.LevelModule && RouteSelection > 0
        ? ShowChildDossierById(_routeModule, RouteSelection, null)
        : OpenCenterTargetAsync("kg_" + _routeModule);

    /// <summary>
    /// A section's records that belong to the child through the section's links, each opening in
    /// its editor; outside shared sections an administrator can add a record tied to the child.
    /// </summary>
    async Task<UIElement> ModuleTable(SchoolModuleNavigation navigation, KindergartenService service, string module, string parent, JObject definition, List<JObject> records,
        Func<string, JObject, Task> open, Func<string, Task> navigate, Action refresh, DossierParentLink? parentLink, string column)
    {
        var paths = _dossierPaths!;
        var link = paths.visible[module];
        var linked = (await paths.LoadLinkedChildRecordsAsync(link)).Select(Id).ToHashSet();
        var panel = new StackPanel { Spacing = 8 };
        panel.Children.Add(Text(T(link.Title), 24));
        var actions = new FlowPanel { Spacing = 8 };
        panel.Children.Add(actions);
        if (parentLink is not null) ActionButton(actions, parentLink.Title, () => { parentLink.Back(); return Task.CompletedTask; });
        ActionButton(actions, "Отвори евиденција", () => navigate(module));
        if (Admin && !link.Shared)
        {
            // A record under a parent section may be tied only to that section's records of this child.
            var direct = link.Parent == paths.module;
            HashSet<long> parents = direct ? [paths.childId] : (await paths.LoadLinkedChildRecordsAsync(paths.visible[link.Parent])).Select(Id).ToHashSet();
            ActionButton(actions, "Додај запис", new NewRecord { direct = direct, scope = new() { [column] = parents }, section = new SectionView { key = module, link = link, canWrite = true, definition = definition, owner = paths } }.CreateAsync);
        }
        foreach (var row in records.Where(row => linked.Contains(Id(row))))
            panel.Children.Add(Button("", (NativeChildIdentity.Name(row) is { Length: > 0 } name ? name : F(row, "full_name") is { Length: > 0 } full ? full : "#" + Id(row)) + (F(row, "status") is { Length: > 0 } status ? " · " + T(status) : ""), () => _ = open(module, row)));
        if (linked.Count == 0) panel.Children.Add(Text(T("нема записи"), 15));
        return panel;
    }

    /// <summary>
    /// Shows one record on its own, such as a document card, with a way back to the view it left.
    /// </summary>
    void ShowDetail(string kind, JObject card)
    {
        var back = _refresh;
        _records.Children.Clear(); _tools.Children.Clear();
        if (back is not null) ActionButton(_tools, "Назад", () => Run(back));
        Card(Label(kind)).Children.Add(FieldsView(card));
    }

    /// <summary>
    /// A listing's rows, each opening on a click.
    /// </summary>
    UIElement DataGrid(JObject listing, string? empty, Func<JObject, Task> open)
    {
        var rows = new StackPanel { Spacing = 6 };
        foreach (var row in Items(listing).OfType<JObject>())
            rows.Children.Add(Button("", row.Value<string>("title") ?? (F(row, "title") is { Length: > 0 } title ? title : "#" + row["id"]), async () => { try { await open(row); } catch (Exception error) { Error(error); } }));
        if (rows.Children.Count == 0) rows.Children.Add(Text(T(empty ?? "Нема записи."), 15));
        return rows;
    }

    InscriptionWorkspace CenterInscriptionWorkspace => new() { page = this };

    /// <summary>
    /// The dossier's documents and progress panels.
    /// </summary>
    private sealed class InscriptionWorkspace
    {
        public NativeWorkspacePage page;

        /// <summary>
        /// A new application while the child is still active; the panel lists none of the child's
        /// documents.
        /// </summary>
        internal UIElement CreatePrepareDocumentsPanel(SchoolModuleNavigation navigation, KindergartenService service, LanguageX language, long childId, JObject child, StackPanel detail, Action refresh)
        {
            var panel = new StackPanel { Spacing = 12 };
            if (child.Value<string>("state") is not ("archived" or "calculated"))
                page.AddChildActionCard(panel, "Нова апликација", new SectionView { key = "documents", owner = page._dossierPaths! }.NewApplicationAsync);
            return panel;
        }

        /// <summary>
        /// The child's progress records, each under its program's title.
        /// </summary>
        internal async Task<UIElement> CreateProgressPanel(SchoolModuleNavigation navigation, KindergartenService service, LanguageX language, JObject child)
        {
            var paths = page._dossierPaths!;
            var programs = await page.AllAsync("ec_programs");
            var panel = new StackPanel { Spacing = 10 };
            panel.Children.Add(page.Text(page.T(paths.visible["ec_progress"].Title), 24));
            foreach (var row in await paths.LoadLinkedChildRecordsAsync(paths.visible["ec_progress"]))
                panel.Children.Add(page.Text(page.F(programs.FirstOrDefault(program => program["id"]?.ToString() == page.F(row, "program_id")), "title") + " · " + page.F(row, "achievements"), 15));
            if (panel.Children.Count == 1) panel.Children.Add(page.Text(page.T("нема записи"), 15));
            return panel;
        }
    }
}

/// <summary>
/// The overview of a child's dossier: the child's recorded fields and guardians, and the child's
/// record to open.
/// </summary>
internal sealed class CenterChildDossier(SchoolModuleNavigation navigation, KindergartenService service, JObject child, string module, LanguageX language, Func<string, JObject, Task> open, Action refresh) : StackPanel
{
    string T(string text) => KindergartenService.Translate(text, language);

    internal async Task LoadAsync()
    {
        Spacing = 8;
        Children.Add(new TextBlock { Text = NativeChildIdentity.Name(child), FontSize = 24, TextWrapping = TextWrapping.Wrap });
        var definition = (module == "ec_children" ? KindergartenService.CenterDefinitions : KindergartenService.Definitions).OfType<JObject>().FirstOrDefault(item => item.Value<string>("key") == module);
        foreach (var field in (definition?["fields"] as JArray ?? []).OfType<JObject>())
            if (child["fields"]?.Value<string>(field.Value<string>("key")!) is { Length: > 0 } value && field.Value<string>("key") is not ("photo" or "profile_picture"))
                Children.Add(new TextBlock { Text = T(field.Value<string>("mk") ?? "") + ": " + AlmanacValueContract.DisplayField(field.Value<string>("key")!, value, language, field.Value<string>("type")), TextWrapping = TextWrapping.Wrap });
        // Guardians are linked to the child by child_id in both institution kinds.
        var guardians = (await service.ReadAllAsync(module == "ec_children" ? "ec_guardians" : "guardians")).Where(row => row["fields"]?.Value<string>("child_id") == child["id"]?.ToString());
        Children.Add(new TextBlock { Text = T("Родители / старатели") + ": " + string.Join(", ", guardians.Select(row => row["fields"]?.Value<string>("full_name") is { Length: > 0 } name ? name : NativeChildIdentity.Name(row))), TextWrapping = TextWrapping.Wrap });
        var edit = new Button { Content = T("Преглед / промена") };
        edit.Click += async (_, _) => await open(module, child);
        Children.Add(edit);
    }
}

/// <summary>
/// One section's part of a child's history search: each record with the fields that hold the
/// searched text.
/// </summary>
internal sealed class ChildTimeline : StackPanel
{
    internal ChildTimeline(SchoolModuleNavigation navigation, KindergartenService service, JObject definition, List<JObject> rows, string title, string query)
    {
        Spacing = 6;
        Children.Add(new TextBlock { Text = title, FontSize = 18 });
        foreach (var row in rows)
        {
            var hits = (definition["fields"] as JArray ?? []).OfType<JObject>()
                .Select(field => (Label: field.Value<string>("mk") ?? field.Value<string>("key") ?? "", Value: row["fields"]?.Value<string>(field.Value<string>("key") ?? "") ?? ""))
                .Where(field => field.Value.Contains(query, StringComparison.CurrentCultureIgnoreCase)).ToArray();
            if (hits.Length > 0) Children.Add(new TextBlock { Text = string.Join(" · ", hits.Select(hit => KindergartenService.Translate(hit.Label, navigation.Language) + ": " + hit.Value)), TextWrapping = TextWrapping.Wrap });
        }
        // A section without a match shows nothing.
        if (Children.Count == 1) Visibility = Visibility.Collapsed;
    }
}

internal static class SchoolModuleNavigationRoute
{
    extension(SchoolModuleNavigation navigation)
    {
        /// <summary>
        /// The module the navigation opened on, such as a child dossier's child module, and the
        /// record chosen there.
        /// </summary>
        internal string? LevelModule => navigation.Section;
        internal long NodeId => navigation.ChildId;
    }
}

internal static class AlmanacLog
{
    /// <summary>
    /// Goes to Trace listeners only, like the diagnostics events.
    /// </summary>
    internal static void Write(string category, string message) => Trace.WriteLine(category + ": " + message);
}
