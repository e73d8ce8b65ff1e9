' A WPF user control that shows a caption, a value and an optional button, and turns left-button
' presses on its surfaces into click and double-click events, moving keyboard focus to FieldBorder
' on each press. Its settings live in dependency properties behind CLR wrappers. Both the
' constructor and the ShowButton change callback run ApplyButtonVisibility to show or hide the
' button and size its column. A button click is built from a press and a release, tied together by
' mouse capture and the _buttonClickStarted flag, which leaving the control clears.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class TitledLabelButtoned
    Inherits UserControl

    Public Event TitleClick As MouseButtonEventHandler
    Public Event TitleDoubleClick As MouseButtonEventHandler
    Public Event LabelClick As MouseButtonEventHandler
    Public Event LabelDoubleClick As MouseButtonEventHandler
    Public Event FieldDoubleClick As MouseButtonEventHandler
    Public Event ButtonClicked As RoutedEventHandler
    ''' <summary>
    ''' Set by a press on the button, cleared by the release or by leaving the control, so
    ''' ButtonClicked fires only for a release that follows a press with no leave in between.
    ''' </summary>
    Private _buttonClickStarted As Boolean

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(TitledLabelButtoned), New PropertyMetadata(String.Empty))
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(TitledLabelButtoned), New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' The default of GridLength(170) is a fixed 170-pixel caption width.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty = DependencyProperty.Register("TitleWidth", GetType(GridLength), GetType(TitledLabelButtoned), New PropertyMetadata(New GridLength(170)))
    Public Shared ReadOnly ContentAlignmentProperty As DependencyProperty = DependencyProperty.Register("ContentAlignment", GetType(TextAlignment), GetType(TitledLabelButtoned), New PropertyMetadata(TextAlignment.Left))
    ''' <summary>
    ''' The callback runs only when the value changes, not for the default of True, which is why the
    ''' constructor applies visibility itself.
    ''' </summary>
    Public Shared ReadOnly ShowButtonProperty As DependencyProperty = DependencyProperty.Register("ShowButton", GetType(Boolean), GetType(TitledLabelButtoned), New PropertyMetadata(True, AddressOf OnShowButtonChanged))
    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register("IsFormData", GetType(Boolean), GetType(TitledLabelButtoned), New PropertyMetadata(False))
    ''' <summary>
    ''' Margins around the caption and around the value.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty As DependencyProperty = DependencyProperty.Register("MinMargin", GetType(Thickness), GetType(TitledLabelButtoned), New PropertyMetadata(New Thickness(0)))
    Public Shared ReadOnly MaxMarginProperty As DependencyProperty = DependencyProperty.Register("MaxMargin", GetType(Thickness), GetType(TitledLabelButtoned), New PropertyMetadata(New Thickness(4, 0, 4, 0)))
    Public Shared ReadOnly ButtonContentProperty As DependencyProperty = DependencyProperty.Register("ButtonContent", GetType(String), GetType(TitledLabelButtoned), New PropertyMetadata("..."))

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent so that the named parts exist and the default ShowButton
        ' value takes effect.
        ApplyButtonVisibility()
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
            Dim titleWidthValue = GetValue(TitleWidthProperty)
            ' Falls back to a default GridLength instead of letting CType fail on Nothing.
            If titleWidthValue Is Nothing Then
                Return New GridLength()
            End If
            Return CType(titleWidthValue, GridLength)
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

    Public Property ShowButton As Boolean
        Get
            Return CBool(GetValue(ShowButtonProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowButtonProperty, value)
        End Set
    End Property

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

    Public Property ButtonContent As String
        Get
            Return CStr(GetValue(ButtonContentProperty))
        End Get
        Set(value As String)
            SetValue(ButtonContentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A single press here only focuses the field, and a double press raises FieldDoubleClick
    ''' alone. Marking the event handled stops it from bubbling to parent elements.
    ''' </summary>
    Private Sub FieldBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        If e.ClickCount = 2 Then
            RaiseEvent FieldDoubleClick(Me, e)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The first press of a double click arrives with ClickCount 1 and raises TitleClick, so a
    ''' double click yields TitleClick, then TitleDoubleClick, then FieldDoubleClick.
    ''' </summary>
    Private Sub TitleSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        If e.ClickCount = 2 Then
            RaiseEvent TitleDoubleClick(Me, e)
            ' Also raised so that FieldDoubleClick handlers hear double clicks on the caption as
            ' well as on the field.
            RaiseEvent FieldDoubleClick(Me, e)
        Else
            RaiseEvent TitleClick(Me, e)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Mirrors the caption handler. A double click raises LabelDoubleClick and then
    ''' FieldDoubleClick, after a LabelClick from the first press.
    ''' </summary>
    Private Sub LabelSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        If e.ClickCount = 2 Then
            RaiseEvent LabelDoubleClick(Me, e)
            RaiseEvent FieldDoubleClick(Me, e)
        Else
            RaiseEvent LabelClick(Me, e)
        End If
        e.Handled = True
    End Sub

    Private Sub TitleButtonLabel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        _buttonClickStarted = True
        ' Capture routes the matching button-up to the button even if the pointer has moved off
        ' it.
        Mouse.Capture(TitleButtonLabel)
        e.Handled = True
    End Sub

    Private Sub TitleButtonLabel_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        Mouse.Capture(Nothing)
        ' A release without a recorded press, such as one after leaving the control, raises
        ' nothing.
        If _buttonClickStarted Then
            _buttonClickStarted = False
            RaiseEvent ButtonClicked(Me, New RoutedEventArgs())
        End If
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        ' Capture is released only when the button holds it, leaving capture taken by other
        ' elements untouched.
        If _buttonClickStarted AndAlso Mouse.Captured Is TitleButtonLabel Then
            Mouse.Capture(Nothing)
        End If
        ' Clearing the flag cancels the pending click, so a later release does not raise
        ' ButtonClicked.
        _buttonClickStarted = False
    End Sub

    ''' <summary>
    ''' Raises ButtonClicked directly, without the press and release pairing.
    ''' </summary>
    Private Sub RaiseButtonClicked()
        RaiseEvent ButtonClicked(Me, New RoutedEventArgs())
    End Sub

    ''' <summary>
    ''' Gives callers the same focus move that every mouse press performs.
    ''' </summary>
    Public Sub FocusContent()
        FocusField()
    End Sub

    Private Shared Sub OnShowButtonChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' TryCast with ?. makes the callback do nothing for objects of other types.
        Dim control = TryCast(d, TitledLabelButtoned)
        control?.ApplyButtonVisibility()
    End Sub

    Private Sub ApplyButtonVisibility()
        ' Before InitializeComponent has created the named parts, this returns early; the
        ' constructor's call applies the setting afterwards.
        If TitleButtonLabel Is Nothing OrElse TitleButtonColumn Is Nothing Then
            Return
        End If
        If ShowButton Then
            TitleButtonLabel.Visibility = Visibility.Visible
            ' A 42-pixel column when the button is shown; a width of 0 when hidden gives its space
            ' to the other columns.
            TitleButtonColumn.Width = New GridLength(42)
        Else
            TitleButtonLabel.Visibility = Visibility.Collapsed
            TitleButtonColumn.Width = New GridLength(0)
        End If
    End Sub

    Private Sub FocusField()
        ' Sets logical focus within this control's focus scope first, then keyboard focus.
        FocusManager.SetFocusedElement(Me, FieldBorder)
        Keyboard.Focus(FieldBorder)
        FieldBorder.Focus()
        ' Focus is set again at Input priority, after the current mouse event finishes, so input
        ' processing that follows cannot leave focus elsewhere.
        Dispatcher.BeginInvoke(Sub()
                                    Keyboard.Focus(FieldBorder)
                                    FieldBorder.Focus()
                                End Sub, DispatcherPriority.Input)
    End Sub

End Class
