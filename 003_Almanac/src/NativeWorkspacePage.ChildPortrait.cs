using Almanac;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    internal event Func<Task>? ChildDossierBackRequested;
    private void RenderChildCards(List<JObject> rows, string module, Func<Task> backToList)
    {
        var search = new TextBox { Header = T("Пребарај") };
        var cards = new FlowPanel { Spacing = 12 };
        var portraits = new CenterChildPortraitService(_navigation, _service);
        var serverPortraits = AlmanacContract.Supports(_profile, "centerChildPortraitVersion");
        _records.Children.Add(search); _records.Children.Add(cards);
        void Render()
        {
            // Filtering matches the text anywhere in the row's whole JSON, so hidden fields and
            // key names also match. An empty filter shows every row.
            var filter = search.Text.Trim().ToLowerInvariant(); var visible = filter.Length == 0 ? rows : [.. rows.Where(row => row.ToString().Contains(filter, StringComparison.OrdinalIgnoreCase))];
            RenderChildCards(search, cards, visible, portraits, module, serverPortraits, backToList);
        }
        search.TextChanged += (_, _) => Render();
        Render();
    }
    /// <summary>
    /// Action cards reuse the dossier card with a fixed add glyph and no detail lines.
    /// </summary>
    private void AddChildActionCard(Panel parent, string label, Func<Task> action) => AddChildDossierCard(parent, "\uE710", T(label), [], action);
    private void AddChildDossierCard(Panel parent, string glyph, string title, IEnumerable<string> lines, Func<Task> action)
    {
        var text = new StackPanel { Spacing = 4, VerticalAlignment = VerticalAlignment.Center };
        text.Children.Add(new TextBlock { Text = title, FontSize = 17, TextWrapping = TextWrapping.Wrap });
        foreach (var line in lines) text.Children.Add(new TextBlock { Text = line, TextWrapping = TextWrapping.Wrap });
        var content = new Grid { ColumnSpacing = 12 };
        content.ColumnDefinitions.Add(new() { Width = GridLength.Auto });
        content.ColumnDefinitions.Add(new() { Width = new(1, GridUnitType.Star) });
        content.Children.Add(HomeGlyph(glyph));
        Grid.SetColumn(text, 1);
        content.Children.Add(text);
        var button = new HomeCardButton
        {
            Content = content, Width = 280, MinHeight = 100,
            HorizontalContentAlignment = HorizontalAlignment.Stretch,
            Padding = new(14), CornerRadius = new(12)
        };
        AutomationProperties.SetName(button, title);
        BindHomeCardActivation(button, action);
        parent.Children.Add(button);
    }
    private StackPanel ChildRecordFields(JObject row, JObject definition)
    {
        var values = new JObject();
        foreach (var field in Items(definition, "fields").OfType<JObject>())
        {
            var key = field.Value<string>("key");
            // Photo fields, hidden fields, and year and title on child and guardian records are
            // never shown in the field list.
            var value = key is null or "photo" or "profile_picture" || field.Value<bool>("hidden") ||
                (key is "year" or "title" && definition.Value<string>("key") is "ec_children" or "ec_guardians") ? null : row["fields"]?[key!];
            if (value is { })
                values[key!] = key == "relationship" && definition.Value<string>("key") == "ec_guardians"
                    ? GuardianRelationshipEditor.Display(value.ToString(), T)
                    : value.DeepClone();
        }
        return FieldsView(values);
    }
    private async Task ShowChildDocumentsAsync(StackPanel detail, long childId)
    {
        var rows = new StackPanel { Spacing = 12 };
        detail.Children.Add(rows);
        var page = 0;
        async Task LoadAsync()
        {
            rows.Children.Clear();
            var listed = await _service!.ListAsync("child_document", page);
            rows.Children.Add(DataGrid(listed, null, async row =>
            {
                JObject card;
                // Servers with the document envelope load the document for this child; otherwise
                // the card is built from the listed row.
                if (AlmanacContract.Supports(_profile, CenterChildDocumentEnvelope.Version))
                    card = await new CenterChildEvidenceService(_navigation, _service).DocumentAsync(row, childId);
                else card = CenterChildOperationsEnvelope.DocumentCard(row);
                NavigateChecked(() => ShowDetail("child_document", card));
            }));
            var nav = new FlowPanel { Spacing = 8 };
            rows.Children.Add(nav);
            // The page is passed by reference, so the label helper may change it before the
            // buttons below read it.
            nav.Children.Add(Text(CenterChildOperationsContract.PageLabel(ref page), 15));
            if (page > 0) ActionButton(nav, "Претходна", async () => { page = Math.Max(0, page - 1); await LoadAsync(); });
            if (listed.Value<bool>("hasMore")) ActionButton(nav, "Следна", async () => { page += 1; await LoadAsync(); });
        }
        await LoadAsync();
    }
}
