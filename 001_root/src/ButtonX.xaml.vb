' Draws a WPF button whose outline is a rounded trapezoid that tilts toward the mouse pointer,
' with its caption and optional marker turned into outline geometry and warped into the same
' trapezoid. Public dependency properties feed RefreshButtonGeometry or ApplyVariant. Four private
' animatable factors (tilt, side skew, hover inset, pan) each re-run RenderButtonShape when they
' change, and that method publishes ButtonShapeGeometry, ButtonTextGeometry and
' ButtonMarkerGeometry. Mouse handlers on HitArea drive the factors: entering starts a short
' timer-eased entry, moving snaps them to the pointer, and leaving animates everything back to
' zero. HoverFrame's transforms and ShadowBorder's drop shadow add scale, press and glow feedback,
' while Click comes either from InnerButton's own click or from a completed left press on HitArea
' outside InnerButton.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' HitArea, InnerButton, HoverFrame and ShadowBorder are named elements from the markup loaded by
''' InitializeComponent, and every handler below assumes they exist.
''' </summary>
Public Class ButtonX
    ''' <summary>
    ''' ConfigureHoverAnimation combines these into HoverFrame's TransformGroup in the order scale,
    ''' skew, rotate, translate; the handlers below only ever drive skew and rotation to zero.
    ''' </summary>
    Private _hoverScale As ScaleTransform
    Private _hoverSkew As SkewTransform
    Private _hoverRotate As RotateTransform
    Private _hoverTranslate As TranslateTransform
    ''' <summary>
    ''' Glow on ShadowBorder. SetColors tints it with the variant's border colour, and hover
    ''' animates its blur and opacity up from zero.
    ''' </summary>
    Private _hoverShadow As DropShadowEffect
    ''' <summary>
    ''' Border brush of the current variant, kept aside so the stroke shows only while hovered:
    ''' SetColors clears ShadowBorder.Stroke and HitArea_MouseEnter puts this brush back.
    ''' </summary>
    Private _shadowBorderBrush As Brush
    ''' <summary>
    ''' UTC deadline of the 90 ms entry phase, during which the timer eases the shape instead of
    ''' MouseMove snapping it. Date.MinValue means no phase is active, because every current time
    ''' compares as later.
    ''' </summary>
    Private _hoverEntryAnimationUntil As Date = Date.MinValue
    ''' <summary>
    ''' Render-priority timer that steps the shape toward the pointer during the entry phase and
    ''' stops itself once the phase ends or the pointer leaves.
    ''' </summary>
    Private _shapeEntryTimer As DispatcherTimer
    ''' <summary>
    ''' Set by a left press on HitArea and cleared on release or leave, so a Click from HitArea
    ''' needs both the press and the release inside it.
    ''' </summary>
    Private _hitAreaLeftPressed As Boolean

    ''' <summary>
    ''' Plain CLR event, not a registered routed event: RaiseEvent calls subscribers directly, and
    ''' the arguments carry Button.ClickEvent only as a label.
    ''' </summary>
    Public Shadows Event Click As RoutedEventHandler

    ''' <summary>
    ''' Caption text. Any change rebuilds all geometries through RefreshButtonGeometry; null or
    ''' whitespace produces no text geometry.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register(
            "Text",
            GetType(String),
            GetType(ButtonX),
            New PropertyMetadata(String.Empty, AddressOf OnContentGeometryChanged))

    ''' <summary>
    ''' Selects the colour set applied by ApplyVariant; any value other than Negative and MainButton
    ''' gets the Normal colours.
    ''' </summary>
    Public Shared ReadOnly VisualStyleProperty As DependencyProperty =
        DependencyProperty.Register(
            "VisualStyle",
            GetType(ButtonXVariant),
            GetType(ButtonX),
            New PropertyMetadata(ButtonXVariant.Normal, AddressOf OnVariantChanged))

    ''' <summary>
    ''' Height used for the shape only while HitArea reports an ActualHeight of zero, before layout.
    ''' </summary>
    Public Shared ReadOnly ControlHeightProperty As DependencyProperty =
        DependencyProperty.Register(
            "ControlHeight",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(38.0, AddressOf OnContentGeometryChanged))

    ''' <summary>
    ''' Width used for the shape only while HitArea reports an ActualWidth of zero, before layout.
    ''' </summary>
    Public Shared ReadOnly MinButtonWidthProperty As DependencyProperty =
        DependencyProperty.Register(
            "MinButtonWidth",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(132.0, AddressOf OnContentGeometryChanged))

    ''' <summary>
    ''' Any change triggers a geometry rebuild, but the shape code reads HitArea's measured size
    ''' rather than this value.
    ''' </summary>
    Public Shared ReadOnly ButtonPaddingProperty As DependencyProperty =
        DependencyProperty.Register(
            "ButtonPadding",
            GetType(Thickness),
            GetType(ButtonX),
            New PropertyMetadata(New Thickness(18, 0, 18, 0), AddressOf OnContentGeometryChanged))

    ''' <summary>
    ''' Radii for the four trapezoid corners, applied TopLeft, TopRight, BottomRight, BottomLeft.
    ''' Each is limited to half the shorter adjacent edge when drawn.
    ''' </summary>
    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty =
        DependencyProperty.Register(
            "CornerRadius",
            GetType(CornerRadius),
            GetType(ButtonX),
            New PropertyMetadata(New CornerRadius(8), AddressOf OnCornerRadiusChanged))

    ''' <summary>
    ''' Stored only; the shown handlers read InnerButton.IsEnabled rather than this value.
    ''' </summary>
    Public Shared ReadOnly IsButtonEnabledProperty As DependencyProperty =
        DependencyProperty.Register(
            "IsButtonEnabled",
            GetType(Boolean),
            GetType(ButtonX),
            New PropertyMetadata(True))

    ''' <summary>
    ''' Extra vertical shift added to the centred caption before warping; the default of −3 lifts it
    ''' by 3 units.
    ''' </summary>
    Public Shared ReadOnly TextVerticalOffsetProperty As DependencyProperty =
        DependencyProperty.Register(
            "TextVerticalOffset",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(-3.0, AddressOf OnContentGeometryChanged))

    ''' <summary>
    ''' Short label drawn near the top-right corner of the shape; null or whitespace draws none.
    ''' </summary>
    Public Shared ReadOnly MarkerProperty As DependencyProperty =
        DependencyProperty.Register(
            "Marker",
            GetType(String),
            GetType(ButtonX),
            New PropertyMetadata(String.Empty, AddressOf OnContentGeometryChanged))

    ''' <summary>
    ''' The metadata default is one brush instance shared by every ButtonX that doesn't set its own.
    ''' Changing it does not trigger a geometry rebuild.
    ''' </summary>
    Public Shared ReadOnly MarkerColorProperty As DependencyProperty =
        DependencyProperty.Register(
            "MarkerColor",
            GetType(Brush),
            GetType(ButtonX),
            New PropertyMetadata(New SolidColorBrush(Color.FromRgb(100, 240, 100))))

    ''' <summary>
    ''' When False, the enter, move and press handlers return early, so the shape stays flat. Click
    ''' handling and the reset on leave still run.
    ''' </summary>
    Public Shared ReadOnly AnimateHoverProperty As DependencyProperty =
        DependencyProperty.Register(
            "AnimateHover",
            GetType(Boolean),
            GetType(ButtonX),
            New PropertyMetadata(True))

    ''' <summary>
    ''' Output written by RenderButtonShape as a frozen StreamGeometry in HitArea coordinates.
    ''' </summary>
    Public Shared ReadOnly ButtonShapeGeometryProperty As DependencyProperty =
        DependencyProperty.Register(
            "ButtonShapeGeometry",
            GetType(Geometry),
            GetType(ButtonX),
            New PropertyMetadata(Geometry.Empty))

    ''' <summary>
    ''' Output: caption outline warped into the current trapezoid, or Geometry.Empty when there is
    ''' no text.
    ''' </summary>
    Public Shared ReadOnly ButtonTextGeometryProperty As DependencyProperty =
        DependencyProperty.Register(
            "ButtonTextGeometry",
            GetType(Geometry),
            GetType(ButtonX),
            New PropertyMetadata(Geometry.Empty))

    ''' <summary>
    ''' Output: marker outline warped into the current trapezoid, or Geometry.Empty when there is no
    ''' marker.
    ''' </summary>
    Public Shared ReadOnly ButtonMarkerGeometryProperty As DependencyProperty =
        DependencyProperty.Register(
            "ButtonMarkerGeometry",
            GetType(Geometry),
            GetType(ButtonX),
            New PropertyMetadata(Geometry.Empty))

    ''' <summary>
    ''' Vertical tilt in −1..1: positive widens the top edge and narrows the bottom, negative does
    ''' the reverse. It is a dependency property so DoubleAnimation can drive it, and each change
    ''' re-renders.
    ''' </summary>
    Private Shared ReadOnly ShapeFactorProperty As DependencyProperty =
        DependencyProperty.Register(
            "ShapeFactor",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(0.0, AddressOf OnShapeFactorChanged))

    ''' <summary>
    ''' Side skew in −1..1: positive pulls the left edge's corners inward vertically, negative does
    ''' the same to the right edge.
    ''' </summary>
    Private Shared ReadOnly ShapeFactorXProperty As DependencyProperty =
        DependencyProperty.Register(
            "ShapeFactorX",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(0.0, AddressOf OnShapeFactorXChanged))

    ''' <summary>
    ''' Hover amount in 0..1. At 1 the shape is 10 units narrower than HitArea, which leaves room to
    ''' pan.
    ''' </summary>
    Private Shared ReadOnly HoverLayoutFactorProperty As DependencyProperty =
        DependencyProperty.Register(
            "HoverLayoutFactor",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(0.0, AddressOf OnHoverLayoutFactorChanged))

    ''' <summary>
    ''' Horizontal shift in −1..1, scaled by half the hover inset, so it has no effect while
    ''' HoverLayoutFactor is 0.
    ''' </summary>
    Private Shared ReadOnly HoverPanFactorProperty As DependencyProperty =
        DependencyProperty.Register(
            "HoverPanFactor",
            GetType(Double),
            GetType(ButtonX),
            New PropertyMetadata(0.0, AddressOf OnHoverPanFactorChanged))

    ''' <summary>
    ''' Order matters: ConfigureHoverAnimation needs the named elements from InitializeComponent,
    ''' and it must run before ApplyVariant so that SetColors finds _hoverShadow and tints it.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ConfigureHoverAnimation()
        ApplyVariant()
    End Sub

    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set
            SetValue(TextProperty, Value)
        End Set
    End Property

    Public Property VisualStyle As ButtonXVariant
        Get
            Return CType(GetValue(VisualStyleProperty), ButtonXVariant)
        End Get
        Set
            SetValue(VisualStyleProperty, Value)
        End Set
    End Property

    Public Property ControlHeight As Double
        Get
            Return CDbl(GetValue(ControlHeightProperty))
        End Get
        Set
            SetValue(ControlHeightProperty, Value)
        End Set
    End Property

    Public Property MinButtonWidth As Double
        Get
            Return CDbl(GetValue(MinButtonWidthProperty))
        End Get
        Set
            SetValue(MinButtonWidthProperty, Value)
        End Set
    End Property

    Public Property ButtonPadding As Thickness
        Get
            Dim value = GetValue(ButtonPaddingProperty)
            ' In VB, Nothing for a structure type is its default value, here a zero Thickness.
            If value Is Nothing Then Return Nothing Else Return CType(value, Thickness)
        End Get
        Set
            SetValue(ButtonPaddingProperty, Value)
        End Set
    End Property

    Public Property CornerRadius As CornerRadius
        Get
            Dim value = GetValue(CornerRadiusProperty)
            If value Is Nothing Then Return Nothing Else Return CType(value, CornerRadius)
        End Get
        Set
            SetValue(CornerRadiusProperty, Value)
        End Set
    End Property

    Public Property IsButtonEnabled As Boolean
        Get
            Return CBool(GetValue(IsButtonEnabledProperty))
        End Get
        Set
            SetValue(IsButtonEnabledProperty, Value)
        End Set
    End Property

    Public Property TextVerticalOffset As Double
        Get
            Return CDbl(GetValue(TextVerticalOffsetProperty))
        End Get
        Set
            SetValue(TextVerticalOffsetProperty, Value)
        End Set
    End Property

    Public Property Marker As String
        Get
            Return CStr(GetValue(MarkerProperty))
        End Get
        Set
            SetValue(MarkerProperty, Value)
        End Set
    End Property

    Public Property MarkerColor As Brush
        Get
            Return CType(GetValue(MarkerColorProperty), Brush)
        End Get
        Set
            SetValue(MarkerColorProperty, Value)
        End Set
    End Property

    Public Property AnimateHover As Boolean
        Get
            Return CBool(GetValue(AnimateHoverProperty))
        End Get
        Set
            SetValue(AnimateHoverProperty, Value)
        End Set
    End Property

    Public Property ButtonShapeGeometry As Geometry
        Get
            Return CType(GetValue(ButtonShapeGeometryProperty), Geometry)
        End Get
        Set
            SetValue(ButtonShapeGeometryProperty, Value)
        End Set
    End Property

    Public Property ButtonTextGeometry As Geometry
        Get
            Return CType(GetValue(ButtonTextGeometryProperty), Geometry)
        End Get
        Set
            SetValue(ButtonTextGeometryProperty, Value)
        End Set
    End Property

    Public Property ButtonMarkerGeometry As Geometry
        Get
            Return CType(GetValue(ButtonMarkerGeometryProperty), Geometry)
        End Get
        Set
            SetValue(ButtonMarkerGeometryProperty, Value)
        End Set
    End Property

    Private Property ShapeFactor As Double
        Get
            Return CDbl(GetValue(ShapeFactorProperty))
        End Get
        Set
            SetValue(ShapeFactorProperty, Value)
        End Set
    End Property

    Private Property ShapeFactorX As Double
        Get
            Return CDbl(GetValue(ShapeFactorXProperty))
        End Get
        Set
            SetValue(ShapeFactorXProperty, Value)
        End Set
    End Property

    Private Property HoverLayoutFactor As Double
        Get
            Return CDbl(GetValue(HoverLayoutFactorProperty))
        End Get
        Set
            SetValue(HoverLayoutFactorProperty, Value)
        End Set
    End Property

    Private Property HoverPanFactor As Double
        Get
            Return CDbl(GetValue(HoverPanFactorProperty))
        End Get
        Set
            SetValue(HoverPanFactorProperty, Value)
        End Set
    End Property

    Private Shared Sub OnVariantChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, ButtonX)?.ApplyVariant()
    End Sub

    Private Shared Sub OnContentGeometryChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, ButtonX)?.RefreshButtonGeometry()
    End Sub

    ''' <summary>
    ''' The new value is passed straight in while ShapeFactorX keeps its current value, so two
    ''' consecutive factor sets render once per set.
    ''' </summary>
    Private Shared Sub OnShapeFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ButtonX)
        control?.RenderButtonShape(CDbl(e.NewValue), control.ShapeFactorX)
    End Sub

    Private Shared Sub OnShapeFactorXChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ButtonX)
        control?.RenderButtonShape(control.ShapeFactor, CDbl(e.NewValue))
    End Sub

    ''' <summary>
    ''' RenderButtonShape reads the layout and pan factors itself, so a redraw with the current tilt
    ''' values is enough.
    ''' </summary>
    Private Shared Sub OnHoverLayoutFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ButtonX)
        control?.RenderButtonShape(control.ShapeFactor, control.ShapeFactorX)
    End Sub

    Private Shared Sub OnHoverPanFactorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ButtonX)
        control?.RenderButtonShape(control.ShapeFactor, control.ShapeFactorX)
    End Sub

    Private Shared Sub OnCornerRadiusChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, ButtonX)?.RefreshButtonGeometry()
    End Sub

    ''' <summary>
    ''' Returns early if HitArea is not assigned yet; otherwise redraws with the current factors.
    ''' </summary>
    Private Sub RefreshButtonGeometry()
        If HitArea Is Nothing Then Return

        RenderButtonShape(ShapeFactor, ShapeFactorX)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Returns early if InnerButton is not assigned yet.
    ''' </summary>
    Private Sub ApplyVariant()
        If InnerButton Is Nothing Then Return

        Select Case VisualStyle
            Case ButtonXVariant.Negative
                SetColors("#6A2B38", "#F08CA1", "#FDF3F5")

            Case ButtonXVariant.MainButton
                SetColors("#5A4318", "#C49A38", "#FFF6D8")

            Case Else
                SetColors("#1F4D64", "#3FA5C6", "#F4FAFD")

        End Select
    End Sub

    ''' <summary>
    ''' Each string goes through ColorConverter, so any format it accepts works and an unparsable
    ''' one throws. The stroke is cleared here and restored only while hovered.
    ''' </summary>
    Private Sub SetColors(background As String, border As String, foreground As String)
        Dim borderColor = CType(ColorConverter.ConvertFromString(border), Color)
        InnerButton.Background = New SolidColorBrush(CType(ColorConverter.ConvertFromString(background), Color))
        InnerButton.BorderBrush = New SolidColorBrush(borderColor)
        InnerButton.Foreground = New SolidColorBrush(CType(ColorConverter.ConvertFromString(foreground), Color))
        ShadowBorder.Fill = New SolidColorBrush(CType(ColorConverter.ConvertFromString(background), Color))
        _shadowBorderBrush = New SolidColorBrush(borderColor)
        ShadowBorder.Stroke = Nothing
        ShadowBorder.StrokeThickness = 0.0

        If _hoverShadow IsNot Nothing Then
            _hoverShadow.Color = borderColor
        End If
    End Sub

    ''' <summary>
    ''' Builds the hover visuals once per instance and wires every HitArea handler; calling it again
    ''' would attach each handler a second time.
    ''' </summary>
    Private Sub ConfigureHoverAnimation()
        _hoverScale = New ScaleTransform(1.0, 1.0)
        _hoverSkew = New SkewTransform(0.0, 0.0)
        _hoverRotate = New RotateTransform(0.0)
        _hoverTranslate = New TranslateTransform(0.0, 0.0)
        _hoverShadow = New DropShadowEffect With {
            .BlurRadius = 0.0,
            .ShadowDepth = 0.0,
            .Opacity = 0.0,
            .Color = Color.FromRgb(56, 189, 248)
        }

        Dim transformGroup As New TransformGroup
        transformGroup.Children.Add(_hoverScale)
        transformGroup.Children.Add(_hoverSkew)
        transformGroup.Children.Add(_hoverRotate)
        transformGroup.Children.Add(_hoverTranslate)

        ' The centre origin keeps the 1.02 hover scale and the 0.985 press scale symmetric around
        ' the middle rather than growing from the top-left.
        HoverFrame.RenderTransformOrigin = New Point(0.5, 0.5)
        HoverFrame.RenderTransform = transformGroup
        ShadowBorder.Effect = _hoverShadow

        ' A 16 ms interval gives about five steps inside the 90 ms entry phase.
        _shapeEntryTimer = New DispatcherTimer(DispatcherPriority.Render) With {
            .Interval = TimeSpan.FromMilliseconds(16)
        }
        AddHandler _shapeEntryTimer.Tick, AddressOf ShapeEntryTimer_Tick

        AddHandler Me.HitArea.MouseEnter, AddressOf HitArea_MouseEnter
        AddHandler Me.HitArea.MouseMove, AddressOf HitArea_MouseMove
        AddHandler Me.HitArea.MouseLeave, AddressOf HitArea_MouseLeave
        AddHandler Me.HitArea.PreviewMouseDown, AddressOf HitArea_PreviewMouseDown
        AddHandler Me.HitArea.PreviewMouseUp, AddressOf HitArea_PreviewMouseUp
        AddHandler Me.HitArea.MouseLeftButtonUp, AddressOf HitArea_MouseLeftButtonUp
        AddHandler Me.HitArea.SizeChanged, AddressOf HitArea_SizeChanged
        AddHandler Me.Loaded, AddressOf ButtonX_Loaded
    End Sub

    ''' <summary>
    ''' Builds the initial flat geometry once real sizes exist. UpdateButtonShape renders explicitly
    ''' because setting factors that are already 0 raises no change callback.
    ''' </summary>
    Private Sub ButtonX_Loaded(sender As Object, e As RoutedEventArgs)
        UpdateButtonShape(0.0, 0.0, animate:=False)
    End Sub

    ''' <summary>
    ''' The geometry depends on HitArea's actual size, so any resize redraws with the current
    ''' factors.
    ''' </summary>
    Private Sub HitArea_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        RenderButtonShape(ShapeFactor, ShapeFactorX)
    End Sub

    ''' <summary>
    ''' Starts the entry phase. The timer eases the tilt toward the pointer while HoverLayoutFactor
    ''' animates 0→1 over the same 90 ms, and the immediate call gives the first step without
    ''' waiting for a tick. Scale, shadow and stroke turn on at the same time.
    ''' </summary>
    Private Sub HitArea_MouseEnter(sender As Object, e As MouseEventArgs)
        If Not AnimateHover OrElse Not InnerButton.IsEnabled Then Return

        _hoverEntryAnimationUntil = Date.UtcNow.AddMilliseconds(90)
        _shapeEntryTimer.Start()
        AnimateElementDouble(Me, HoverLayoutFactorProperty, 1.0, 90)
        UpdateEntryShapeFromCurrentMouse()
        AnimateDouble(_hoverScale, ScaleTransform.ScaleXProperty, 1.02, 90)
        AnimateDouble(_hoverScale, ScaleTransform.ScaleYProperty, 1.02, 90)
        AnimateDouble(_hoverTranslate, TranslateTransform.YProperty, 0.0, 90)
        AnimateDouble(_hoverShadow, DropShadowEffect.BlurRadiusProperty, 18.0, 90)
        AnimateDouble(_hoverShadow, DropShadowEffect.OpacityProperty, 0.34, 90)
        ShadowBorder.Stroke = _shadowBorderBrush
        ' The stroke width matches InnerButton's left border thickness.
        ShadowBorder.StrokeThickness = InnerButton.BorderThickness.Left
    End Sub

    ''' <summary>
    ''' Turns the pointer position into offsets from the centre in −0.5..0.5. At three quarters of
    ''' the width relativeX is 0.25, which gives ShapeFactorX and HoverPanFactor 0.5.
    ''' </summary>
    Private Sub HitArea_MouseMove(sender As Object, e As MouseEventArgs)
        If Not AnimateHover OrElse Not InnerButton.IsEnabled Then Return
        If HitArea.ActualWidth <= 0 OrElse HitArea.ActualHeight <= 0 Then Return

        Dim position = e.GetPosition(HitArea)
        Dim relativeX = (position.X / HitArea.ActualWidth) - 0.5
        Dim relativeY = (position.Y / HitArea.ActualHeight) - 0.5

        ' During the entry phase the timer owns the tilt, so the tilt is updated here only after
        ' the deadline has passed; from then on the shape tracks the pointer with no easing.
        If Date.UtcNow >= _hoverEntryAnimationUntil Then
            UpdateButtonShape(relativeY, relativeX, animate:=False)
        End If

        UpdateHoverPan(relativeX, animate:=False)
        ' Skew, rotation and vertical shift are pinned at zero. Only a horizontal nudge of at most
        ' 0.6 units follows the pointer.
        SetDoubleNow(_hoverSkew, SkewTransform.AngleXProperty, 0.0)
        SetDoubleNow(_hoverSkew, SkewTransform.AngleYProperty, 0.0)
        SetDoubleNow(_hoverRotate, RotateTransform.AngleProperty, 0.0)
        SetDoubleNow(_hoverTranslate, TranslateTransform.XProperty, Clamp(relativeX * 1.0, -0.6, 0.6))
        SetDoubleNow(_hoverTranslate, TranslateTransform.YProperty, 0.0)
    End Sub

    ''' <summary>
    ''' Clearing the press flag means a press that leaves and comes back before release raises no
    ''' Click.
    ''' </summary>
    Private Sub HitArea_MouseLeave(sender As Object, e As MouseEventArgs)
        _hitAreaLeftPressed = False
        ResetHoverAnimation()
    End Sub

    ''' <summary>
    ''' Stops at the deadline or when the pointer has left; otherwise takes one easing step.
    ''' </summary>
    Private Sub ShapeEntryTimer_Tick(sender As Object, e As EventArgs)
        If Date.UtcNow >= _hoverEntryAnimationUntil OrElse Not HitArea.IsMouseOver Then
            _shapeEntryTimer.Stop()
            Return
        End If

        UpdateEntryShapeFromCurrentMouse()
    End Sub

    ''' <summary>
    ''' Uses the same targets as MouseMove but reads Mouse.GetPosition, because the timer has no
    ''' event args, and moves 35% of the remaining distance per call. From 0 toward a target of 1
    ''' the values run 0.35, 0.58, 0.73, 0.82, 0.88, after which MouseMove snaps to the target.
    ''' </summary>
    Private Sub UpdateEntryShapeFromCurrentMouse()
        If HitArea.ActualHeight <= 0 Then Return

        Dim position = Mouse.GetPosition(HitArea)
        Dim relativeX = (position.X / HitArea.ActualWidth) - 0.5
        Dim relativeY = (position.Y / HitArea.ActualHeight) - 0.5
        Dim targetShapeFactorX = Clamp(relativeX * 2.0, -1.0, 1.0)
        ' Y is negated so that a pointer near the top (relativeY −0.5) gives +1 and widens the top
        ' edge.
        Dim targetShapeFactor = Clamp(-relativeY * 2.0, -1.0, 1.0)
        Dim targetHoverPanFactor = Clamp(relativeX * 2.0, -1.0, 1.0)

        Dim nextShapeFactorX = MoveTowards(ShapeFactorX, targetShapeFactorX, 0.35)
        Dim nextShapeFactor = MoveTowards(ShapeFactor, targetShapeFactor, 0.35)
        Dim nextHoverPanFactor = MoveTowards(HoverPanFactor, targetHoverPanFactor, 0.35)

        ' Running animations must be removed first: the DoubleAnimations from ResetHoverAnimation
        ' hold their end value and would otherwise hide these local sets.
        BeginAnimation(ShapeFactorProperty, Nothing)
        BeginAnimation(ShapeFactorXProperty, Nothing)
        BeginAnimation(HoverPanFactorProperty, Nothing)
        ShapeFactorX = nextShapeFactorX
        ShapeFactor = nextShapeFactor
        HoverPanFactor = nextHoverPanFactor
        ' The explicit render covers the case where none of the three values changed and so no
        ' callback fired.
        RenderButtonShape(nextShapeFactor, nextShapeFactorX)
    End Sub

    ''' <summary>
    ''' The press flag is recorded before the AnimateHover and enabled checks, so HitArea clicks
    ''' still work with animation off. A press shrinks the button to 0.985 and moves it up 1 unit
    ''' over 45 ms.
    ''' </summary>
    Private Sub HitArea_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then _hitAreaLeftPressed = True
        If Not AnimateHover OrElse Not InnerButton.IsEnabled Then Return

        AnimateDouble(_hoverScale, ScaleTransform.ScaleXProperty, 0.985, 45)
        AnimateDouble(_hoverScale, ScaleTransform.ScaleYProperty, 0.985, 45)
        AnimateDouble(_hoverTranslate, TranslateTransform.YProperty, -1.0, 45)
    End Sub

    ''' <summary>
    ''' A release of any button returns to the hover scale of 1.02 rather than 1.0, since the
    ''' pointer is still over the area.
    ''' </summary>
    Private Sub HitArea_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        If Not AnimateHover OrElse Not InnerButton.IsEnabled Then Return

        AnimateDouble(_hoverScale, ScaleTransform.ScaleXProperty, 1.02, 70)
        AnimateDouble(_hoverScale, ScaleTransform.ScaleYProperty, 1.02, 70)
        AnimateDouble(_hoverTranslate, TranslateTransform.YProperty, 0.0, 70)
    End Sub

    ''' <summary>
    ''' Raises Click only after a left press that began on HitArea. Releases whose source is inside
    ''' InnerButton are skipped because InnerButton_Click already raises Click for those, which
    ''' would otherwise fire twice.
    ''' </summary>
    Private Sub HitArea_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim wasPressed = _hitAreaLeftPressed
        _hitAreaLeftPressed = False
        If Not wasPressed OrElse Not InnerButton.IsEnabled Then Return
        If IsElementWithin(TryCast(e.OriginalSource, DependencyObject), InnerButton) Then Return

        RaiseEvent Click(Me, New RoutedEventArgs(Button.ClickEvent, Me))
    End Sub

    ''' <summary>
    ''' Returns every hover value to rest. The shape factors animate over 90 ms, with each frame
    ''' re-rendering through the property callbacks, and the transforms and shadow animate over 120
    ''' ms.
    ''' </summary>
    Private Sub ResetHoverAnimation()
        _hoverEntryAnimationUntil = Date.MinValue
        _shapeEntryTimer.Stop()
        ShadowBorder.Stroke = Nothing
        ShadowBorder.StrokeThickness = 0.0
        AnimateElementDouble(Me, ShapeFactorProperty, 0.0, 90)
        AnimateElementDouble(Me, ShapeFactorXProperty, 0.0, 90)
        AnimateElementDouble(Me, HoverLayoutFactorProperty, 0.0, 90)
        AnimateElementDouble(Me, HoverPanFactorProperty, 0.0, 90)
        AnimateDouble(_hoverScale, ScaleTransform.ScaleXProperty, 1.0, 120)
        AnimateDouble(_hoverScale, ScaleTransform.ScaleYProperty, 1.0, 120)
        AnimateDouble(_hoverSkew, SkewTransform.AngleXProperty, 0.0, 120)
        AnimateDouble(_hoverSkew, SkewTransform.AngleYProperty, 0.0, 120)
        AnimateDouble(_hoverRotate, RotateTransform.AngleProperty, 0.0, 120)
        AnimateDouble(_hoverTranslate, TranslateTransform.XProperty, 0.0, 120)
        AnimateDouble(_hoverTranslate, TranslateTransform.YProperty, 0.0, 120)
        AnimateDouble(_hoverShadow, DropShadowEffect.BlurRadiusProperty, 0.0, 120)
        AnimateDouble(_hoverShadow, DropShadowEffect.OpacityProperty, 0.0, 120)
    End Sub

    ''' <summary>
    ''' With animate False it cancels running tilt animations, snaps both factors and renders
    ''' explicitly. With animate True it only arms the entry phase; the timer then reads the pointer
    ''' itself, so the computed targets are not used on that path.
    ''' </summary>
    Private Sub UpdateButtonShape(relativeY As Double, relativeX As Double, animate As Boolean)
        Dim targetShapeFactor = Clamp(-relativeY * 2.0, -1.0, 1.0)
        Dim targetShapeFactorX = Clamp(relativeX * 2.0, -1.0, 1.0)

        If animate Then
            _hoverEntryAnimationUntil = Date.UtcNow.AddMilliseconds(90)
            _shapeEntryTimer.Start()
            Return
        End If

        BeginAnimation(ShapeFactorProperty, Nothing)
        BeginAnimation(ShapeFactorXProperty, Nothing)
        ShapeFactor = targetShapeFactor
        ShapeFactorX = targetShapeFactorX
        RenderButtonShape(targetShapeFactor, targetShapeFactorX)
    End Sub

    ''' <summary>
    ''' Makes the same snap-or-animate choice for the pan factor alone.
    ''' </summary>
    Private Sub UpdateHoverPan(relativeX As Double, animate As Boolean)
        Dim targetHoverPanFactor = Clamp(relativeX * 2.0, -1.0, 1.0)

        If animate Then
            AnimateElementDouble(Me, HoverPanFactorProperty, targetHoverPanFactor, 90)
            Return
        End If

        BeginAnimation(HoverPanFactorProperty, Nothing)
        HoverPanFactor = targetHoverPanFactor
        RenderButtonShape(ShapeFactor, ShapeFactorX)
    End Sub

    ''' <summary>
    ''' Builds the trapezoid from HitArea's size. At rest at 132×38: inset 0, shapeWidth 130, depth
    ''' 15.6 and stableWidth 114.4, so top and bottom are both inset 7.8. Fully hovered with factor
    ''' 1: inset 10, shapeWidth 120 and depth 14.4, so the top spans all 120 while the bottom is
    ''' inset 14.4 on each side.
    ''' </summary>
    Private Sub RenderButtonShape(factor As Double, factorX As Double)
        Dim width = If(HitArea.ActualWidth > 0, HitArea.ActualWidth, MinButtonWidth)
        Dim height = If(HitArea.ActualHeight > 0, HitArea.ActualHeight, ControlHeight)
        ' Keeps the shape one unit inside HitArea on every side.
        Dim edge = 1.0
        Dim inset = 10.0 * Clamp(HoverLayoutFactor, 0.0, 1.0)
        Dim hoverOffsetX = HoverPanFactor * (inset / 2.0)
        Dim shapeWidth = Math.Max(1.0, width - edge * 2.0 - inset)
        Dim shapeHeight = Math.Max(1.0, height - edge * 2.0)
        Dim shapeLeft = edge + inset / 2.0 + hoverOffsetX
        ' Tilt depth is 12% of the width, capped at 20, and side skew is 16% of the height, capped
        ' at 5. At height 38, shapeHeight is 36 and 16% of it is 5.76, so 5 is used.
        Dim depth = Math.Min(20.0, shapeWidth * 0.12)
        Dim heightSkew = Math.Min(5.0, shapeHeight * 0.16)
        ' The rest width leaves depth spare, so factor ±1 moves one edge to the full shapeWidth
        ' and the other to stableWidth − depth.
        Dim stableWidth = Math.Max(1.0, shapeWidth - depth)

        factor = Clamp(factor, -1.0, 1.0)
        factorX = Clamp(factorX, -1.0, 1.0)

        Dim topFree = stableWidth + depth * factor
        Dim bottomFree = stableWidth - depth * factor
        Dim topInset = (shapeWidth - topFree) / 2.0
        Dim bottomInset = (shapeWidth - bottomFree) / 2.0
        ' Positive factorX drops the top-left corner and lifts the bottom-left by factorX ×
        ' heightSkew, and negative does the same to the right corners. With factorX 0.5 and
        ' heightSkew 5, the left edge shrinks by 2.5 at each end.
        Dim leftTopOffset = Math.Max(0.0, factorX) * heightSkew
        Dim leftBottomOffset = Math.Max(0.0, -factorX) * heightSkew

        Dim topLeft As New Point(shapeLeft + topInset, edge + leftTopOffset)
        Dim topRight As New Point(shapeLeft + shapeWidth - topInset, edge + leftBottomOffset)
        Dim bottomRight As New Point(shapeLeft + shapeWidth - bottomInset, edge + shapeHeight - leftBottomOffset)
        Dim bottomLeft As New Point(shapeLeft + bottomInset, edge + shapeHeight - leftTopOffset)
        Dim geometry As New StreamGeometry

        Using context = geometry.Open()
            AddRoundedTrapezoidFigure(context, topLeft, topRight, bottomRight, bottomLeft)
        End Using

        ' Frozen geometry is read-only, so it can be assigned and rendered without change
        ' tracking.
        geometry.Freeze()
        ButtonShapeGeometry = geometry
        ' Text and marker are rebuilt on every render, including each animation frame, so they
        ' always match the current corners.
        UpdateButtonContentGeometries(edge, shapeWidth, shapeHeight, topLeft, topRight, bottomRight, bottomLeft)
    End Sub

    ''' <summary>
    ''' Rounds each corner by cutting back along both adjacent edges by the radius and joining the
    ''' cut points with a quadratic Bézier whose control point is the corner itself.
    ''' </summary>
    Private Sub AddRoundedTrapezoidFigure(context As StreamGeometryContext, topLeft As Point, topRight As Point, bottomRight As Point, bottomLeft As Point)
        Dim points = New Point() {topLeft, topRight, bottomRight, bottomLeft}
        Dim radii = New Double() {CornerRadius.TopLeft, CornerRadius.TopRight, CornerRadius.BottomRight, CornerRadius.BottomLeft}
        Dim clampedRadii As Double() = radii
        Dim incomingPoints(3) As Point
        Dim outgoingPoints(3) As Point
        Dim i As Integer

        For i = 0 To 3
            Dim previous = points((i + 3) Mod 4)
            Dim current = points(i)
            Dim nextPoint = points((i + 1) Mod 4)
            ' The radius is limited to half the shorter adjacent edge so the two cut-backs on one
            ' edge can't cross, and negative radii become 0. For example, radius 8 at a corner
            ' whose shorter edge is 10 becomes 5.
            Dim radius = Clamp(clampedRadii(i), 0.0, Math.Min((previous - current).Length, (nextPoint - current).Length) / 2.0)

            If radius <= 0.0 Then
                incomingPoints(i) = current
                outgoingPoints(i) = current
            Else
                incomingPoints(i) = current + NormalizeVector(previous - current) * radius
                outgoingPoints(i) = current + NormalizeVector(nextPoint - current) * radius
            End If
        Next

        ' Starts just after the top-left corner so the figure can close by rounding that corner
        ' last; the figure is filled and closed.
        context.BeginFigure(outgoingPoints(0), True, True)

        For i = 1 To 3
            context.LineTo(incomingPoints(i), True, False)
            ' Passes the configured radius, not the limited one; AddCornerSegment only checks its
            ' sign.
            AddCornerSegment(context, points(i), outgoingPoints(i), clampedRadii(i))
        Next

        context.LineTo(incomingPoints(0), True, False)
        AddCornerSegment(context, points(0), outgoingPoints(0), clampedRadii(0))
    End Sub

    ''' <summary>
    ''' A non-positive radius draws straight to the corner, giving a sharp point.
    ''' </summary>
    Private Shared Sub AddCornerSegment(context As StreamGeometryContext, corner As Point, target As Point, radius As Double)
        If radius <= 0.0 Then
            context.LineTo(corner, True, False)
            Return
        End If

        context.QuadraticBezierTo(corner, target, True, False)
    End Sub

    ''' <summary>
    ''' Zero-length vectors come back as zero, because normalizing one would divide by its zero
    ''' length and give NaN coordinates.
    ''' </summary>
    Private Shared Function NormalizeVector(vector As Vector) As Vector
        If vector.Length <= 0.0 Then Return New Vector(0.0, 0.0)

        vector.Normalize()
        Return vector
    End Function

    ''' <summary>
    ''' Text and marker are laid out in the unwarped rectangle that starts at edge, and then both
    ''' are warped with the same corner points.
    ''' </summary>
    Private Sub UpdateButtonContentGeometries(edge As Double, shapeWidth As Double, shapeHeight As Double, topLeft As Point, topRight As Point, bottomRight As Point, bottomLeft As Point)
        Dim sharedTextGeometry = BuildTextGeometry(edge, shapeWidth, shapeHeight)
        ButtonTextGeometry = MapGeometryToButtonShape(sharedTextGeometry, edge, shapeWidth, shapeHeight, topLeft, topRight, bottomRight, bottomLeft)

        Dim markerGeometry = BuildMarkerGeometry(edge, shapeWidth, shapeHeight)
        ButtonMarkerGeometry = MapGeometryToButtonShape(markerGeometry, edge, shapeWidth, shapeHeight, topLeft, topRight, bottomRight, bottomLeft)
    End Sub

    ''' <summary>
    ''' Font, size and weight are fixed here, independent of the control's own font properties.
    ''' PixelsPerDip from the current DPI keeps glyph metrics correct on scaled displays; the brush
    ''' only satisfies the constructor, since geometry carries no colour.
    ''' </summary>
    Private Function BuildTextGeometry(edge As Double, shapeWidth As Double, shapeHeight As Double) As Geometry
        If String.IsNullOrWhiteSpace(Text) Then Return Geometry.Empty

        Dim pixelsPerDip = VisualTreeHelper.GetDpi(Me).PixelsPerDip
        Dim formattedText As New FormattedText(
            Text,
            Globalization.CultureInfo.CurrentUICulture,
            FlowDirection.LeftToRight,
            New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, FontWeights.SemiBold, FontStretches.Normal),
            14.0,
            Brushes.White,
            pixelsPerDip)
        ' Centres the caption in the rectangle: a 40-wide caption in a shapeWidth of 130 starts at
        ' 1 + 45 = 46.
        Dim textLeft = edge + (shapeWidth - formattedText.WidthIncludingTrailingWhitespace) / 2.0
        Dim textTop = edge + (shapeHeight - formattedText.Height) / 2.0 + TextVerticalOffset

        Return formattedText.BuildGeometry(New Point(textLeft, textTop))
    End Function

    ''' <summary>
    ''' Places the marker 2 below the top edge and 5 in from the right. With shapeWidth 120 and a
    ''' 14-wide marker, left is 1 + 120 − 5 − 14 = 102.
    ''' </summary>
    Private Function BuildMarkerGeometry(edge As Double, shapeWidth As Double, shapeHeight As Double) As Geometry
        If String.IsNullOrWhiteSpace(Marker) Then Return Geometry.Empty

        Dim pixelsPerDip = VisualTreeHelper.GetDpi(Me).PixelsPerDip
        Dim formattedText As New FormattedText(
            Marker,
            Globalization.CultureInfo.CurrentUICulture,
            FlowDirection.LeftToRight,
            New Typeface(New FontFamily("Consolas"), FontStyles.Normal, FontWeights.Bold, FontStretches.Normal),
            12.0,
            Brushes.White,
            pixelsPerDip)
        Dim top = edge + 2.0
        Dim margin = 5.0
        Dim left = edge + shapeWidth - margin - formattedText.WidthIncludingTrailingWhitespace

        Return formattedText.BuildGeometry(New Point(left, top))
    End Function

    ''' <summary>
    ''' Flattening at an absolute tolerance of 0.25 turns glyph curves into line and polyline
    ''' segments, so mapping their points is enough; any other segment type is not copied. The fine
    ''' tolerance keeps warped outlines smooth.
    ''' </summary>
    Private Function MapGeometryToButtonShape(source As Geometry, edge As Double, shapeWidth As Double, shapeHeight As Double, topLeft As Point, topRight As Point, bottomRight As Point, bottomLeft As Point) As Geometry
        If source Is Nothing OrElse source Is Geometry.Empty Then Return Geometry.Empty

        Dim flattened = source.GetFlattenedPathGeometry(0.25, ToleranceType.Absolute)
        Dim mappedGeometry As New PathGeometry

        For Each figure In flattened.Figures
            Dim mappedFigure As New PathFigure With {
                .StartPoint = MapPointToButtonShape(figure.StartPoint, edge, shapeWidth, shapeHeight, topLeft, topRight, bottomRight, bottomLeft),
                .IsClosed = figure.IsClosed,
                .IsFilled = figure.IsFilled
            }

            For Each segment In figure.Segments
                Dim lineSegment = TryCast(segment, LineSegment)

                If lineSegment IsNot Nothing Then
                    ' Mapped segments are always stroked, whatever the source segment said.
                    mappedFigure.Segments.Add(New LineSegment(MapPointToButtonShape(lineSegment.Point, edge, shapeWidth, shapeHeight, topLeft, topRight, bottomRight, bottomLeft), True))
                    Continue For
                End If

                Dim polySegment = TryCast(segment, PolyLineSegment)

                If polySegment IsNot Nothing Then
                    Dim mappedPoints As New PointCollection

                    For Each segmentPoint In polySegment.Points
                        mappedPoints.Add(MapPointToButtonShape(segmentPoint, edge, shapeWidth, shapeHeight, topLeft, topRight, bottomRight, bottomLeft))
                    Next

                    mappedFigure.Segments.Add(New PolyLineSegment(mappedPoints, True))
                End If
            Next

            mappedGeometry.Figures.Add(mappedFigure)
        Next

        mappedGeometry.Freeze()
        Return mappedGeometry
    End Function

    ''' <summary>
    ''' Bilinear mapping: the point's fractional height picks a point on the quad's left and right
    ''' edges, and its fractional width interpolates between them. A point at the rectangle's centre
    ''' lands midway between the midpoints of the left and right edges. Coordinates outside the
    ''' rectangle are clamped onto its border.
    ''' </summary>
    Private Function MapPointToButtonShape(point As Point, edge As Double, shapeWidth As Double, shapeHeight As Double, topLeft As Point, topRight As Point, bottomRight As Point, bottomLeft As Point) As Point
        Dim relativeX = Clamp((point.X - edge) / shapeWidth, 0.0, 1.0)
        Dim relativeY = Clamp((point.Y - edge) / shapeHeight, 0.0, 1.0)
        Dim leftPoint = InterpolatePoint(topLeft, bottomLeft, relativeY)
        Dim rightPoint = InterpolatePoint(topRight, bottomRight, relativeY)

        Return InterpolatePoint(leftPoint, rightPoint, relativeX)
    End Function

    ''' <summary>
    ''' An amount of 0 gives fromPoint and 1 gives toPoint; values in between blend linearly.
    ''' </summary>
    Private Shared Function InterpolatePoint(fromPoint As Point, toPoint As Point, amount As Double) As Point
        Return New Point(
            fromPoint.X + (toPoint.X - fromPoint.X) * amount,
            fromPoint.Y + (toPoint.Y - fromPoint.Y) * amount)
    End Function

    ''' <summary>
    ''' Runs an ease-out animation to value, starting from the current animated value.
    ''' SnapshotAndReplace lets a new hover or press animation take over mid-flight without a jump.
    ''' The end value is held, so a later local set needs the animation removed first.
    ''' </summary>
    Private Shared Sub AnimateDouble(target As Animatable, propertyToAnimate As DependencyProperty, value As Double, milliseconds As Integer)
        target.BeginAnimation(
            propertyToAnimate,
            New DoubleAnimation(value, New Duration(TimeSpan.FromMilliseconds(milliseconds))) With {
                .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseOut}
            }, HandoffBehavior.SnapshotAndReplace)
    End Sub

    ''' <summary>
    ''' Same as AnimateDouble, but for UIElement targets; it drives this control's own private
    ''' factors.
    ''' </summary>
    Private Shared Sub AnimateElementDouble(target As UIElement, propertyToAnimate As DependencyProperty, value As Double, milliseconds As Integer)
        target.BeginAnimation(
            propertyToAnimate,
            New DoubleAnimation(value, New Duration(TimeSpan.FromMilliseconds(milliseconds))) With {
                .EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseOut}
            }, HandoffBehavior.SnapshotAndReplace)
    End Sub

    ''' <summary>
    ''' Removes any held animation so the new local value shows at once.
    ''' </summary>
    Private Shared Sub SetDoubleNow(target As Animatable, propertyToSet As DependencyProperty, value As Double)
        target.BeginAnimation(propertyToSet, Nothing)
        target.SetValue(propertyToSet, value)
    End Sub

    ''' <summary>
    ''' When minimum exceeds maximum, the result is minimum.
    ''' </summary>
    Private Shared Function Clamp(value As Double, minimum As Double, maximum As Double) As Double
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

    ''' <summary>
    ''' Snaps to the target once within 0.01 of it, so the repeated steps come to an end. Example:
    ''' current 0.2, target 1, ratio 0.35 gives 0.2 + 0.8 × 0.35 = 0.48.
    ''' </summary>
    Private Shared Function MoveTowards(currentValue As Double, targetValue As Double, ratio As Double) As Double
        Dim delta = targetValue - currentValue
        If Math.Abs(delta) < 0.01 Then Return targetValue

        Return currentValue + delta * Clamp(ratio, 0.0, 1.0)
    End Function

    ''' <summary>
    ''' Walks up the visual parents from source and returns True if parent is reached, including
    ''' when source is parent itself. A null source gives False.
    ''' </summary>
    Private Shared Function IsElementWithin(source As DependencyObject, parent As DependencyObject) As Boolean
        Dim current = source

        While current IsNot Nothing
            If current Is parent Then Return True
            current = VisualTreeHelper.GetParent(current)
        End While

        Return False
    End Function

    ' Äußeres Button.Click wird in XAML verdrahtet, um InnerButton.Click zu handlen.
    Private Sub InnerButton_Click(sender As Object, e As RoutedEventArgs)

        ' Forwards the inner event's args unchanged, whereas the HitArea path creates new args
        ' with this control as source.
        RaiseEvent Click(Me, e)

    End Sub

End Class
