' Draws a small rectangular flag for one LanguageX value directly in OnRender, with no child
' elements or templates. OnRender lays down a white rounded background, picks a painter with a
' Select on FlagLanguage, and then strokes a thin outline over the result. Each painter is a
' shared helper that takes the drawing context and the element's full rectangle. Every shape is
' sized as a fraction of the current width or height, so the flag scales with the element. Colors
' arrive as hex strings and ColorBrush turns them into brushes on each draw.
Imports System.Windows
Imports System.Windows.Media

Public Class LanguageFlag
    Inherits FrameworkElement

    ''' <summary>
    ''' AffectsRender makes any change to FlagLanguage invalidate the visual, so OnRender runs again
    ''' and the new flag appears without a manual InvalidateVisual call; the default value is
    ''' Makedonski.
    ''' </summary>
    Public Shared ReadOnly FlagLanguageProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(FlagLanguage),
            GetType(LanguageX),
            GetType(LanguageFlag),
            New FrameworkPropertyMetadata(
                LanguageX.Makedonski,
                FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property FlagLanguage As LanguageX
        Get
            Return CType(GetValue(FlagLanguageProperty), LanguageX)
        End Get
        Set(value As LanguageX)
            SetValue(FlagLanguageProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' Drawing uses the arranged size, not the fixed desired size from MeasureOverride, so a
        ' stretched element draws a larger flag.
        Dim bounds As New Rect(0, 0, ActualWidth, ActualHeight)
        ' A collapsed or not yet arranged element has zero size; returning here avoids building
        ' brushes, pens and text for an empty area.
        If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return

        drawingContext.DrawRoundedRectangle(Brushes.White, Nothing, bounds, 2, 2)

        Select Case FlagLanguage
            Case LanguageX.Makedonski
                DrawMacedonianFlag(drawingContext, bounds)
            Case LanguageX.Albanski
                DrawAlbanianFlag(drawingContext, bounds)
            Case LanguageX.Turski
                DrawTurkishFlag(drawingContext, bounds)
            Case LanguageX.Angliski
                DrawBritishFlag(drawingContext, bounds)
            Case LanguageX.Germanski
                DrawHorizontal(drawingContext, bounds, "#000000", "#DD0000", "#FFCE00")
            Case LanguageX.Italijanski
                DrawVertical(drawingContext, bounds, "#009246", "#FFFFFF", "#CE2B37")
            Case LanguageX.Francuski
                DrawVertical(drawingContext, bounds, "#0055A4", "#FFFFFF", "#EF4135")
            Case LanguageX.Ruski
                DrawHorizontal(drawingContext, bounds, "#FFFFFF", "#0039A6", "#D52B1E")
            Case LanguageX.Spanski
                DrawSpanishFlag(drawingContext, bounds)
            Case LanguageX.Srpski
                DrawHorizontal(drawingContext, bounds, "#C6363C", "#0C4076", "#FFFFFF")
            Case LanguageX.Grcki
                DrawGreekFlag(drawingContext, bounds)
            Case LanguageX.Kineski
                DrawChineseFlag(drawingContext, bounds)
            Case LanguageX.Arapski
                DrawArabicFlag(drawingContext, bounds)
            Case LanguageX.Romanski
                DrawVertical(drawingContext, bounds, "#002B7F", "#FCD116", "#CE1126")
            ' Any LanguageX value not listed above gets a generic three-band pattern, so the tile
            ' is never left plain white.
            Case Else
                DrawHorizontal(drawingContext, bounds, "#2F5C76", "#8FD4F0", "#F4F7FA")
        End Select

        ' The outline is drawn last so the flag shapes cannot cover it; the Nothing brush means
        ' the rectangle is only stroked, not filled.
        drawingContext.DrawRoundedRectangle(Nothing, New Pen(ColorBrush("#D7E4EC"), 0.8), bounds, 2, 2)
    End Sub

    ''' <summary>
    ''' Always asks for 24 by 16, whatever space is offered; a parent can still arrange it to
    ''' another size, and OnRender then fills that size.
    ''' </summary>
    Protected Overrides Function MeasureOverride(availableSize As Size) As Size
        Return New Size(24, 16)
    End Function

    ''' <summary>
    ''' Splits the height into three equal bands. The last band takes whatever height is left after
    ''' the first two, so floating-point rounding cannot leave a gap at the bottom; at a height of
    ''' 16 each band is about 5.33, and the third is 16 minus 10.67.
    ''' </summary>
    Private Shared Sub DrawHorizontal(dc As DrawingContext, bounds As Rect, top As String, middle As String, bottom As String)
        Dim partHeight = bounds.Height / 3
        dc.DrawRectangle(ColorBrush(top), Nothing, New Rect(bounds.X, bounds.Y, bounds.Width, partHeight))
        dc.DrawRectangle(ColorBrush(middle), Nothing, New Rect(bounds.X, bounds.Y + partHeight, bounds.Width, partHeight))
        dc.DrawRectangle(ColorBrush(bottom), Nothing, New Rect(bounds.X, bounds.Y + 2 * partHeight, bounds.Width, bounds.Height - 2 * partHeight))
    End Sub

    ''' <summary>
    ''' Same scheme as DrawHorizontal turned sideways: three equal columns, with the last one sized
    ''' from the remaining width so the right edge is always reached.
    ''' </summary>
    Private Shared Sub DrawVertical(dc As DrawingContext, bounds As Rect, left As String, middle As String, right As String)
        Dim partWidth = bounds.Width / 3
        dc.DrawRectangle(ColorBrush(left), Nothing, New Rect(bounds.X, bounds.Y, partWidth, bounds.Height))
        dc.DrawRectangle(ColorBrush(middle), Nothing, New Rect(bounds.X + partWidth, bounds.Y, partWidth, bounds.Height))
        dc.DrawRectangle(ColorBrush(right), Nothing, New Rect(bounds.X + 2 * partWidth, bounds.Y, bounds.Width - 2 * partWidth, bounds.Height))
    End Sub

    ''' <summary>
    ''' Fills the tile red, draws eight gold rays from the center to the four corners and the four
    ''' edge midpoints, then covers the point where they meet with a gold disc.
    ''' </summary>
    Private Shared Sub DrawMacedonianFlag(dc As DrawingContext, bounds As Rect)
        dc.DrawRectangle(ColorBrush("#D20000"), Nothing, bounds)

        Dim center = New Point(bounds.X + bounds.Width / 2, bounds.Y + bounds.Height / 2)
        Dim gold = ColorBrush("#FFE600")
        Dim rayEnds As Point() = {
            New Point(bounds.Left, bounds.Top),
            New Point(bounds.Right, bounds.Top),
            New Point(bounds.Right, bounds.Bottom),
            New Point(bounds.Left, bounds.Bottom),
            New Point(bounds.Left, center.Y),
            New Point(bounds.Right, center.Y),
            New Point(center.X, bounds.Top),
            New Point(center.X, bounds.Bottom)
        }

        For Each rayEnd In rayEnds
            ' Ray width is 12 percent of the height but never below 1.4, so rays stay visible on
            ' tiny tiles; at a height of 16 the pen is 1.92 wide. A new Pen is built for each ray.
            dc.DrawLine(New Pen(gold, Math.Max(1.4, bounds.Height * 0.12)), center, rayEnd)
        Next

        ' The disc radius is 18 percent of the height, 2.88 at a height of 16, which covers the
        ' ray ends where they meet in the middle.
        dc.DrawEllipse(gold, Nothing, center, bounds.Height * 0.18, bounds.Height * 0.18)
    End Sub

    Private Shared Sub DrawAlbanianFlag(dc As DrawingContext, bounds As Rect)
        dc.DrawRectangle(ColorBrush("#E41E20"), Nothing, bounds)
        ' The glyph is centered in the whole tile and sized at 70 percent of the height.
        DrawCenteredText(dc, bounds, "★", "#111111", bounds.Height * 0.7)
    End Sub

    Private Shared Sub DrawTurkishFlag(dc As DrawingContext, bounds As Rect)
        dc.DrawRectangle(ColorBrush("#E30A17"), Nothing, bounds)
        ' The crescent comes from drawing a white disc and then a smaller disc in the field color
        ' shifted to the right; the part left white is the crescent. At 24 by 16, the white disc
        ' is at x 10.08 with radius 4.48, and the cutout is at x 11.76 with radius 3.52.
        Dim moonCenter = New Point(bounds.X + bounds.Width * 0.42, bounds.Y + bounds.Height * 0.5)
        dc.DrawEllipse(Brushes.White, Nothing, moonCenter, bounds.Height * 0.28, bounds.Height * 0.28)
        dc.DrawEllipse(ColorBrush("#E30A17"), Nothing, New Point(moonCenter.X + bounds.Width * 0.07, moonCenter.Y), bounds.Height * 0.22, bounds.Height * 0.22)
        ' The star is centered in a box that starts at 48 percent of the width, just right of the
        ' crescent's opening.
        DrawCenteredText(dc, New Rect(bounds.X + bounds.Width * 0.48, bounds.Y + bounds.Height * 0.24, bounds.Width * 0.3, bounds.Height * 0.52), "★", "#FFFFFF", bounds.Height * 0.32)
    End Sub

    ''' <summary>
    ''' Layers are painted back to front, and each later layer covers part of the one before: the
    ''' blue field, wide white diagonals, narrower red diagonals on top of them, then the white
    ''' upright cross and the red cross inside it.
    ''' </summary>
    Private Shared Sub DrawBritishFlag(dc As DrawingContext, bounds As Rect)
        dc.DrawRectangle(ColorBrush("#012169"), Nothing, bounds)
        Dim whitePen = New Pen(Brushes.White, bounds.Height * 0.24)
        Dim redPen = New Pen(ColorBrush("#C8102E"), bounds.Height * 0.12)
        dc.DrawLine(whitePen, bounds.TopLeft, bounds.BottomRight)
        dc.DrawLine(whitePen, bounds.BottomLeft, bounds.TopRight)
        dc.DrawLine(redPen, bounds.TopLeft, bounds.BottomRight)
        dc.DrawLine(redPen, bounds.BottomLeft, bounds.TopRight)
        ' The white bands are 24 percent tall and 22 percent wide, starting at 38 and 39 percent;
        ' the red bands drawn next are narrower and sit inside them, leaving a white rim on each
        ' side.
        dc.DrawRectangle(Brushes.White, Nothing, New Rect(bounds.X, bounds.Y + bounds.Height * 0.38, bounds.Width, bounds.Height * 0.24))
        dc.DrawRectangle(Brushes.White, Nothing, New Rect(bounds.X + bounds.Width * 0.39, bounds.Y, bounds.Width * 0.22, bounds.Height))
        dc.DrawRectangle(ColorBrush("#C8102E"), Nothing, New Rect(bounds.X, bounds.Y + bounds.Height * 0.43, bounds.Width, bounds.Height * 0.14))
        dc.DrawRectangle(ColorBrush("#C8102E"), Nothing, New Rect(bounds.X + bounds.Width * 0.44, bounds.Y, bounds.Width * 0.12, bounds.Height))
    End Sub

    Private Shared Sub DrawSpanishFlag(dc As DrawingContext, bounds As Rect)
        ' Three bands of 25, 50 and 25 percent of the height, unlike the equal thirds of
        ' DrawHorizontal.
        dc.DrawRectangle(ColorBrush("#AA151B"), Nothing, New Rect(bounds.X, bounds.Y, bounds.Width, bounds.Height * 0.25))
        dc.DrawRectangle(ColorBrush("#F1BF00"), Nothing, New Rect(bounds.X, bounds.Y + bounds.Height * 0.25, bounds.Width, bounds.Height * 0.5))
        dc.DrawRectangle(ColorBrush("#AA151B"), Nothing, New Rect(bounds.X, bounds.Y + bounds.Height * 0.75, bounds.Width, bounds.Height * 0.25))
    End Sub

    Private Shared Sub DrawGreekFlag(dc As DrawingContext, bounds As Rect)
        Dim blue = ColorBrush("#0D5EAF")
        ' Nine equal stripes. Even indexes are blue, so stripes 0, 2, 4, 6 and 8 are blue, and
        ' both the top and bottom stripes are blue.
        For i = 0 To 8
            Dim brush = If(i Mod 2 = 0, blue, Brushes.White)
            dc.DrawRectangle(brush, Nothing, New Rect(bounds.X, bounds.Y + bounds.Height * i / 9, bounds.Width, bounds.Height / 9))
        Next

        ' The canton is a square whose side is 5/9 of the height, so it covers exactly the top
        ' five stripes; both sides are derived from the height, so it stays square at any width.
        Dim canton = New Rect(bounds.X, bounds.Y, bounds.Height * 5 / 9, bounds.Height * 5 / 9)
        dc.DrawRectangle(blue, Nothing, canton)
        ' The white cross bars are 20 percent of the canton wide and start at 40 percent, which
        ' centers them in the canton.
        dc.DrawRectangle(Brushes.White, Nothing, New Rect(canton.X, canton.Y + canton.Height * 0.4, canton.Width, canton.Height * 0.2))
        dc.DrawRectangle(Brushes.White, Nothing, New Rect(canton.X + canton.Width * 0.4, canton.Y, canton.Width * 0.2, canton.Height))
    End Sub

    Private Shared Sub DrawChineseFlag(dc As DrawingContext, bounds As Rect)
        dc.DrawRectangle(ColorBrush("#DE2910"), Nothing, bounds)
        ' One large star is drawn in the upper-left box, followed by four small stars at 13
        ' percent of the height, each centered in its own box to the right and stepping down the
        ' tile.
        DrawCenteredText(dc, New Rect(bounds.X + bounds.Width * 0.04, bounds.Y + bounds.Height * 0.08, bounds.Width * 0.38, bounds.Height * 0.5), "★", "#FFDE00", bounds.Height * 0.42)
        DrawCenteredText(dc, New Rect(bounds.X + bounds.Width * 0.38, bounds.Y + bounds.Height * 0.08, bounds.Width * 0.18, bounds.Height * 0.2), "★", "#FFDE00", bounds.Height * 0.13)
        DrawCenteredText(dc, New Rect(bounds.X + bounds.Width * 0.46, bounds.Y + bounds.Height * 0.28, bounds.Width * 0.18, bounds.Height * 0.2), "★", "#FFDE00", bounds.Height * 0.13)
        DrawCenteredText(dc, New Rect(bounds.X + bounds.Width * 0.46, bounds.Y + bounds.Height * 0.5, bounds.Width * 0.18, bounds.Height * 0.2), "★", "#FFDE00", bounds.Height * 0.13)
        DrawCenteredText(dc, New Rect(bounds.X + bounds.Width * 0.38, bounds.Y + bounds.Height * 0.68, bounds.Width * 0.18, bounds.Height * 0.2), "★", "#FFDE00", bounds.Height * 0.13)
    End Sub

    Private Shared Sub DrawArabicFlag(dc As DrawingContext, bounds As Rect)
        dc.DrawRectangle(ColorBrush("#006C35"), Nothing, bounds)
        ' The glyph is drawn at 68 percent of the height, centered on the whole field.
        DrawCenteredText(dc, bounds, "ع", "#FFFFFF", bounds.Height * 0.68)
    End Sub

    ''' <summary>
    ''' Centers a string inside a box by measuring its formatted width and height before choosing
    ''' where to draw it.
    ''' </summary>
    Private Shared Sub DrawCenteredText(dc As DrawingContext, bounds As Rect, text As String, color As String, size As Double)
        ' PixelsPerDip is read from the application's main window, and the Segoe UI Symbol
        ' typeface is used for every glyph drawn here.
        Dim formattedText = New FormattedText(
            text,
            Globalization.CultureInfo.InvariantCulture,
            FlowDirection.LeftToRight,
            New Typeface("Segoe UI Symbol"),
            size,
            ColorBrush(color),
            VisualTreeHelper.GetDpi(Application.Current.MainWindow).PixelsPerDip)
        ' DrawText places the top-left corner of the text's layout box, so adding half the
        ' leftover space on each axis centers that box; the centering follows the layout box
        ' rather than the glyph's ink.
        dc.DrawText(formattedText, New Point(bounds.X + (bounds.Width - formattedText.Width) / 2,
                                             bounds.Y + (bounds.Height - formattedText.Height) / 2))
    End Sub

    ''' <summary>
    ''' Parses a hex string such as #D20000 into a Color and wraps it in a new brush; nothing is
    ''' cached, so each call allocates a new brush.
    ''' </summary>
    Private Shared Function ColorBrush(hex As String) As Media.SolidColorBrush
        Return New Media.SolidColorBrush(CType(Media.ColorConverter.ConvertFromString(hex), Media.Color))
    End Function

End Class
