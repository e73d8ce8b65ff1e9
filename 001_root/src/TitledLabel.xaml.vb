' A read-only captioned text field that reports mouse clicks through its own events and pulls
' keyboard focus to its field border on every left press it handles. The caption and label
' surfaces each raise a single-click event; on a double-click they raise their own double-click
' event and then FieldDoubleClick. The field border handler raises only FieldDoubleClick. Each
' handler marks the press handled and calls FocusField, which sets focus at once and again through
' the dispatcher.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class TitledLabel
    Inherits UserControl

    Public Shared ReadOnly TitleProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(Title),
                                                       GetType(String),
                                                       GetType(TitledLabel),
                                                       New PropertyMetadata(String.Empty))
    Public Shared ReadOnly TextProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(Text),
                                                       GetType(String),
                                                       GetType(TitledLabel),
                                                       New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' The caption column width defaults to a fixed 170 pixels.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(TitleWidth),
                                                       GetType(GridLength),
                                                       GetType(TitledLabel),
                                                       New PropertyMetadata(New GridLength(170)))
    Public Shared ReadOnly ContentAlignmentProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(ContentAlignment),
                                                       GetType(TextAlignment),
                                                       GetType(TitledLabel),
                                                       New PropertyMetadata(TextAlignment.Left))

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsFormData),
        GetType(Boolean),
        GetType(TitledLabel),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Margin around the caption.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MinMargin),
        GetType(Thickness),
        GetType(TitledLabel),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Margin around the value.
    ''' </summary>
    Public Shared ReadOnly MaxMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MaxMargin),
        GetType(Thickness),
        GetType(TitledLabel),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' These events are raised from the left-button-down handlers with the original mouse
    ''' arguments, and the sender is this control rather than the inner surface.
    ''' </summary>
    Public Event TitleClick As MouseButtonEventHandler
    Public Event TitleDoubleClick As MouseButtonEventHandler
    Public Event LabelClick As MouseButtonEventHandler
    Public Event LabelDoubleClick As MouseButtonEventHandler
    Public Event FieldDoubleClick As MouseButtonEventHandler

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property TitleWidth As GridLength
        Get
            Dim storedValue = GetValue(TitleWidthProperty)
            If storedValue Is Nothing Then
                Return Nothing
            End If

            Return CType(storedValue, GridLength)
        End Get
        Set(value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    Public Property ContentAlignment As TextAlignment
        Get
            Return CType(GetValue(ContentAlignmentProperty), TextAlignment)
        End Get
        Set(value As TextAlignment)
            SetValue(ContentAlignmentProperty, value)
        End Set
    End Property

    Private Sub FieldBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        ' A ClickCount of 2 is the second press of a double-click. A single press on the border
        ' raises no event and only takes focus.
        If e.ClickCount = 2 Then
            RaiseEvent FieldDoubleClick(Me, e)
        End If
        ' Marking the press handled stops it from bubbling to ancestor elements.
        e.Handled = True
    End Sub

    Private Sub TitleSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        ' A double-click raises TitleClick on its first press, then TitleDoubleClick and
        ' FieldDoubleClick on its second. A third quick press has ClickCount 3 and raises
        ' TitleClick again.
        If e.ClickCount = 2 Then
            RaiseEvent TitleDoubleClick(Me, e)
            RaiseEvent FieldDoubleClick(Me, e)
        Else
            RaiseEvent TitleClick(Me, e)
        End If
        e.Handled = True
    End Sub

    Private Sub LabelSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        ' This works like the caption handler for the label surface: LabelClick on a single press,
        ' then LabelDoubleClick and FieldDoubleClick on the second press of a double-click.
        If e.ClickCount = 2 Then
            RaiseEvent LabelDoubleClick(Me, e)
            RaiseEvent FieldDoubleClick(Me, e)
        Else
            RaiseEvent LabelClick(Me, e)
        End If
        e.Handled = True
    End Sub

    Public Property IsFormData As Boolean
        Get
            Return CBool(GetValue(IsFormDataProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsFormDataProperty, value)
        End Set
    End Property

    Public Property MinMargin As Thickness
        Get
            Return CType(GetValue(MinMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(MinMarginProperty, value)
        End Set
    End Property

    Public Property MaxMargin As Thickness
        Get
            Return CType(GetValue(MaxMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(MaxMarginProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the same public focus method that TitledInteger has, but here focus goes to the
    ''' border rather than to a text box.
    ''' </summary>
    Public Sub FocusContent()
        FocusField()
    End Sub

    Private Sub FocusField()
        ' These lines set logical focus within the control's focus scope and keyboard focus on the
        ' border. They take effect only if FieldBorder is focusable.
        FocusManager.SetFocusedElement(Me, FieldBorder)
        Keyboard.Focus(FieldBorder)
        FieldBorder.Focus()

        ' Focus is applied again at Input priority, after the current mouse press has been
        ' processed, so focus still lands on the border if that processing moved it elsewhere.
        Dispatcher.BeginInvoke(Sub()
                                   Keyboard.Focus(FieldBorder)
                                   FieldBorder.Focus()
                               End Sub, DispatcherPriority.Input)
    End Sub
End Class
