/*
 * A TextBox that replaces an expression with its formatted result when Enter is pressed; if the
 * expression cannot be evaluated, Enter is consumed and the text is kept.
 */
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Windows.System;

namespace Root.WinUI.Controls;

public sealed class RootCalculatorTextBox : TextBox
{
    public RootCalculatorTextBox()
    {
        PreviewKeyDown += CalculatorTextBox_PreviewKeyDown;
        CalculatorContextMenu.Attach(this);
    }

    private void CalculatorTextBox_PreviewKeyDown(object sender, KeyRoutedEventArgs e)
    {
        if (e.Key != VirtualKey.Enter || !CalculatorExpression.ContainsExpression(Text))
        {
            return;
        }

        if (!CalculatorExpression.TryEvaluate(Text, out double result))
        {
            e.Handled = true;
            return;
        }

        // Successful evaluation leaves Enter unhandled, so it still reaches later handlers; the
        // caret then moves to the end of the result.
        Text = CalculatorExpression.Format(result);
        SelectionStart = Text.Length;
    }
}
