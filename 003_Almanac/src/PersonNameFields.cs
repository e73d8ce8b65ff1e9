using System;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;

namespace Almanac;

/// <summary>Shows personal names as first/last fields while preserving the
/// resource's single human-readable name as the stored value.</summary>
static class PersonNameFields
{
    static TextBox SplitField(TextBox original, string header, Func<string, string> translate,
        bool required)
    {
        return new TextBox
        {
            Header = translate(header) + (required ? " *" : ""),
            MaxLength = original.MaxLength
        };
    }

    /// <summary>Replaces a single-line editor with synchronized first/last
    /// fields. The final space divides given names from the family name.</summary>
    internal static void Split(Panel parent, TextBox combined, Func<string, string> translate,
        bool required)
    {
        // Hidden or unparented editors are left unchanged.
        if (combined.Visibility != Visibility.Visible) return;
        var index = parent.Children.IndexOf(combined);
        if (index < 0) return;

        var first = SplitField(combined, "Име", translate, required);
        var last = SplitField(combined, "Презиме", translate, required);
        var pair = new StackPanel { Spacing = 8, Children = { first, last } };
        var syncing = false;

        string Joined()
        {
            var parts = new[] { first.Text.Trim(), last.Text.Trim() };
            return required && (parts[0].Length is 0 || parts[1].Length is 0) ? "" :
                string.Join(" ", parts.Where(part => part.Length > 0));
        }
        (string, string) SplitValue()
        {
            var text = combined.Text.Trim();
            var at = text.LastIndexOf(' ');
            return at < 0 ? (text, "") : (text[..at].TrimEnd(), text[(at + 1)..]);
        }

        void FromCombined()
        {
            // Setting the other side's text raises its TextChanged later, so each handler also
            // returns when the two sides already agree, instead of feeding each other in a loop.
            if (syncing || Joined() == combined.Text) return;
            syncing = true;
            var value = combined.Text.Trim();
            // The last space divides given names from the family name, so "Ana Maria Petrova"
            // gives "Ana Maria" and "Petrova"; a value with no space goes wholly into the first
            // field.
            var space = value.LastIndexOf(' ');
            (first.Text, last.Text) = space < 0 ? (value, "") :
                (value[..space].TrimEnd(), value[(space + 1)..]);
            syncing = false;
        }
        void FromParts()
        {
            if (syncing || SplitValue() == (first.Text.Trim(), last.Text.Trim())) return;
            syncing = true;
            var fields = new[]
            {
                first.Text.Trim(), last.Text.Trim()
            };
            // When both parts are required, a missing one clears the stored name rather than
            // saving half of it.
            combined.Text = required && (fields[0].Length is 0 || fields[1].Length is 0) ? "" :
                string.Join(" ", fields.Where(part => part.Length > 0));
            syncing = false;
        }
        void SetEditability()
        {
            pair.IsHitTestVisible = combined.IsEnabled;
            first.IsEnabled = last.IsEnabled = combined.IsEnabled;
            first.IsReadOnly = last.IsReadOnly = combined.IsReadOnly;
        }

        // Fills the parts from the existing value; the handlers skip the change events this raises
        // because both sides already agree, so this first copy does not write back.
        FromCombined();
        SetEditability();
        first.TextChanged += (_, _) => FromParts();
        last.TextChanged += (_, _) => FromParts();
        combined.TextChanged += (_, _) => FromCombined();
        combined.IsEnabledChanged += (_, _) => SetEditability();
        // The original box stays out of the tree but keeps receiving the synced text, so it
        // remains the stored value.
        parent.Children.RemoveAt(index);
        parent.Children.Insert(index, pair);
    }
}
