/*
 * Renders child records as cards that can be filtered and builds the pieces of a child dossier.
 * RenderChildCards keeps the full row list and a search box, and on every text change redraws
 * through its wider overload with the matching subset. AddChildDossierCard builds a fixed-size
 * clickable card from a glyph, a title and detail lines. ChildRecordFields copies the visible
 * field values of a record into a JObject that FieldsView displays.
 */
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
        // The portrait service and the server-support flag are created once per list and shared by
        // every redraw.
        var portraits = new CenterChildPortraitService(_navigation, _service);
        var serverPortraits = AlmanacContract.Supports(_profile, "centerChildPortraitVersion");
        _records.Children.Add(search); _records.Children.Add(cards);
        void Render()
        {
            // An empty filter reuses the original list. Otherwise a row matches when its whole
            // serialized JSON, keys included, contains the filter ignoring case, so "ana" matches
            // a row holding "Ana".
            var filter = search.Text.Trim().ToLowerInvariant(); var visible = filter.Length == 0 ? rows : [.. rows.Where(row => row.ToString().Contains(filter, StringComparison.OrdinalIgnoreCase))];
            RenderChildCards(search, cards, visible, portraits, module, serverPortraits, backToList);
        }
        search.TextChanged += (_, _) => Render();
        Render();
    }
    /// <summary>
    /// An action card has a fixed glyph, a translated label and no detail lines.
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
        // The card has a fixed 280 width and a 100 minimum height. Because its content is a grid,
        // the title is set as the automation name.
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
            // A field is dropped when its key is missing, when it is a photo key, when it is
            // marked hidden, or when it is year or title in the children or guardians definitions.
            // Otherwise the value comes from row["fields"], and a missing fields object yields
            // null.
            var value = key is null or "photo" or "profile_picture" || field.Value<bool>("hidden") ||
                (key is "year" or "title" && definition.Value<string>("key") is "ec_children" or "ec_guardians") ? null : row["fields"]?[key!];
            if (value is { })
                values[key!] = key == "relationship" && definition.Value<string>("key") == "ec_guardians"
                    ? GuardianRelationshipEditor.Display(value.ToString(), T)
                    : value.DeepClone();
        }
        return FieldsView(values);
    }
}
