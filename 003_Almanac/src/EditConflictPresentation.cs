/*
 * Helpers for views after an edit conflict. `Freeze` makes every control under a panel read-only
 * or disabled. `ClearSelection` clears list and combo selections, but only for errors that
 * `EditConflicts.IsConflict` accepts.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using TranslateX;

namespace Almanac;

internal static class EditConflictPresentation
{
    internal static void Freeze(Panel panel)
    {
        foreach (var control in PagePresentation.Descendants(panel).OfType<Control>())
        {
            switch (control)
            {
                // Text boxes stay enabled but become read-only; every other control is disabled.
                case TextBox textBox:
                    textBox.IsReadOnly = true;
                    break;
                default:
                    control.IsEnabled = false;
                    break;
            }
        }
    }

    internal static void ClearSelection(object view, Exception error)
    {
        if (!EditConflicts.IsConflict(error))
        {
            return;
        }

        // Accepts either an element or a `Window`, in which case its `Content` is walked.
        if (((view as DependencyObject) ?? (view as Window)?.Content) is not { } root)
        {
            return;
        }

        // The tree is snapshotted before clearing, so changes that selection handlers make do not
        // affect the walk.
        foreach (var list in PagePresentation.Descendants(root).OfType<ListView>().ToArray())
        {
            list.SelectedItem = null;
        }

        foreach (var combo in PagePresentation.Descendants(root).OfType<ComboBox>().ToArray())
        {
            combo.SelectedItem = null;
        }
    }
}
