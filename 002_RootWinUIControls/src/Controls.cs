using Microsoft.UI.Xaml.Media;
using Windows.UI;

namespace Root.WinUI.Support;

/// <summary>
/// Colours shared by the controls and the windows built on them.
/// </summary>
public static class Controls
{
    /// <summary>
    /// The dark text colour of the light variant (#122026), the one RootLoadingOverlay names for
    /// its message on a light background.
    /// </summary>
    public static readonly Color Dark = Color.FromArgb(255, 0x12, 0x20, 0x26);

    public static SolidColorBrush Brush(Color color) => new(color);
}
