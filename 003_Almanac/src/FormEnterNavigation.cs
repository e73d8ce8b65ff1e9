/*
 * Makes Enter move focus to the next usable form field and calls save once no field follows.
 * Attach works on a fixed list and sets its TabIndex order. AttachEditor finds the fields in the
 * editor's visual tree on every key press. Both mark Enter handled before checking busy, so Enter
 * is swallowed while busy, and text boxes select their content on focus.
 */
using Microsoft.UI.Dispatching;
using Microsoft.UI.Input;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Windows.System;

namespace Almanac;

static class FormEnterNavigation
{
    internal static void Attach(IEnumerable<Control> fields, Func<Task> save, Func<bool> busy)
    {
        var order = fields.ToArray();
        for (var index = 0; index < order.Length; index++)
        {
            // A copy of the loop index is captured, because the loop variable is shared by every
            // handler.
            var current = index;
            order[index].TabIndex = index;
            if (order[index] is TextBox text) text.GotFocus += (_, _) => SelectOnFocus(text);
            order[index].PreviewKeyDown += async (_, args) =>
            {
                // Enter on an open drop-down is left to the ComboBox so it can commit the
                // selection.
                if (args.Key != VirtualKey.Enter || order[current] is ComboBox { IsDropDownOpen: true }) return;
                args.Handled = true;
                if (busy()) return;
                // Disabled, hidden and read-only text box fields are skipped. The first match
                // takes focus, and save runs only if none matches.
                foreach (var next in order.Skip(current + 1).Where(field => field.IsEnabled && field.Visibility == Visibility.Visible && field is not TextBox { IsReadOnly: true }))
                {
                    next.Focus(FocusState.Keyboard);
                    if (next is TextBox focused) focused.SelectAll();
                    return;
                }
                await save();
            };
        }
    }

    internal static void AttachEditor(FrameworkElement editor, Func<Task> save, Func<bool> busy)
    {
        editor.GotFocus += (_, args) => { if (args.OriginalSource is TextBox box) SelectOnFocus(box); };
        editor.PreviewKeyDown += async (_, args) =>
        {
            if (args.Key != VirtualKey.Enter || editor.XamlRoot is null) return;
            // The field list is rebuilt on each press, so fields shown or enabled later are
            // included.
            var order = Fields(editor).ToArray();
            var focused = FocusManager.GetFocusedElement(editor.XamlRoot) as DependencyObject;
            // The focused element can be a part inside a control, so the walk climbs parents to a
            // listed field, or ends at null.
            while (focused is not null && !(focused is Control owner && order.Contains(owner)))
                focused = VisualTreeHelper.GetParent(focused);
            if (focused is ComboBox { IsDropDownOpen: true } or CalendarDatePicker { IsCalendarOpen: true }) return;
            args.Handled = true;
            if (busy()) return;
            // With no focused field, IndexOf gives -1, so the search starts at the first field. If
            // a field refuses focus, the next one is tried.
            foreach (var field in order.Skip(Array.IndexOf(order, focused as Control) + 1))
                if (field.Focus(FocusState.Keyboard)) return;
            await save();
        };
    }

    /// <summary>
    /// Yields fields depth-first in tree order. A recognized input control is returned only if it
    /// is enabled, a tab stop and not a read-only text box, and it is never searched inside.
    /// Panels, Borders and ContentControls are searched through.
    /// </summary>
    static IEnumerable<Control> Fields(UIElement element)
    {
        if (element.Visibility != Visibility.Visible) yield break;
        if (element is Control field and
            (TextBox or PasswordBox or ComboBox or CalendarDatePicker or DatePicker or TimePicker or NumberBox or CheckBox or ToggleSwitch))
        {
            if (field.IsEnabled && field.IsTabStop && field is not TextBox { IsReadOnly: true }) yield return field;
            yield break;
        }
        IEnumerable<UIElement> descendants = element is Panel panel ? panel.Children
            : element is Border { Child: { } border } ? [border]
            : element is ContentControl { Content: UIElement content } ? [content]
            : Array.Empty<UIElement>();
        foreach (var descendant in descendants)
            foreach (var child in Fields(descendant))
                yield return child;
    }

    static void SelectOnFocus(TextBox box)
    {
        box.SelectAll();
        // Selects again from the dispatcher queue after current processing, but only if the box
        // still has focus.
        box.DispatcherQueue.TryEnqueue(() => { if (box.FocusState != FocusState.Unfocused) box.SelectAll(); });
    }
}
