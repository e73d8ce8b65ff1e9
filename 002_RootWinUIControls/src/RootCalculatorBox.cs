/*
 * Extends NumberBox so that Enter evaluates arithmetic expressions through CalculatorExpression
 * instead of the built-in expression support, which the constructor turns off. When the template
 * is applied, the inner TextBox is found and given the calculator context menu. On Enter, an
 * expression is evaluated and range-checked, and if it passes, the result is written to Value and
 * to the displayed text.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Windows.System;

namespace Root.WinUI.Controls;

public sealed class RootCalculatorBox : NumberBox
{
    private TextBox? _editor;

    /// <summary>
    /// When true, Enter on any recognized expression is marked handled even if evaluation succeeds.
    /// </summary>
    public bool ConsumeExpressionEnter { get; set; }

    public RootCalculatorBox()
    {
        SpinButtonPlacementMode = NumberBoxSpinButtonPlacementMode.Hidden;
        AcceptsExpression = false;
        PreviewKeyDown += CalculatorBox_PreviewKeyDown;
    }

    protected override void OnApplyTemplate()
    {
        base.OnApplyTemplate();
        TextBox? editor = FindTextBox(this);
        // A reapplied template that yields the same editor is skipped, so the menu is not attached
        // twice.
        if (editor is null || editor == _editor)
        {
            return;
        }

        _editor = editor;
        CalculatorContextMenu.Attach(editor);
    }

    private void CalculatorBox_PreviewKeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter)
        {
            return;
        }

        // Prefers the inner editor's current text and falls back to Text.
        string expression = e.OriginalSource is TextBox typed ? typed.Text : Text;
        if (!CalculatorExpression.ContainsExpression(expression))
        {
            return;
        }

        if (ConsumeExpressionEnter)
        {
            e.Handled = true;
        }

        // A failed evaluation, or a result outside Minimum to Maximum, consumes Enter and leaves
        // Value and the text untouched.
        if (!CalculatorExpression.TryEvaluate(expression, out double result))
        {
            e.Handled = true;
            return;
        }

        if (result < Minimum || result > Maximum)
        {
            e.Handled = true;
            return;
        }

        Value = result;
        string formatted = CalculatorExpression.Format(result);
        Text = formatted;
        if (e.OriginalSource is TextBox editor)
        {
            // The inner editor is updated as well, and the caret is moved to the end.
            editor.Text = formatted;
            editor.SelectionStart = editor.Text.Length;
        }
    }

    /// <summary>
    /// Searches depth-first and returns the first TextBox in child order, or null if there is none.
    /// </summary>
    private static TextBox? FindTextBox(DependencyObject root)
    {
        int count = VisualTreeHelper.GetChildrenCount(root);
        for (int index = 0; index < count; index++)
        {
            DependencyObject child = VisualTreeHelper.GetChild(root, index);
            if (child is TextBox textBox)
            {
                return textBox;
            }

            TextBox? nested = FindTextBox(child);
            if (nested is not null)
            {
                return nested;
            }
        }

        return null;
    }
}
