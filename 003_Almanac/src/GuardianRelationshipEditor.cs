/*
 * Edits a stored guardian relationship string with two combo boxes, one for role and one for
 * relation. `Decode` maps English or Cyrillic values to a role and relation, the combos start from
 * that pair, and `Value` rebuilds a canonical string. An unrecognised non-blank value is kept as
 * an extra role item with an empty key, so an unchanged editor returns the original text.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using System;
using System.Linq;

namespace Almanac;

internal sealed class GuardianRelationshipEditor : Grid
{
    private readonly ComboBox _role, _relation; private readonly string _original;
    internal GuardianRelationshipEditor(string value, Func<string, string> translate)
    {
        _original = value; ColumnSpacing = 10; ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) }); ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        _role = new ComboBox { Header = translate("Улога"), HorizontalAlignment = HorizontalAlignment.Stretch };
        _relation = new ComboBox { Header = translate("Сродство"), HorizontalAlignment = HorizontalAlignment.Stretch };
        (string? role, string relation) = Decode(value); if (role == null && !string.IsNullOrWhiteSpace(value)) Add(_role, "", value);
        Add(_role, "parent", translate("Родител")); Add(_role, "guardian", translate("Старател"));
        Add(_relation, "", "—"); Add(_relation, "father", translate("Татко")); Add(_relation, "mother", translate("Мајка"));
        // `Select` uses `First`, so a key with no matching item would throw. Every key produced
        // here has a matching item. The relation box stays disabled while the role key is empty.
        Select(_role, role ?? (string.IsNullOrWhiteSpace(value) ? "parent" : "")); Select(_relation, relation); _relation.IsEnabled = Selected(_role).Length > 0;
        _role.SelectionChanged += (_, _) => _relation.IsEnabled = Selected(_role).Length > 0;
        Children.Add(_role); SetColumn(_relation, 1); Children.Add(_relation);
    }
    /// <summary>
    /// Examples: parent with father gives "father", guardian with mother gives "guardian:mother",
    /// and guardian with no relation gives "guardian". Each of these decodes back to the same pair.
    /// </summary>
    internal string Value { get { string role = Selected(_role), relation = Selected(_relation); return role.Length == 0 ? _original : relation.Length == 0 ? role : role == "parent" ? relation : $"{role}:{relation}"; } }
    internal void Disable() { _role.IsEnabled = _relation.IsEnabled = false; }
    internal static string Display(string value, Func<string, string> translate)
    {
        (string? role, string relation) = Decode(value); if (role == null) return value; string roleText = translate(role == "parent" ? "Родител" : "Старател");
        return relation.Length == 0 ? roleText : roleText + " · " + translate(relation == "father" ? "Татко" : "Мајка");
    }
    /// <summary>
    /// Input is trimmed and lowercased. "parent:father" is not recognised and yields `(null, "")`.
    /// </summary>
    private static (string? Role, string Relation) Decode(string value) => value.Trim().ToLowerInvariant() switch { "parent" or "родител" => ("parent", ""), "guardian" or "старател" => ("guardian", ""), "father" or "татко" => ("parent", "father"), "mother" or "мајка" => ("parent", "mother"), "guardian:father" => ("guardian", "father"), "guardian:mother" => ("guardian", "mother"), _ => (null, "") };
    private static void Add(ComboBox combo, string key, string label) => combo.Items.Add(new ComboBoxItem { Tag = key, Content = label });
    private static void Select(ComboBox combo, string key) => combo.SelectedItem = combo.Items.OfType<ComboBoxItem>().First(item => Equals(item.Tag, key));
    /// <summary>
    /// No selection or a non-string tag reads as an empty key.
    /// </summary>
    private static string Selected(ComboBox combo) => (combo.SelectedItem as ComboBoxItem)?.Tag as string ?? "";
}
