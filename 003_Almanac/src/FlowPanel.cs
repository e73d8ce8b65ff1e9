/*
 * Lays out the visible children left to right and wraps to a new line when the next child would
 * pass the available width, with Spacing between items and between lines. MeasureOverride and
 * ArrangeOverride run the same wrapping walk, and arranging uses each child's DesiredSize, so it
 * relies on a measure pass having run first.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using System;
using System.Linq;
using Windows.Foundation;

namespace Almanac;

public sealed class FlowPanel : Panel
{
    public double Spacing { get; set; } = 12;

    protected override Size MeasureOverride(Size availableSize)
    {
        var x = 0d;
        var y = 0d;
        var lineHeight = 0d;
        var width = 0d;
        foreach (var child in Children.Where(child => child.Visibility == Visibility.Visible))
        {
            child.Measure(new(availableSize.Width, double.PositiveInfinity));
            var size = child.DesiredSize;
            // The x > 0 test lets a child wider than the panel start its own line instead of
            // leaving an empty line. Example: width 300, Spacing 12, children 200 and 150 give x =
            // 212, and 212 + 150 > 300 wraps.
            if (x > 0 && x + size.Width > availableSize.Width)
            {
                y += lineHeight + Spacing;
                x = 0;
                lineHeight = 0;
            }
            x += size.Width + Spacing;
            // Subtracting Spacing drops the gap after the last item on a line.
            width = Math.Max(width, x - Spacing);
            lineHeight = Math.Max(lineHeight, size.Height);
        }
        return new(width, y + lineHeight);
    }

    protected override Size ArrangeOverride(Size finalSize)
    {
        var x = 0d;
        var y = 0d;
        var lineHeight = 0d;
        foreach (var child in Children.Where(child => child.Visibility == Visibility.Visible))
        {
            var size = child.DesiredSize;
            if (x > 0 && x + size.Width > finalSize.Width)
            {
                y += lineHeight + Spacing;
                x = 0;
                lineHeight = 0;
            }
            // The width is clamped so an oversized child does not extend past the panel's right
            // edge.
            child.Arrange(new(x, y, Math.Min(size.Width, finalSize.Width), size.Height));
            x += size.Width + Spacing;
            lineHeight = Math.Max(lineHeight, size.Height);
        }
        return finalSize;
    }
}
