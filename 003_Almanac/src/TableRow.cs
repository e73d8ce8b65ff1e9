using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Windows.ApplicationModel.DataTransfer;

namespace Almanac;

/// <summary>One rendered table row: its cell texts in column order.</summary>
public sealed record TableRow(params string[] Cells)
{
    /// <summary>
    /// Cells are joined in column order; an empty row prints as an empty string.
    /// </summary>
    public override string ToString() => string.Join(" · ", Cells);
}
