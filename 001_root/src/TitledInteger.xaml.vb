' A captioned whole-number entry that keeps Value clamped between Minimum and Maximum and mirrors
' it in the string DisplayText shown by the text box. Typing, pasting, the step buttons and
' PageUp/PageDown all feed Value through CoerceIntegerValue, and a change to either limit clamps
' Value again. The IsSyncing flag stops the Value and DisplayText change callbacks from rewriting
' each other in a loop. Typed text updates Value at once, but the text itself is tidied only when
' focus leaves the box, through CommitText. Tab and Shift+Tab in the box can be sent to named
' elements of the window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class TitledInteger
    Inherits UserControl

    Public Shared ReadOnly TitleProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(Title),
                                                       GetType(String),
                                                       GetType(TitledInteger),
                                                       New PropertyMetadata(String.Empty))
    ''' <summary>
    ''' The caption column width defaults to a fixed 170 pixels.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(TitleWidth),
                                                       GetType(GridLength),
                                                       GetType(TitledInteger),
                                                       New PropertyMetadata(New GridLength(170)))
    ''' <summary>
    ''' Both limits share OnLimitChanged, so changing either one clamps Value again and refreshes
    ''' the text and the buttons.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(Minimum),
                                                       GetType(Integer),
                                                       GetType(TitledInteger),
                                                       New PropertyMetadata(0, AddressOf OnLimitChanged))
    Public Shared ReadOnly MaximumProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(Maximum),
                                                       GetType(Integer),
                                                       GetType(TitledInteger),
                                                       New PropertyMetadata(100, AddressOf OnLimitChanged))
    ''' <summary>
    ''' A plain binding on Value is two-way by default, so user edits reach the source. Bindings
    ''' call SetValue directly and skip the Value property setter, so bound values are clamped in
    ''' OnValueChanged instead.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(Value),
                                                       GetType(Integer),
                                                       GetType(TitledInteger),
                                                       New FrameworkPropertyMetadata(0,
                                                                                     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                                     AddressOf OnValueChanged))
    ''' <summary>
    ''' It holds the raw typed text, which can sit outside the limits until CommitText runs, such as
    ''' "150" with Maximum 100.
    ''' </summary>
    Public Shared ReadOnly DisplayTextProperty As DependencyProperty =
                           DependencyProperty.Register(NameOf(DisplayText),
                                                       GetType(String),
                                                       GetType(TitledInteger),
                                                       New FrameworkPropertyMetadata("0",
                                                                                     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                                     AddressOf OnDisplayTextChanged))

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsFormData),
        GetType(Boolean),
        GetType(TitledInteger),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Margin around the caption.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MinMargin),
        GetType(Thickness),
        GetType(TitledInteger),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Margin around the value.
    ''' </summary>
    Public Shared ReadOnly MaxMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MaxMargin),
        GetType(Thickness),
        GetType(TitledInteger),
        New PropertyMetadata(New Thickness(0)))

    Public Shared ReadOnly ContentMinWidthProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ContentMinWidth),
        GetType(Double),
        GetType(TitledInteger),
        New PropertyMetadata(0.0))

    Public Shared ReadOnly ContentMaxWidthProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ContentMaxWidth),
        GetType(Double),
        GetType(TitledInteger),
        New PropertyMetadata(Double.PositiveInfinity))

    ''' <summary>
    ''' When set, PageUp and PageDown in the entry step the value by StepFast.
    ''' </summary>
    Public Shared ReadOnly FastStepProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(FastStep),
        GetType(Boolean),
        GetType(TitledInteger),
        New PropertyMetadata(False))

    ''' <summary>
    ''' This is the step size for PageUp and PageDown, used only when FastStep is True. The key
    ''' supplies the sign, so PageDown with 10 subtracts 10.
    ''' </summary>
    Public Shared ReadOnly StepFastProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(StepFast),
        GetType(Integer),
        GetType(TitledInteger),
        New PropertyMetadata(10))

    ''' <summary>
    ''' Name of the element in the window that Tab in the entry moves to.
    ''' </summary>
    Public Shared ReadOnly NextControlProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(NextControl),
        GetType(String),
        GetType(TitledInteger),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Name of the element in the window that Shift+Tab in the entry moves to.
    ''' </summary>
    Public Shared ReadOnly PreviousControlProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(PreviousControl),
        GetType(String),
        GetType(TitledInteger),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Space between the caption and the entry.
    ''' </summary>
    Public Shared ReadOnly Title_ContentSeparatorProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Title_ContentSeparator),
        GetType(Double),
        GetType(TitledInteger),
        New PropertyMetadata(0.0, AddressOf OnTitle_ContentSeparatorChanged))

    ''' <summary>
    ''' It is set while Value or DisplayText is being written from the other, so the matching change
    ''' callback returns early instead of writing back.
    ''' </summary>
    Private IsSyncing As Boolean

    Public Sub New()
        InitializeComponent()
        ' This runs after InitializeComponent so the buttons exist. It turns the default Value 0
        ' into the text "0" and disables the decrement button, because 0 equals the default
        ' Minimum.
        SyncTextFromValue()
    End Sub

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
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

    Public Property Minimum As Integer
        Get
            Return CInt(GetValue(MinimumProperty))
        End Get
        Set(value As Integer)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return CInt(GetValue(MaximumProperty))
        End Get
        Set(value As Integer)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return CInt(GetValue(ValueProperty))
        End Get
        Set(value As Integer)
            ' The setter clamps before storing, so Value = 150 with Maximum 100 stores 100, and
            ' the callback then has nothing left to clamp.
            SetValue(ValueProperty, CoerceIntegerValue(value))
        End Set
    End Property

    Public Property DisplayText As String
        Get
            Return CStr(GetValue(DisplayTextProperty))
        End Get
        Set(value As String)
            SetValue(DisplayTextProperty, value)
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

    Public Property ContentMinWidth As Double
        Get
            Return CDbl(GetValue(ContentMinWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ContentMinWidthProperty, value)
        End Set
    End Property

    Public Property ContentMaxWidth As Double
        Get
            Return CDbl(GetValue(ContentMaxWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ContentMaxWidthProperty, value)
        End Set
    End Property

    Public Property FastStep As Boolean
        Get
            Return CBool(GetValue(FastStepProperty))
        End Get
        Set(value As Boolean)
            SetValue(FastStepProperty, value)
        End Set
    End Property

    Public Property StepFast As Integer
        Get
            Return CInt(GetValue(StepFastProperty))
        End Get
        Set(value As Integer)
            SetValue(StepFastProperty, value)
        End Set
    End Property

    Public Property NextControl As String
        Get
            Return CStr(GetValue(NextControlProperty))
        End Get
        Set(value As String)
            SetValue(NextControlProperty, value)
        End Set
    End Property

    Public Property PreviousControl As String
        Get
            Return CStr(GetValue(PreviousControlProperty))
        End Get
        Set(value As String)
            SetValue(PreviousControlProperty, value)
        End Set
    End Property

    Public Property Title_ContentSeparator As Double
        Get
            Return CDbl(GetValue(Title_ContentSeparatorProperty))
        End Get
        Set(value As Double)
            SetValue(Title_ContentSeparatorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This is the public way to move keyboard focus into the number box. Selecting all lets the
    ''' next keystroke replace the whole number.
    ''' </summary>
    Public Sub FocusContent()
        ContentTextBox.Focus()
        ContentTextBox.SelectAll()
    End Sub

    Private Shared Sub OnLimitChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim targetControl = TryCast(d, TitledInteger)
        If targetControl Is Nothing Then
            Return
        End If

        ' When the limits cross, Maximum is raised to Minimum so the clamp range stays non-empty.
        ' This assignment re-enters OnLimitChanged once more, now with consistent limits. For
        ' example, raising Minimum from 0 to 150 with Maximum 100 gives Maximum 150.
        If targetControl.Maximum < targetControl.Minimum Then
            targetControl.Maximum = targetControl.Minimum
        End If

        ' Value is clamped again against the new limits, and the text and button states are
        ' rewritten even when Value did not change.
        targetControl.Value = targetControl.CoerceIntegerValue(targetControl.Value)
        targetControl.SyncTextFromValue()
        targetControl.RefreshButtons()
    End Sub

    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim targetControl = TryCast(d, TitledInteger)
        ' The callback is skipped while IsSyncing is set, that is, while Value is being set from
        ' typed text, so the user's text is not replaced during typing.
        If targetControl Is Nothing OrElse targetControl.IsSyncing Then
            Return
        End If

        ' An out-of-range value from a binding is written back clamped. That assignment re-enters
        ' this callback, which then syncs the text. With Maximum 100, a bound 150 becomes 100 and
        ' the text shows "100".
        Dim coercedValue = targetControl.CoerceIntegerValue(CInt(e.NewValue))
        If coercedValue <> CInt(e.NewValue) Then
            targetControl.Value = coercedValue
            Return
        End If

        targetControl.SyncTextFromValue()
        targetControl.RefreshButtons()
    End Sub

    Private Shared Sub OnDisplayTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim targetControl = TryCast(d, TitledInteger)
        If targetControl Is Nothing OrElse targetControl.IsSyncing Then
            Return
        End If

        ' Empty or blank text is ignored so that clearing the box does not move Value. CommitText
        ' puts the text back when focus leaves.
        Dim text = If(TryCast(e.NewValue, String), String.Empty)
        If String.IsNullOrWhiteSpace(text) Then
            Return
        End If

        Dim parsedValue As Integer
        ' Text that fails to parse, such as a number past Integer.MaxValue, leaves Value
        ' unchanged.
        If Integer.TryParse(text, parsedValue) Then
            ' The typed text is left as it is until focus leaves; only Value and the buttons follow.
            targetControl.IsSyncing = True
            ' IsSyncing makes OnValueChanged return early, so the text keeps what was typed. The
            ' buttons are refreshed here because that callback skipped them. With Minimum 10,
            ' typing "5" sets Value to 10 while the box still shows "5".
            targetControl.Value = targetControl.CoerceIntegerValue(parsedValue)
            targetControl.IsSyncing = False
            targetControl.RefreshButtons()
        End If
    End Sub

    Private Shared Sub OnTitle_ContentSeparatorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim targetControl = TryCast(d, TitledInteger)
        ' The callback returns quietly if the named panel is missing. A default value does not
        ' trigger a change callback, so the default 0 never reaches this line.
        If targetControl Is Nothing OrElse targetControl.TitlePanel Is Nothing Then Return

        targetControl.TitlePanel.Padding = New Thickness(0, 0, targetControl.Title_ContentSeparator, 0)
    End Sub

    Private Sub TitlePanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Clicking the caption moves focus into the number box.
        FocusContent()
    End Sub

    Private Sub ContentTextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        ContentTextBox.SelectAll()
    End Sub

    Private Sub ContentTextBox_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        ' Leaving the box is where typed text is committed and tidied.
        CommitText()
    End Sub

    Private Sub ContentTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' A keystroke is rejected when the text it would produce is not digits only. A minus sign
        ' or a decimal point is therefore refused, so negative numbers cannot be typed in.
        e.Handled = Not IsIntegerText(GetTextAfterInput(e.Text))
    End Sub

    Private Sub ContentTextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        ' Clipboard content that is not text is refused. Pasted text is checked the same way as
        ' typed text, against the full text the box would then hold.
        If Not e.DataObject.GetDataPresent(GetType(String)) Then
            e.CancelCommand()
            Return
        End If

        Dim pastedText = CStr(e.DataObject.GetData(GetType(String)))
        If Not IsIntegerText(GetTextAfterInput(pastedText)) Then
            e.CancelCommand()
        End If
    End Sub

    Private Sub ContentTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.PageUp, Key.PageDown
                ' Without FastStep, the key is left to the text box's default handling.
                If Not FastStep Then Return
                ' The text is committed first so that stepping starts from what was typed. With
                ' Value 40, typed "45", StepFast 10 and PageUp, the result is 55.
                CommitText()
                StepValue(If(e.Key = Key.PageUp, StepFast, -StepFast))
                e.Handled = True
            Case Key.Tab
                ' Shift picks PreviousControl. If no name is set, or the window has no element by
                ' that name, the handler returns without marking the key handled, and normal Tab
                ' navigation runs.
                Dim targetName = If(Keyboard.Modifiers.HasFlag(ModifierKeys.Shift), PreviousControl, NextControl)
                If String.IsNullOrEmpty(targetName) Then Return
                Dim target = TryCast(Window.GetWindow(Me)?.FindName(targetName), UIElement)
                If target Is Nothing Then Return
                ' The text is committed before focus moves. A target that cannot take focus
                ' itself, such as a panel, passes focus to its first focusable descendant.
                CommitText()
                If target.Focusable Then
                    target.Focus()
                Else
                    target.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
                End If
                ' Marking the key handled stops the default Tab navigation from moving focus a
                ' second time.
                e.Handled = True
        End Select
    End Sub

    Private Sub DecrementButton_Click(sender As Object, e As RoutedEventArgs)
        StepValue(-1)
    End Sub

    Private Sub IncrementButton_Click(sender As Object, e As RoutedEventArgs)
        StepValue(1)
    End Sub

    Private Sub StepValue(delta As Integer)
        ' The stepped value is clamped, so an increment at Maximum leaves Value unchanged. Focus
        ' then goes back to the box with the text selected.
        Value = CoerceIntegerValue(Value + delta)
        FocusContent()
    End Sub

    Private Sub CommitText()
        Dim parsedValue As Integer
        ' Text that cannot be parsed, including empty text and digits past Integer.MaxValue, is
        ' replaced with the current Value.
        If Not Integer.TryParse(DisplayText, parsedValue) Then
            SyncTextFromValue()
            Return
        End If

        ' Parsed text is clamped and then written back, so "150" with Maximum 100 becomes "100",
        ' and "007" becomes "7".
        Value = CoerceIntegerValue(parsedValue)
        SyncTextFromValue()
    End Sub

    Private Function CoerceIntegerValue(value As Integer) As Integer
        ' The value is clamped into the range from Minimum to Maximum: with 10 and 20, an input of
        ' 5 gives 10 and 25 gives 20. OnLimitChanged keeps Maximum from falling below Minimum.
        Return Math.Max(Minimum, Math.Min(Maximum, value))
    End Function

    Private Sub SyncTextFromValue()
        ' IsSyncing stops OnDisplayTextChanged from parsing the text just produced.
        IsSyncing = True
        DisplayText = Value.ToString()
        IsSyncing = False
        RefreshButtons()
    End Sub

    Private Sub RefreshButtons()
        ' Nothing happens while the named buttons do not exist.
        If DecrementButton Is Nothing OrElse IncrementButton Is Nothing Then
            Return
        End If

        ' Each button is disabled once Value sits at the limit in its direction, so Value equal to
        ' Maximum disables the increment button.
        DecrementButton.IsEnabled = Value > Minimum
        IncrementButton.IsEnabled = Value < Maximum
    End Sub

    Private Function GetTextAfterInput(input As String) As String
        ' This builds the text the box would hold once the input replaces the current selection.
        ' For example, "123" with "2" selected and "9" typed gives "193".
        Dim currentText = If(ContentTextBox.Text, String.Empty)
        If ContentTextBox.SelectionLength > 0 Then
            currentText = currentText.Remove(ContentTextBox.SelectionStart, ContentTextBox.SelectionLength)
        End If

        Return currentText.Insert(ContentTextBox.SelectionStart, input)
    End Function

    Private Shared Function IsIntegerText(value As String) As Boolean
        ' Empty text counts as valid, so an input that leaves the box empty is allowed.
        If String.IsNullOrEmpty(value) Then
            Return True
        End If

        For Each ch In value
            ' Any character that is not a decimal digit, including '-' and '+', makes the whole
            ' string fail.
            If Not Char.IsDigit(ch) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
