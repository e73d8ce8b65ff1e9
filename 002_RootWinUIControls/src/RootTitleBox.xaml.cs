/*
 * Provides a title bar control with seven dependency properties: title and subtitle strings plus
 * five content slots that the XAML binds to. It also exposes its drag surface and named buttons so
 * a host window can wire them up. Hosts size the full-height button column, reserve room for the
 * caption buttons and switch to caption-only mode through three methods that resize or hide named
 * template parts. Clicking the second secondary button saves a PNG of the current XAML root
 * content. It picks a file against the foreground window, renders the content, encodes the pixels
 * and shows any exception message in a dialog.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Windows.Graphics.Imaging;
using Windows.Storage;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Root.WinUI.Controls;

public sealed partial class RootTitleBox : UserControl
{
    public const double FixedHeight = 64;

    public static readonly DependencyProperty TitleProperty =
        DependencyProperty.Register(nameof(Title), typeof(string), typeof(RootTitleBox), new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty SubtitleProperty =
        DependencyProperty.Register(nameof(Subtitle), typeof(string), typeof(RootTitleBox), new PropertyMetadata(string.Empty));

    public static readonly DependencyProperty IconContentProperty =
        DependencyProperty.Register(nameof(IconContent), typeof(object), typeof(RootTitleBox), new PropertyMetadata(null));

    public static readonly DependencyProperty ActionContentProperty =
        DependencyProperty.Register(nameof(ActionContent), typeof(object), typeof(RootTitleBox), new PropertyMetadata(null));

    public static readonly DependencyProperty RightContentProperty =
        DependencyProperty.Register(nameof(RightContent), typeof(object), typeof(RootTitleBox), new PropertyMetadata(null));

    public static readonly DependencyProperty FullHeightActionContentProperty =
        DependencyProperty.Register(nameof(FullHeightActionContent), typeof(object), typeof(RootTitleBox), new PropertyMetadata(null));

    public static readonly DependencyProperty FullHeightContentProperty =
        DependencyProperty.Register(nameof(FullHeightContent), typeof(object), typeof(RootTitleBox), new PropertyMetadata(null));

    public RootTitleBox()
    {
        InitializeComponent();
    }

    public string Title
    {
        get => (string)GetValue(TitleProperty);
        set => SetValue(TitleProperty, value);
    }

    public string Subtitle
    {
        get => (string)GetValue(SubtitleProperty);
        set => SetValue(SubtitleProperty, value);
    }

    public object? IconContent
    {
        get => GetValue(IconContentProperty);
        set => SetValue(IconContentProperty, value);
    }

    public object? ActionContent
    {
        get => GetValue(ActionContentProperty);
        set => SetValue(ActionContentProperty, value);
    }

    public object? RightContent
    {
        get => GetValue(RightContentProperty);
        set => SetValue(RightContentProperty, value);
    }

    public object? FullHeightActionContent
    {
        get => GetValue(FullHeightActionContentProperty);
        set => SetValue(FullHeightActionContentProperty, value);
    }

    public object? FullHeightContent
    {
        get => GetValue(FullHeightContentProperty);
        set => SetValue(FullHeightContentProperty, value);
    }

    /// <summary>
    /// These read-only accessors hand out the named XAML elements themselves, so a host can attach
    /// handlers or change them without reaching into the template.
    /// </summary>
    public FrameworkElement DragRegion => DragSurface;

    public Button FirstSecondaryButton => SecondaryButton1;

    public Button SecondSecondaryButton => SecondaryButton2;

    public Button ThirdSecondaryButton => SecondaryButton3;

    public Button FullHeightButton => WideButton;

    /// <summary>
    /// Negative widths clamp to 0 for both the column and the button. For example, -20 gives a
    /// zero-width column and a collapsed button, while 120 gives a 120-wide column and a visible
    /// 120-wide button.
    /// </summary>
    public void SetFullHeightButtonWidth(double width)
    {
        FullHeightColumn.Width = new GridLength(Math.Max(0, width));
        WideButton.Width = Math.Max(0, width);
        WideButton.Visibility = width > 0 ? Visibility.Visible : Visibility.Collapsed;
    }

    public void UpdateCaptionInset(double rightInset)
    {
        // A rightInset of zero or less falls back to 138, so 0 or -5 yields 138 and 184 yields
        // 184. The spacer and the secondary buttons panel always get the same width, which keeps
        // them aligned.
        var inset = rightInset > 0 ? rightInset : 138;
        CaptionInsetSpacer.Width = inset;
        SecondaryButtonsPanel.Width = inset;
    }

    /// <summary>
    /// Enabling hides the secondary buttons and every child of the spacer, and stretches the spacer
    /// across two grid rows. Disabling restores one row and makes them visible again.
    /// </summary>
    public void SetCaptionButtonsOnly(bool enabled)
    {
        SecondaryButtonsPanel.Visibility = enabled ? Visibility.Collapsed : Visibility.Visible;
        Grid.SetRowSpan(CaptionInsetSpacer, enabled ? 2 : 1);

        foreach (UIElement child in CaptionInsetSpacer.Children)
        {
            child.Visibility = enabled ? Visibility.Collapsed : Visibility.Visible;
        }
    }

    private async void SecondaryButton2_Click(object sender, RoutedEventArgs e)
    {
        try
        {
            // The picker is parented to whichever window is in the foreground. If there is none,
            // or the XAML root has no UIElement content, the click does nothing.
            var foregroundWindow = GetForegroundWindow();
            if (foregroundWindow == IntPtr.Zero || XamlRoot?.Content is not UIElement rootVisual)
            {
                return;
            }

            var picker = new FileSavePicker
            {
                SuggestedStartLocation = PickerLocationId.PicturesLibrary,
                SuggestedFileName = $"Screenshot-{DateTime.Now:yyyy-MM-dd-HH-mm-ss}",
            };
            picker.FileTypeChoices.Add("PNG", new List<string> { ".png" });
            InitializeWithWindow.Initialize(picker, foregroundWindow);
            var file = await picker.PickSaveFileAsync();
            // A null file means the picker was dismissed, so nothing is rendered or written.
            if (file is null)
            {
                return;
            }

            // Rendering waits until a file is chosen. The pixel buffer is read as BGRA8 with
            // premultiplied alpha at the rendered pixel size.
            var renderTarget = new RenderTargetBitmap();
            await renderTarget.RenderAsync(rootVisual);
            var pixelBuffer = await renderTarget.GetPixelsAsync();
            using var softwareBitmap = SoftwareBitmap.CreateCopyFromBuffer(
                pixelBuffer,
                BitmapPixelFormat.Bgra8,
                renderTarget.PixelWidth,
                renderTarget.PixelHeight,
                BitmapAlphaMode.Premultiplied);

            using var stream = await file.OpenAsync(FileAccessMode.ReadWrite);
            // Truncating the stream discards bytes left over when overwriting a larger existing
            // file, which would otherwise trail the new PNG.
            stream.Size = 0;
            var encoder = await BitmapEncoder.CreateAsync(BitmapEncoder.PngEncoderId, stream);
            encoder.SetSoftwareBitmap(softwareBitmap);
            await encoder.FlushAsync();
        }
        catch (Exception ex)
        {
            // The message is shown only while the control still has a XamlRoot, because the dialog
            // is attached to it. Without one the exception ends silently.
            if (XamlRoot is not null)
            {
                var dialog = new ContentDialog
                {
                    XamlRoot = XamlRoot,
                    Title = "PNG",
                    Content = ex.Message,
                    CloseButtonText = "OK",
                };
                await dialog.ShowAsync();
            }
        }
    }

    /// <summary>
    /// Returns the handle of the current foreground window, or zero if there is none. The click
    /// handler checks for zero before using it.
    /// </summary>
    [DllImport("user32.dll")]
    private static extern IntPtr GetForegroundWindow();
}
