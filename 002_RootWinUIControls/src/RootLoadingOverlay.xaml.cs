/*
 * Shows a loading overlay whose visibility and animation follow IsActive. OverlayRoot and
 * LoadingStoryboard are named elements assigned by InitializeComponent. UpdateState shows or
 * collapses the root and starts or stops the storyboard, and it runs on every IsActive change and
 * again on Loaded. Unloaded stops the animation so it does not keep running while the control is
 * off the tree. Message, StatusText and the three brushes are plain dependency properties with no
 * logic of their own here.
 */
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;

namespace Root.WinUI.Controls;

public sealed partial class RootLoadingOverlay : UserControl
{
    public static readonly DependencyProperty IsActiveProperty =
        DependencyProperty.Register(
            nameof(IsActive), typeof(bool), typeof(RootLoadingOverlay),
            new PropertyMetadata(false, OnIsActiveChanged));

    /// <summary>
    /// This default message applies to every overlay until Message or SetStatus replaces it.
    /// </summary>
    public static readonly DependencyProperty MessageProperty =
        DependencyProperty.Register(
            nameof(Message), typeof(string), typeof(RootLoadingOverlay),
            new PropertyMetadata("Се подготвуваат податоците"));

    public static readonly DependencyProperty StatusTextProperty =
        DependencyProperty.Register(
            nameof(StatusText), typeof(string), typeof(RootLoadingOverlay),
            new PropertyMetadata(string.Empty));

    /// <summary>
    /// The brush defaults are created once in the metadata, so all overlays that leave them unset
    /// share the same brush instances.
    /// </summary>
    public static readonly DependencyProperty OverlayBackgroundProperty =
        DependencyProperty.Register(
            nameof(OverlayBackground), typeof(Brush), typeof(RootLoadingOverlay),
            new PropertyMetadata(new SolidColorBrush(Windows.UI.Color.FromArgb(246, 10, 13, 18))));

    // Defaults mirror the dark theme. Set these two properties
    // for a light variant — e.g. MessageForeground="#122026"
    // StatusForeground="#51616A".
    public static readonly DependencyProperty MessageForegroundProperty =
        DependencyProperty.Register(
            nameof(MessageForeground), typeof(Brush), typeof(RootLoadingOverlay),
            new PropertyMetadata(new SolidColorBrush(Windows.UI.Color.FromArgb(255, 242, 247, 250))));

    public static readonly DependencyProperty StatusForegroundProperty =
        DependencyProperty.Register(
            nameof(StatusForeground), typeof(Brush), typeof(RootLoadingOverlay),
            new PropertyMetadata(new SolidColorBrush(Windows.UI.Color.FromArgb(255, 158, 184, 195))));

    public RootLoadingOverlay()
    {
        InitializeComponent();
        Loaded += RootLoadingOverlay_Loaded;
        Unloaded += RootLoadingOverlay_Unloaded;
    }

    public bool IsActive
    {
        get => (bool)GetValue(IsActiveProperty);
        set => SetValue(IsActiveProperty, value);
    }

    public string Message
    {
        get => (string)GetValue(MessageProperty);
        set => SetValue(MessageProperty, value);
    }

    public string StatusText
    {
        get => (string)GetValue(StatusTextProperty);
        set => SetValue(StatusTextProperty, value);
    }

    public Brush OverlayBackground
    {
        get => (Brush)GetValue(OverlayBackgroundProperty);
        set => SetValue(OverlayBackgroundProperty, value);
    }

    /// <summary>
    /// A null statusText keeps the previous status, while an empty string clears it.
    /// </summary>
    public void SetStatus(string message, string? statusText = null)
    {
        Message = message;
        if (statusText is not null)
        {
            StatusText = statusText;
        }
    }

    public Brush MessageForeground
    {
        get => (Brush)GetValue(MessageForegroundProperty);
        set => SetValue(MessageForegroundProperty, value);
    }

    public Brush StatusForeground
    {
        get => (Brush)GetValue(StatusForegroundProperty);
        set => SetValue(StatusForegroundProperty, value);
    }

    /// <summary>
    /// The direct cast holds because the property is registered only on this type.
    /// </summary>
    private static void OnIsActiveChanged(DependencyObject sender, DependencyPropertyChangedEventArgs args)
    {
        ((RootLoadingOverlay)sender).UpdateState();
    }

    private void RootLoadingOverlay_Loaded(object sender, RoutedEventArgs e)
    {
        UpdateState();
    }

    /// <summary>
    /// Loaded calls UpdateState again, so an overlay that returns to the tree while still active
    /// restarts its animation.
    /// </summary>
    private void RootLoadingOverlay_Unloaded(object sender, RoutedEventArgs e)
    {
        LoadingStoryboard.Stop();
    }

    /// <summary>
    /// Guards against IsActive changing before the named elements are assigned. The Loaded call
    /// then brings the visibility and the animation up to date.
    /// </summary>
    private void UpdateState()
    {
        if (OverlayRoot is null)
        {
            return;
        }

        OverlayRoot.Visibility = IsActive ? Visibility.Visible : Visibility.Collapsed;

        if (IsActive)
        {
            LoadingStoryboard.Begin();
        }
        else
        {
            LoadingStoryboard.Stop();
        }
    }
}
