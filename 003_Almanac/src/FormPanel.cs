/*
 * Arranges visible children as a form grid of one or two equal columns inside Padding. Multi-line
 * text boxes, text blocks and nested panels take a full row. MeasureOverride computes every
 * child's rectangle into _layout and ArrangeOverride only replays them, so arranging depends on
 * the latest measure.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using System;
using System.Collections.Generic;
using System.Linq;
using Windows.Foundation;

namespace Almanac;

public sealed class FormPanel : Panel
{
    public double Spacing { get; set; } = 12;
    public Thickness Padding { get; set; } = new(16);
    readonly List<(UIElement Child, Rect Rect)> _layout = [];

    protected override Size MeasureOverride(Size availableSize)
    {
        _layout.Clear();
        // Unbounded width falls back to 760 usable.
        var usable = double.IsInfinity(availableSize.Width) ? 760 : Math.Max(0, availableSize.Width - Padding.Left - Padding.Right);
        // Example: width 720 with padding 16 each side leaves 688, so two columns of (688 − 12) /
        // 2 = 338.
        var columns = usable >= 660 ? 2 : 1;
        var width = (usable - ((columns - 1) * Spacing)) / columns;
        var y = Padding.Top;
        var line = 0d;
        var column = 0;

        foreach (var child in Children.Where(child => child.Visibility == Visibility.Visible))
        {
            var full = child is TextBox { AcceptsReturn: true } or TextBlock or Panel;
            // A full-row child closes a partly filled row first.
            if (full && column != 0)
            {
                y += line + Spacing;
                column = 0;
                line = 0;
            }
            var measureWidth = full ? usable : width;
            child.Measure(new(measureWidth, double.PositiveInfinity));
            var height = child.DesiredSize.Height;
            _layout.Add((child, new(Padding.Left + (column * (width + Spacing)), y, measureWidth, height)));
            line = Math.Max(line, height);
            // Adding columns for a full-row child always completes its row.
            column += full ? columns : 1;
            if (column == columns)
            {
                y += line + Spacing;
                column = 0;
                line = 0;
            }
        }

        if (column != 0) y += line + Spacing;
        // The last Spacing is removed. With no children, the height is Padding.Top +
        // Padding.Bottom.
        return new(usable + Padding.Left + Padding.Right, Math.Max(Padding.Top, y - Spacing) + Padding.Bottom);
    }

    protected override Size ArrangeOverride(Size finalSize)
    {
        foreach (var (child, rect) in _layout)
            child.Arrange(rect);
        return finalSize;
    }
}
