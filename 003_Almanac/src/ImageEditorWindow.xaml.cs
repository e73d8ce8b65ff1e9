/*
 * Opens a separate window where the user adjusts a crop rectangle over a scaled preview of an
 * image, can rotate or flip the image, and gets the crop back as a JPEG data URI. The static
 * EditAsync entry points build the window with a delegate that supplies the source bytes, activate
 * it, and return a task. That task completes with the data URI, with an empty string when the user
 * removes the image, or with null when the window closes otherwise. Once the surface loads, the
 * bytes are decoded and fitted to the canvas, and a default selection is drawn; pointer handlers
 * then move or resize the selection in canvas coordinates within the displayed image. Apply maps
 * the selection back to pixel bounds and re-encodes at falling quality and size until the text
 * fits the character limit, while the busy and closed flags keep async work from overlapping or
 * touching a closed window.
 */
namespace Almanac;

using System.Runtime.InteropServices.WindowsRuntime;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media.Imaging;
using Windows.Foundation;
using Windows.Storage.Streams;
using System.Threading.Tasks;
using Windows.Graphics.Imaging;

public sealed partial class ImageEditorWindow : Window
{
    #region Variables
    /// <summary>
    /// Cancelled and disposed when the window closes; the load handler's catch filter reads it to
    /// tell a close-time cancellation from a real failure.
    /// </summary>
    private readonly CancellationTokenSource _lifetime = new();
    /// <summary>
    /// Upper bound on the length of the whole data URI, prefix included, that
    /// EncodeCropToLimitAsync may return.
    /// </summary>
    private const int MaxProfilePictureCharacters = 700_000;
    /// <summary>
    /// Produces the original image bytes; awaited only once, when the surface first loads.
    /// </summary>
    private readonly Func<Task<byte[]>> _readImage;
    /// <summary>
    /// Encoded bytes of the image now shown, replaced after each successful load, rotation or flip;
    /// empty until the first load succeeds, which Apply and the transforms check before doing
    /// anything.
    /// </summary>
    private byte[] _sourceBytes = [];
    private readonly bool _openExisting;
    /// <summary>
    /// Oriented pixel size of _sourceBytes, used to fit the preview and to map the selection back
    /// to pixels; zero until a load succeeds, which stops layout.
    /// </summary>
    private uint _pixelWidth, _pixelHeight;
    /// <summary>
    /// _imageRect is where the fitted image sits on PreviewCanvas, and _selection is the crop
    /// rectangle in the same canvas coordinates, kept inside _imageRect by the drag code.
    /// </summary>
    private Rect _imageRect, _selection;
    /// <summary>
    /// Pointer position and selection captured when a drag starts; every move recomputes the
    /// selection from these rather than from the previous move, so offsets do not accumulate.
    /// </summary>
    private Point _dragStart;
    private Rect _dragOriginal;
    /// <summary>
    /// Tag of the element pressed, such as Move or a corner or edge name; null when no drag is in
    /// progress.
    /// </summary>
    private string? _dragMode;
    /// <summary>
    /// _busy blocks new operations while a decode or encode runs; _closed is set by the Closed
    /// handler and checked after awaits so late work leaves the closed window alone.
    /// </summary>
    private bool _busy, _closed;
    /// <summary>
    /// Completed once with the outcome; TrySetResult lets whichever of Apply, Remove or the Closed
    /// handler comes first win, and later attempts do nothing.
    /// </summary>
    private readonly TaskCompletionSource<string?> _result = new();
    private readonly TranslateX.LanguageX _language;
    #endregion
    #region Constructors
    private ImageEditorWindow(Func<Task<byte[]>> readImage, TranslateX.LanguageX language, Microsoft.UI.Xaml.ElementTheme theme, bool openExisting = false)
    {
        _readImage = readImage;
        _openExisting = openExisting;
        _language = language;
        InitializeComponent();
        Surface.RequestedTheme = theme;
        AppWindow.SetIcon(Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico"));
        ExtendsContentIntoTitleBar = true;
        SetTitleBar(TitleBox.DragRegion);
        if (AppWindow.Presenter is Microsoft.UI.Windowing.OverlappedPresenter presenter)
        {
            presenter.SetBorderAndTitleBar(true, false);
            presenter.IsResizable = true;
            presenter.IsMaximizable = true;
        }
        TitleBox.FirstSecondaryButton.Visibility = Microsoft.UI.Xaml.Visibility.Collapsed;
        TitleBox.SecondSecondaryButton.Visibility = Microsoft.UI.Xaml.Visibility.Collapsed;
        TitleBox.ThirdSecondaryButton.Visibility = Microsoft.UI.Xaml.Visibility.Collapsed;
        TitleBox.FullHeightButton.Visibility = Microsoft.UI.Xaml.Visibility.Collapsed;
        TitleBox.UpdateCaptionInset(92);
        // Centers the window in the work area of its display, falling back to the primary display;
        // Math.Max pins it to the area's origin when it is larger than the area. A 1200-wide
        // window on a 1920-wide area starts 360 pixels in.
        AppWindow.ResizeClient(new Windows.Graphics.SizeInt32(1120, 780));
        var area = Microsoft.UI.Windowing.DisplayArea.GetFromWindowId(AppWindow.Id, Microsoft.UI.Windowing.DisplayAreaFallback.Primary).WorkArea;
        AppWindow.Move(new Windows.Graphics.PointInt32(area.X + Math.Max(0, (area.Width - AppWindow.Size.Width) / 2), area.Y + Math.Max(0, (area.Height - AppWindow.Size.Height) / 2)));
        ApplyLanguage();
        // The Closed handler sets _closed before completing with null, so awaiting code sees the
        // flag; a result already set by Apply or Remove is left unchanged.
        Surface.Loaded += ImageEditorWindow_Loaded; Closed += (_, _) => { _closed = true; _result.TrySetResult(null); _lifetime.Cancel(); _lifetime.Dispose(); };
    }
    #endregion

    #region Methods
    /// <summary>
    /// The file is read only after the window loads, through ReadFileAsync and its size limit, so
    /// read errors appear in the window's error bar.
    /// </summary>
    internal static Task<string?> EditAsync(Windows.Storage.StorageFile file, TranslateX.LanguageX language, Microsoft.UI.Xaml.ElementTheme theme)
    {
        var window = new ImageEditorWindow(() => ReadFileAsync(file), language, theme);
        window.Activate();
        return window._result.Task;
    }
    internal static Task<string?> EditAsync(string image, TranslateX.LanguageX language, Microsoft.UI.Xaml.ElementTheme theme)
    {
        var window = new ImageEditorWindow(
            () => Task.FromResult(Convert.FromBase64String(image.StartsWith("data:", StringComparison.OrdinalIgnoreCase) ? image[(image.IndexOf(',') + 1)..] : image)),
            language,
            theme,
            true);
        // Existing images open in free mode, whose default selection covers the whole image; the
        // change event fires here, but ResetSelection returns early because nothing is laid out
        // yet.
        window.CropModeBox.SelectedIndex = 1;
        window.Activate();
        return window._result.Task;
    }
    /// <summary>
    /// Limits the picker to common raster formats and ties it to the owner window handle, as a
    /// desktop-window picker requires; the result is null when the user cancels.
    /// </summary>
    internal static async Task<Windows.Storage.StorageFile?> PickImageAsync(nint owner)
    {
        var picker = new Windows.Storage.Pickers.FileOpenPicker();
        foreach (var type in new[] { ".png", ".jpg", ".jpeg", ".bmp", ".webp" }) picker.FileTypeFilter.Add(type);
        WinRT.Interop.InitializeWithWindow.Initialize(picker, owner);
        return await picker.PickSingleFileAsync();
    }
    private static async Task<byte[]> ReadFileAsync(Windows.Storage.StorageFile file)
    {
        // Rejects files over 20,000,000 bytes first by reported size, before reading, and again by
        // the length of the buffer actually read.
        if ((await file.GetBasicPropertiesAsync()).Size > 20_000_000) throw new InvalidDataException();
        var buffer = await Windows.Storage.FileIO.ReadBufferAsync(file);
        if (buffer.Length > 20_000_000) throw new InvalidDataException();
        var bytes = new byte[(int)buffer.Length];
        using var reader = Windows.Storage.Streams.DataReader.FromBuffer(buffer);
        reader.ReadBytes(bytes);
        return bytes;
    }
    private string EditorText(string key) => ImageEditorStrings.Get(_language, key);
    /// <summary>
    /// ButtonText maps the save key to one fixed phrase and every other key to the other;
    /// CaptionText likewise maps minimize to Minimize and anything else to Close.
    /// </summary>
    private string ButtonText(string key) => KindergartenService.Translate(key == "save" ? "Примени" : "Откажи", _language);
    private string CaptionText(string key) => LocalizationService.Get(_language, key == "minimize" ? "Minimize" : "Close");
    /// <summary>
    /// Unsubscribes first so a later reload of the surface does not read the image again. A
    /// cancellation seen after close ends quietly; any other failure, such as an undecodable image
    /// or an exceeded limit, shows the error bar, and SetBusy(false) is skipped once the window is
    /// closed.
    /// </summary>
    private async void ImageEditorWindow_Loaded(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        Surface.Loaded -= ImageEditorWindow_Loaded;
        SetBusy(true);
        try { await LoadSourceAsync(await _readImage(), true); }
        catch (OperationCanceledException) when (_closed || _lifetime.IsCancellationRequested) { return; }
        catch (Exception) { ShowError(); }
        finally { if (!_closed) SetBusy(false); }
    }
    /// <summary>
    /// Sets all visible text for _language; the Arapski language flips the surface to
    /// right-to-left, and the remove button is shown only when an existing image is being edited.
    /// </summary>
    private void ApplyLanguage()
    {
        Title = TitleBox.Title = "Almanac";
        Surface.FlowDirection = _language == TranslateX.LanguageX.Arapski ? Microsoft.UI.Xaml.FlowDirection.RightToLeft : Microsoft.UI.Xaml.FlowDirection.LeftToRight;
        TitleBox.Subtitle = EditorText("title");
        InstructionText.Text = EditorText("instruction"); CropModeBox.Header = EditorText("cropMode");
        SquareCropItem.Content = EditorText("square"); FreeCropItem.Content = EditorText("free");
        RotateLeftText.Text = EditorText("rotateLeft"); RotateRightText.Text = EditorText("rotateRight"); FlipText.Text = EditorText("flip"); ResetText.Text = EditorText("reset");
        ChooseImageButton.Content = KindergartenService.Translate("Избери слика", _language);
        RemoveImageButton.Content = KindergartenService.Translate("Отстрани слика", _language);
        RemoveImageButton.Visibility = _openExisting ? Microsoft.UI.Xaml.Visibility.Visible : Microsoft.UI.Xaml.Visibility.Collapsed;
        ApplyButton.Content = ButtonText("save");
        CancelButton.Content = ButtonText("cancel");
        SetCaption(MinimizeButton, CaptionText("minimize"));
        SetCaption(CloseButton, CaptionText("close"));
    }
    /// <summary>
    /// Completes with an empty string, distinct from the null of a plain close, then closes; the
    /// Closed handler's null is then ignored.
    /// </summary>
    private void RemoveImage_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        if (_busy || _closed) return;
        _result.TrySetResult(string.Empty);
        Close();
    }
    /// <summary>
    /// Replaces the image without closing. The picker can stay open while the window closes, so
    /// _closed is rechecked after it returns, and a success hides any earlier error bar.
    /// </summary>
    private async void ChooseImage_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        if (_busy || _closed) return;
        SetBusy(true);
        try
        {
            var file = await PickImageAsync(WinRT.Interop.WindowNative.GetWindowHandle(this));
            if (file is null || _closed) return;
            await LoadSourceAsync(await ReadFileAsync(file), true);
            if (!_closed) Status.IsOpen = false;
        }
        catch (Exception) { ShowError(); }
        finally { if (!_closed) SetBusy(false); }
    }
    /// <summary>
    /// Reads one stream twice: BitmapDecoder gives the EXIF-oriented size for the limit check and
    /// layout, and BitmapImage renders the preview. Fields change only after both succeed, so a
    /// failed load leaves the previous image and selection in place.
    /// </summary>
    private async Task LoadSourceAsync(byte[] bytes, bool resetSelection)
    {
        if (_closed) return;
        using var stream = await CreateStreamAsync(bytes);
        var decoder = await BitmapDecoder.CreateAsync(stream);
        var pixelWidth = decoder.OrientedPixelWidth; var pixelHeight = decoder.OrientedPixelHeight;
        // Caps the image at 40,000,000 pixels; the ulong cast keeps the product from wrapping in
        // uint, since 70,000 × 70,000 already exceeds 32 bits.
        if ((ulong)pixelWidth * pixelHeight > 4_000 * 10_000) throw new InvalidDataException();
        // Rewinds because the decoder has already read from the stream, and SetSourceAsync must
        // start at the beginning.
        stream.Seek(0);
        var image = new BitmapImage();
        await image.SetSourceAsync(stream);
        if (_closed) return;
        _sourceBytes = bytes;
        _pixelWidth = pixelWidth; _pixelHeight = pixelHeight;
        EditorImage.Source = image;
        UpdateImageLayout(resetSelection);
    }
    /// <summary>
    /// Any canvas resize discards the current selection and draws the default one for the new
    /// layout.
    /// </summary>
    private void PreviewCanvas_SizeChanged(object sender, Microsoft.UI.Xaml.SizeChangedEventArgs e) => UpdateImageLayout(true);
    /// <summary>
    /// Fits the image into the canvas less a 24-pixel margin per side, keeping aspect ratio, and
    /// centers it; scale is not capped at 1, so small images are enlarged. A 2000×1000 image on an
    /// 848×548 canvas gets scale min(800/2000, 500/1000) = 0.4 and is drawn 800×400 at (24, 74).
    /// </summary>
    private void UpdateImageLayout(bool resetSelection)
    {
        if (_pixelWidth == 0 || _pixelHeight == 0 || PreviewCanvas.ActualWidth <= 0 || PreviewCanvas.ActualHeight <= 0) return;
        var availableWidth = Math.Max(1, PreviewCanvas.ActualWidth - 48);
        var availableHeight = Math.Max(1, PreviewCanvas.ActualHeight - 48);
        var scale = Math.Min(availableWidth / _pixelWidth, availableHeight / _pixelHeight);
        var width = _pixelWidth * scale;
        var height = _pixelHeight * scale;
        _imageRect = new Rect((PreviewCanvas.ActualWidth - width) / 2, (PreviewCanvas.ActualHeight - height) / 2, width, height);
        EditorImage.Width = width; EditorImage.Height = height;
        Microsoft.UI.Xaml.Controls.Canvas.SetLeft(EditorImage, _imageRect.X);
        Microsoft.UI.Xaml.Controls.Canvas.SetTop(EditorImage, _imageRect.Y);
        if (resetSelection || _selection.Width <= 0 || _selection.Height <= 0) ResetSelection(); else UpdateSelectionVisuals();
    }
    /// <summary>
    /// Square mode centers a square whose edge is 82% of the shorter displayed side, so an 800×400
    /// image gets a 328 square. Free mode takes the whole image when editing an existing picture,
    /// otherwise a centered rectangle inset 9% on each side.
    /// </summary>
    private void ResetSelection()
    {
        if (_imageRect.Width <= 0 || _imageRect.Height <= 0) return;
        if (CropModeBox.SelectedIndex == 0)
        {
            var edge = Math.Min(_imageRect.Width, _imageRect.Height) * .82;
            _selection = new Rect(_imageRect.X + (_imageRect.Width - edge) / 2, _imageRect.Y + (_imageRect.Height - edge) / 2, edge, edge);
        }
        else _selection = _openExisting
            ? _imageRect
            : new Rect(_imageRect.X + _imageRect.Width * .09, _imageRect.Y + _imageRect.Height * .09, _imageRect.Width * .82, _imageRect.Height * .82);
        UpdateSelectionVisuals();
    }
    private void PreviewCanvas_PointerPressed(object sender, PointerRoutedEventArgs e)
    {
        // Only elements with a string Tag start a drag, and the tag becomes the mode. The start
        // point is clamped to the image, and the pointer is captured so moves outside the canvas
        // keep arriving.
        if (_busy || e.OriginalSource is not FrameworkElement { Tag: string mode }) return;
        _dragMode = mode; _dragStart = ClampToImage(e.GetCurrentPoint(PreviewCanvas).Position); _dragOriginal = _selection; PreviewCanvas.CapturePointer(e.Pointer); e.Handled = true;
    }
    private void PreviewCanvas_PointerMoved(object sender, PointerRoutedEventArgs e)
    {
        if (_dragMode is null) return;
        var point = ClampToImage(e.GetCurrentPoint(PreviewCanvas).Position);
        var dx = point.X - _dragStart.X; var dy = point.Y - _dragStart.Y;
        // Move shifts the original rectangle by the offset, clamped so it stays wholly inside the
        // image; its size never changes.
        if (_dragMode == "Move") _selection = new Rect(
            Math.Clamp(_dragOriginal.X + dx, _imageRect.X, _imageRect.Right - _dragOriginal.Width),
            Math.Clamp(_dragOriginal.Y + dy, _imageRect.Y, _imageRect.Bottom - _dragOriginal.Height),
            _dragOriginal.Width,
            _dragOriginal.Height);
        else if (CropModeBox.SelectedIndex == 0) ResizeSquare(_dragMode, dx, dy);
        else ResizeFree(_dragMode, dx, dy);
        UpdateSelectionVisuals(); e.Handled = true;
    }
    private void PreviewCanvas_PointerReleased(object sender, PointerRoutedEventArgs e)
    {
        // Clearing the mode makes later moves without a press do nothing.
        if (_dragMode is null) return;
        _dragMode = null; PreviewCanvas.ReleasePointerCapture(e.Pointer); e.Handled = true;
    }
    /// <summary>
    /// Resizes a square from one corner while the opposite corner stays fixed. delta averages the
    /// drag along the corner's diagonal, with positive meaning shrink; size is capped by the room
    /// between the fixed corner and the image edges, with a floor of 48 unless less room exists.
    /// Dragging TopLeft by dx -20 and dy -10 from a 200 square gives delta -15 and size 215 if room
    /// allows. Edge tags fall to the default arm and keep the original rectangle.
    /// </summary>
    private void ResizeSquare(string mode, double dx, double dy)
    {
        var delta = mode switch { "TopLeft" => (dx + dy) / 2, "TopRight" => (-dx + dy) / 2, "BottomRight" => (-dx - dy) / 2, "BottomLeft" => (dx - dy) / 2, _ => 0 };
        var minimumSize = mode switch
        {
            "TopLeft" => Math.Min(_dragOriginal.Right - _imageRect.X, _dragOriginal.Bottom - _imageRect.Y),
            "TopRight" => Math.Min(_imageRect.Right - _dragOriginal.X, _dragOriginal.Bottom - _imageRect.Y),
            "BottomRight" => Math.Min(_imageRect.Right - _dragOriginal.X, _imageRect.Bottom - _dragOriginal.Y),
            "BottomLeft" => Math.Min(_dragOriginal.Right - _imageRect.X, _imageRect.Bottom - _dragOriginal.Y),
            _ => _dragOriginal.Width
        };
        var size = Math.Clamp(_dragOriginal.Width - delta, Math.Min(48, minimumSize), minimumSize);
        _selection = mode switch
        {
            "TopLeft" => new Rect(_dragOriginal.Right - size, _dragOriginal.Bottom - size, size, size),
            "TopRight" => new Rect(_dragOriginal.X, _dragOriginal.Bottom - size, size, size),
            "BottomLeft" => new Rect(_dragOriginal.Right - size, _dragOriginal.Y, size, size),
            "BottomRight" => new Rect(_dragOriginal.X, _dragOriginal.Y, size, size),
            _ => _dragOriginal
        };
    }
    /// <summary>
    /// Each edge named in the mode follows the pointer offset on its own axis, clamped to the image
    /// bounds and to a 40-pixel minimum width and height; corner tags such as TopLeft contain two
    /// edge names and so move two edges.
    /// </summary>
    private void ResizeFree(string mode, double dx, double dy)
    {
        double left = _dragOriginal.X, top = _dragOriginal.Y, right = _dragOriginal.Right, bottom = _dragOriginal.Bottom;
        if (mode.Contains("Left")) left = Math.Clamp(_dragOriginal.X + dx, _imageRect.X, right - 40);
        if (mode.Contains("Right")) right = Math.Clamp(_dragOriginal.Right + dx, left + 40, _imageRect.Right);
        if (mode.Contains("Top")) top = Math.Clamp(_dragOriginal.Y + dy, _imageRect.Y, bottom - 40);
        if (mode.Contains("Bottom")) bottom = Math.Clamp(_dragOriginal.Bottom + dy, top + 40, _imageRect.Bottom);
        _selection = new Rect(left, top, right - left, bottom - top);
    }
    /// <summary>
    /// Keeps drag points within the displayed image, so offsets cannot carry the selection past its
    /// edges.
    /// </summary>
    private Point ClampToImage(Point point) => new(Math.Clamp(point.X, _imageRect.X, _imageRect.Right), Math.Clamp(point.Y, _imageRect.Y, _imageRect.Bottom));
    /// <summary>
    /// The move surface and outline take the selection; four shade bands cover the image outside
    /// it, top and bottom at full width and the sides only at the selection's height, with Math.Max
    /// keeping sizes from going negative. Edge handles are hidden in square mode, where only
    /// corners resize.
    /// </summary>
    private void UpdateSelectionVisuals()
    {
        SetRect(CropMoveSurface, _selection); SetRect(CropRectangle, _selection);
        SetRect(ShadeTop, new Rect(_imageRect.X, _imageRect.Y, _imageRect.Width, Math.Max(0, _selection.Y - _imageRect.Y)));
        SetRect(ShadeBottom, new Rect(_imageRect.X, _selection.Bottom, _imageRect.Width, Math.Max(0, _imageRect.Bottom - _selection.Bottom)));
        SetRect(ShadeLeft, new Rect(_imageRect.X, _selection.Y, Math.Max(0, _selection.X - _imageRect.X), _selection.Height));
        SetRect(ShadeRight, new Rect(_selection.Right, _selection.Y, Math.Max(0, _imageRect.Right - _selection.Right), _selection.Height));
        PositionHandle(HandleTopLeft, _selection.X, _selection.Y, -1, -1);
        PositionHandle(HandleTop, _selection.X + _selection.Width / 2, _selection.Y, 0, -1);
        PositionHandle(HandleTopRight, _selection.Right, _selection.Y, 1, -1);
        PositionHandle(HandleRight, _selection.Right, _selection.Y + _selection.Height / 2, 1, 0);
        PositionHandle(HandleBottomRight, _selection.Right, _selection.Bottom, 1, 1);
        PositionHandle(HandleBottom, _selection.X + _selection.Width / 2, _selection.Bottom, 0, 1);
        PositionHandle(HandleBottomLeft, _selection.X, _selection.Bottom, -1, 1);
        PositionHandle(HandleLeft, _selection.X, _selection.Y + _selection.Height / 2, -1, 0);
        var square = CropModeBox.SelectedIndex == 0;
        HandleTop.Visibility = HandleRight.Visibility = HandleBottom.Visibility = HandleLeft.Visibility = square ? Microsoft.UI.Xaml.Visibility.Collapsed : Microsoft.UI.Xaml.Visibility.Visible;
    }
    /// <summary>
    /// Places a 12-pixel handle just outside its anchor with a 3-pixel gap: -1 puts it before the
    /// anchor, 1 after, and 0 centers it. A selection at (100, 50) puts the top-left handle at (85,
    /// 35).
    /// </summary>
    private static void PositionHandle(FrameworkElement handle, double anchorX, double anchorY, int horizontal, int vertical)
    {
        const double size = 12, gap = 3;
        var left = horizontal < 0 ? anchorX - size - gap : horizontal > 0 ? anchorX + gap : anchorX - size / 2;
        var top = vertical < 0 ? anchorY - size - gap : vertical > 0 ? anchorY + gap : anchorY - size / 2;
        Microsoft.UI.Xaml.Controls.Canvas.SetLeft(handle, left);
        Microsoft.UI.Xaml.Controls.Canvas.SetTop(handle, top);
    }
    private static void SetRect(FrameworkElement element, Rect rect)
    {
        element.Width = rect.Width; element.Height = rect.Height;
        Microsoft.UI.Xaml.Controls.Canvas.SetLeft(element, rect.X);
        Microsoft.UI.Xaml.Controls.Canvas.SetTop(element, rect.Y);
    }
    /// <summary>
    /// Switching mode replaces the selection with that mode's default; the null check skips events
    /// raised before PreviewCanvas exists.
    /// </summary>
    private void CropMode_Changed(object sender, SelectionChangedEventArgs e) { if (PreviewCanvas is not null) ResetSelection(); }
    /// <summary>
    /// Each rotation or flip rewrites _sourceBytes as a new JPEG, so the next transform works on
    /// the previous result.
    /// </summary>
    private async void RotateLeft_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e) => await TransformSourceAsync(BitmapRotation.Clockwise270Degrees, BitmapFlip.None);
    private async void RotateRight_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e) => await TransformSourceAsync(BitmapRotation.Clockwise90Degrees, BitmapFlip.None);
    private async void Flip_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e) => await TransformSourceAsync(BitmapRotation.None, BitmapFlip.Horizontal);
    /// <summary>
    /// The selection is reset because the old rectangle no longer matches the new orientation; a
    /// failure keeps the previous image.
    /// </summary>
    private async Task TransformSourceAsync(BitmapRotation rotation, BitmapFlip flip)
    {
        if (_busy || _sourceBytes.Length == 0) return;
        SetBusy(true);
        try
        {
            await LoadSourceAsync(await TransformWholeImageAsync(_sourceBytes, rotation, flip), true);
            if (!_closed) Status.IsOpen = false;
        }
        catch (Exception) { ShowError(); }
        finally { if (!_closed) SetBusy(false); }
    }
    private void Reset_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e) => ResetSelection();
    /// <summary>
    /// Completes the result before closing, so the Closed handler's null is ignored; if the window
    /// closed during encoding, the null already set stays.
    /// </summary>
    private async void Apply_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
    {
        if (_busy || _sourceBytes.Length == 0 || _selection.Width <= 0) return;
        SetBusy(true);
        try
        {
            var bounds = SelectionToPixelBounds();
            var encoded = await EncodeCropToLimitAsync(_sourceBytes, bounds);
            if (_closed) return;
            _result.TrySetResult(encoded);
            Close();
        }
        catch (Exception) { ShowError(); }
        finally { if (!_closed) SetBusy(false); }
    }
    /// <summary>
    /// Converts canvas coordinates to source pixels by the ratio of pixel size to displayed size,
    /// rounding and clamping so bounds stay inside the image and are at least one pixel. With an
    /// 800-wide image rect over 2000 pixels, a selection 100 in and 328 wide maps to X 250 and
    /// width 820.
    /// </summary>
    private BitmapBounds SelectionToPixelBounds()
    {
        var x = (uint)Math.Clamp(Math.Round((_selection.X - _imageRect.X) / _imageRect.Width * _pixelWidth), 0, _pixelWidth - 1);
        var y = (uint)Math.Clamp(Math.Round((_selection.Y - _imageRect.Y) / _imageRect.Height * _pixelHeight), 0, _pixelHeight - 1);
        var width = (uint)Math.Clamp(Math.Round(_selection.Width / _imageRect.Width * _pixelWidth), 1, _pixelWidth - x);
        var height = (uint)Math.Clamp(Math.Round(_selection.Height / _imageRect.Height * _pixelHeight), 1, _pixelHeight - y);
        return new BitmapBounds { X = x, Y = y, Width = width, Height = height };
    }
    /// <summary>
    /// Decodes the crop once into BGRA pixels, then tries JPEG qualities from 0.92 down to 0.40 at
    /// the current output size. The first size caps the longer side at 1,600 pixels; if no quality
    /// fits, both sides shrink to 82% and the ladder repeats, so a 2400×1200 crop tries 1600×800,
    /// then 1312×656. It gives up once a side is 32 or less.
    /// </summary>
    private static async Task<string> EncodeCropToLimitAsync(byte[] sourceBytes, BitmapBounds bounds)
    {
        using var source = await CreateStreamAsync(sourceBytes);
        var decoder = await BitmapDecoder.CreateAsync(source);
        var downscale = Math.Min(1.0, 1_600d / Math.Max(bounds.Width, bounds.Height));
        var outputWidth = Math.Max(1u, (uint)Math.Round(bounds.Width * downscale));
        var outputHeight = Math.Max(1u, (uint)Math.Round(bounds.Height * downscale));
        var pixelData = await decoder.GetPixelDataAsync(
            BitmapPixelFormat.Bgra8,
            BitmapAlphaMode.Premultiplied,
            new BitmapTransform { Bounds = bounds },
            ExifOrientationMode.RespectExifOrientation,
            ColorManagementMode.ColorManageToSRgb);
        var pixels = pixelData.DetachPixelData();
        float[] qualities = [.92f, .86f, .80f, .72f, .64f, .56f, .48f, .40f];
        do
        {
            foreach (var quality in qualities)
            {
                // The first call makes the shared pixel array opaque in place, so later calls find
                // nothing left to composite.
                var encoded = await EncodePixelsAsync(pixels, bounds.Width, bounds.Height, outputWidth, outputHeight, decoder.DpiX, decoder.DpiY, quality);
                var result = $"data:image/jpeg;base64,{Convert.ToBase64String(encoded)}";
                if (result.Length <= MaxProfilePictureCharacters) return result;
            }
            if (outputWidth <= 32 || outputHeight <= 32) break;
            outputWidth = Math.Max(1u, (uint)Math.Round(outputWidth * .82));
            outputHeight = Math.Max(1u, (uint)Math.Round(outputHeight * .82));
        }
        while (true);
        throw new InvalidOperationException("The crop cannot be reduced to the profile-picture limit.");
    }
    /// <summary>
    /// Rotates or flips the full image and re-encodes it as JPEG at 0.94 quality, which also bakes
    /// in EXIF orientation and replaces transparency with white. The oriented size is the
    /// pre-rotation size, so quarter turns swap width and height to match the buffer.
    /// </summary>
    private static async Task<byte[]> TransformWholeImageAsync(byte[] sourceBytes, BitmapRotation rotation, BitmapFlip flip)
    {
        using var source = await CreateStreamAsync(sourceBytes);
        var decoder = await BitmapDecoder.CreateAsync(source);
        var transform = new BitmapTransform { Rotation = rotation, Flip = flip, InterpolationMode = BitmapInterpolationMode.Fant };
        var pixelData = await decoder.GetPixelDataAsync(
            BitmapPixelFormat.Bgra8,
            BitmapAlphaMode.Premultiplied,
            transform,
            ExifOrientationMode.RespectExifOrientation,
            ColorManagementMode.ColorManageToSRgb);
        var width = decoder.OrientedPixelWidth;
        var height = decoder.OrientedPixelHeight;
        if (rotation is BitmapRotation.Clockwise90Degrees or BitmapRotation.Clockwise270Degrees)
            (width, height) = (height, width);
        return await EncodePixelsAsync(pixelData.DetachPixelData(), width, height, width, height, decoder.DpiX, decoder.DpiY, .94f);
    }
    /// <summary>
    /// Encodes a premultiplied BGRA buffer as JPEG in memory, scaling from source to output size
    /// with Fant interpolation. The buffer is changed in place, and since premultiplied channels
    /// never exceed alpha, adding 255 minus alpha stays within a byte.
    /// </summary>
    private static async Task<byte[]> EncodePixelsAsync(byte[] pixels, uint sourceWidth, uint sourceHeight, uint outputWidth, uint outputHeight, double dpiX, double dpiY, float quality)
    {
        using var output = new InMemoryRandomAccessStream();
        var properties = new BitmapPropertySet { { "ImageQuality", new BitmapTypedValue(quality, PropertyType.Single) } };
        var encoder = await BitmapEncoder.CreateAsync(BitmapEncoder.JpegEncoderId, output, properties);
        // JPEG has no alpha, so premultiplied pixels are composited onto white before encoding.
        for (var i = 0; i + 3 < pixels.Length; i += 4) { var gap = (byte)(255 - pixels[i + 3]); pixels[i] += gap; pixels[i + 1] += gap; pixels[i + 2] += gap; pixels[i + 3] = 255; }
        encoder.SetPixelData(BitmapPixelFormat.Bgra8, BitmapAlphaMode.Premultiplied, sourceWidth, sourceHeight, dpiX, dpiY, pixels);
        encoder.BitmapTransform.ScaledWidth = outputWidth;
        encoder.BitmapTransform.ScaledHeight = outputHeight;
        encoder.BitmapTransform.InterpolationMode = BitmapInterpolationMode.Fant;
        await encoder.FlushAsync();
        return await ReadStreamAsync(output);
    }
    /// <summary>
    /// DetachStream keeps the stream open when the writer is disposed; the caller owns and disposes
    /// the returned, rewound stream.
    /// </summary>
    private static async Task<InMemoryRandomAccessStream> CreateStreamAsync(byte[] bytes)
    {
        var stream = new InMemoryRandomAccessStream();
        using var writer = new DataWriter(stream);
        writer.WriteBytes(bytes);
        await writer.StoreAsync();
        writer.DetachStream();
        stream.Seek(0);
        return stream;
    }
    /// <summary>
    /// Reads the whole stream from its start; the checked cast throws rather than wrapping for
    /// streams larger than int.MaxValue bytes.
    /// </summary>
    private static async Task<byte[]> ReadStreamAsync(IRandomAccessStream stream)
    {
        var bytes = new byte[checked((int)stream.Size)];
        using var reader = new DataReader(stream.GetInputStreamAt(0));
        await reader.LoadAsync((uint)bytes.Length);
        reader.ReadBytes(bytes);
        return bytes;
    }
    /// <summary>
    /// The overlay text is set on every call; only IsActive follows the flag.
    /// </summary>
    private void SetBusy(bool busy) { _busy = busy; LoadingOverlay.SetStatus(EditorText("processing"), null); LoadingOverlay.IsActive = busy; }
    /// <summary>
    /// Shows one generic message; the bar stays open until a later successful choose or transform
    /// hides it.
    /// </summary>
    private void ShowError()
    {
        if (_closed) return;
        Status.Message = EditorText("error");
        Status.IsOpen = true;
    }
    private static void SetCaption(Button button, string text)
    {
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, text);
        Microsoft.UI.Xaml.Controls.ToolTipService.SetToolTip(button, text);
    }
    private void Minimize_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e) => (AppWindow.Presenter as Microsoft.UI.Windowing.OverlappedPresenter)?.Minimize();
    private void Close_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e) => Close();
    #endregion
}
