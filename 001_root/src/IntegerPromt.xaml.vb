' Modal WPF dialog for entering one whole number. Typing and pasting are filtered by building the
' text the box would hold after the edit. Only an optional minus followed by digits is accepted,
' with empty text and a lone minus allowed while editing. The step buttons add or subtract one and
' clamp at the Integer range. Submit parses the trimmed text. A valid number goes into ResultValue
' and closes with DialogResult True, otherwise an error is shown and the dialog stays open. Cancel
' clears ResultValue and closes with False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class IntegerPromt

    ''' <summary>
    ''' Holds a number only after Submit succeeds. Cancel resets it to Nothing.
    ''' </summary>
    Public Property ResultValue As Integer?

    Public Property PromptTitle As String
        Get
            Return TitleTextBlock.Text
        End Get
        Set(value As String)
            TitleTextBlock.Text = If(value, String.Empty)
        End Set
    End Property

    Public Property PromptMessage As String
        Get
            Return MessageTextBlock.Text
        End Get
        Set(value As String)
            MessageTextBlock.Text = If(value, String.Empty)
        End Set
    End Property

    Public Property OkText As String
        Get
            Return CType(OkButton.Content, String)
        End Get
        Set(value As String)
            OkButton.Content = If(value, "OK")
        End Set
    End Property

    Public Property CancelText As String
        Get
            Return CType(CancelButton.Content, String)
        End Get
        Set(value As String)
            CancelButton.Content = If(value, "Cancel")
        End Set
    End Property

    ''' <summary>
    ''' The getter reparses the current text, so it reflects the user's edits. It returns Nothing
    ''' for "", "-" or an out-of-range value such as "99999999999".
    ''' </summary>
    Public Property DefaultValue As Integer?
        Get
            Dim parsedValue As Integer

            If Integer.TryParse(ValueTextBox.Text.Trim(), parsedValue) Then
                Return parsedValue
            End If

            Return Nothing
        End Get
        Set(value As Integer?)
            ValueTextBox.Text = If(value.HasValue, value.Value.ToString(), String.Empty)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ValueTextBox.Focus()
        ValueTextBox.SelectAll()
        ' Keyboard.Focus gives the box keyboard focus in addition to the logical focus from
        ' Focus().
        Keyboard.Focus(ValueTextBox)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Submit()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Cancel()
    End Sub

    Private Sub DecrementButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        StepValue(-1)
    End Sub

    Private Sub IncrementButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        StepValue(1)
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Handled at window level, so Enter submits even when a button has focus.
        If e.Key = Key.Enter Then
            e.Handled = True
            Submit()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Cancel()
        End If
    End Sub

    Private Sub ValueTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Setting Handled rejects the keystroke. With "12" and the caret at 0, typing "-" gives
        ' "-12", which is kept, while typing "a" gives "a12", which is blocked.
        e.Handled = Not IsIntegerText(GetTextAfterInput(ValueTextBox, e.Text))
    End Sub

    Private Sub ValueTextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        ' Data with no text form is refused outright.
        If Not e.DataObject.GetDataPresent(GetType(String)) Then
            e.CancelCommand()
            Exit Sub
        End If

        Dim pastedText As String = CStr(e.DataObject.GetData(GetType(String)))

        If Not IsIntegerText(GetTextAfterInput(ValueTextBox, pastedText)) Then
            e.CancelCommand()
        End If
    End Sub

    Private Sub Submit()
        Dim parsedValue As Integer

        ' The input filter lets "", "-" and digit strings beyond the Integer range through, so
        ' parsing can still fail here.
        If Not Integer.TryParse(ValueTextBox.Text.Trim(), parsedValue) Then
            ErrorTextBlock.Text = "Enter a valid integer."
            ValueTextBox.Focus()
            ValueTextBox.SelectAll()
            Exit Sub
        End If

        ResultValue = parsedValue
        DialogResult = True
        Close()
    End Sub

    Private Sub Cancel()
        ResultValue = Nothing
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Builds the prospective text by removing the selection and then inserting at the selection
    ''' start. For "1234" with start 1, length 2 and input "9", the result is "194".
    ''' </summary>
    Private Shared Function GetTextAfterInput(textBox As TextBox, input As String) As String
        Dim currentText As String = If(textBox.Text, String.Empty)
        Dim selectionStart As Integer = textBox.SelectionStart
        Dim selectionLength As Integer = textBox.SelectionLength

        If selectionLength > 0 Then
            currentText = currentText.Remove(selectionStart, selectionLength)
        End If

        Return currentText.Insert(selectionStart, input)
    End Function

    Private Shared Function IsIntegerText(value As String) As Boolean
        ' Empty text and a lone minus are accepted, so the user can clear the box or start a
        ' negative number.
        If String.IsNullOrEmpty(value) OrElse value = "-" Then
            Return True
        End If

        Return Text.RegularExpressions.Regex.IsMatch(value, "^-?\d+$")
    End Function

    Private Sub StepValue(delta As Integer)
        Dim parsedValue As Integer

        ' Text that cannot be parsed ("", "-", overflow) is stepped from 0, so increment gives 1.
        If Not Integer.TryParse(ValueTextBox.Text.Trim(), parsedValue) Then
            parsedValue = 0
        End If

        ' The addition is done in Long, so Integer.MaxValue + 1 cannot overflow. The clamp keeps
        ' the result at 2147483647, and CInt then always succeeds.
        ValueTextBox.Text = CInt(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, CLng(parsedValue) + delta))).ToString()
        ValueTextBox.Focus()
        ValueTextBox.SelectAll()
    End Sub
End Class
