' Modal WPF dialog that asks for one line of text and returns it through the shared Prompt
' function. Prompt builds the window from its arguments and may fade, disable and hide the owner
' from the taskbar while the dialog runs. A Finally block puts the owner back. Confirm trims the
' text, keeps the dialog open on blank input unless AllowEmpty is set, and otherwise stores
' ResultText and closes with DialogResult True. Escape or the cancel button close with False, so
' Prompt returns Nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class InputString

    ''' <summary>
    ''' Only Confirm sets this, to the trimmed text, and Prompt reads it only after ShowDialog
    ''' returned True.
    ''' </summary>
    Public Property ResultText As String

    Public Property PromptTitle As String
        Get
            Return TitleTextBlock.Text
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so the text block never holds Nothing.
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

    Public Property InputTitle As String
        Get
            Return String.Empty
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property InputText As String
        Get
            Return InputTextBox.Text
        End Get
        Set(value As String)
            InputTextBox.Text = If(value, String.Empty)
        End Set
    End Property

    Public Property ConfirmText As String
        Get
            Return CType(ConfirmButton.Content, String)
        End Get
        Set(value As String)
            ' Nothing falls back to the same label that Prompt uses as its default.
            ConfirmButton.Content = If(value, "OK")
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
    ''' When False, Confirm rejects text that is empty or only whitespace after trimming.
    ''' </summary>
    Public Property AllowEmpty As Boolean

    Public Sub New()
        InitializeComponent()
        ' Focus is set in Loaded, after the window and its text box have been shown.
        AddHandler Me.Loaded, AddressOf InputString_Loaded
    End Sub

    Public Shared Function Prompt(
        owner As Window,
        title As String,
        message As String,
        inputTitle As String,
        Optional initialValue As String = "",
        Optional allowEmpty As Boolean = False,
        Optional confirmText As String = "OK",
        Optional cancelText As String = "Cancel",
        Optional hideOwner As Boolean = True
    ) As String

        ' Read before anything changes. The owner is faded and disabled only if it is present and
        ' visible. With hideOwner True and a hidden owner, only ShowInTaskbar is turned off.
        Dim shouldHideOwner As Boolean = hideOwner AndAlso owner IsNot Nothing AndAlso owner.IsVisible
        ' Snapshots restored in Finally. The fallback values for a Nothing owner are never
        ' applied, because the restore skips a Nothing owner.
        Dim ownerShowInTaskbar As Boolean = If(owner IsNot Nothing, owner.ShowInTaskbar, False)
        Dim ownerOpacity As Double = If(owner IsNot Nothing, owner.Opacity, 1.0R)
        Dim ownerEnabled As Boolean = If(owner IsNot Nothing, owner.IsEnabled, True)

        Dim form As New InputString With {
        .Owner = owner,
        .PromptTitle = title,
        .PromptMessage = message,
        .InputTitle = inputTitle,
        .InputText = initialValue,
        .AllowEmpty = allowEmpty,
        .ConfirmText = confirmText,
        .CancelText = cancelText
    }

        ' Finally restores the owner whether ShowDialog returns normally or throws.
        Try
            If owner IsNot Nothing AndAlso hideOwner Then
                owner.ShowInTaskbar = False

                If shouldHideOwner Then
                    owner.Opacity = 0.0R
                    owner.IsEnabled = False
                End If
            End If

            ' ShowDialog returns a nullable Boolean. It is True only when Confirm set
            ' DialogResult, and any other way of closing falls through to Return Nothing.
            If form.ShowDialog() = True Then
                Return form.ResultText
            End If
        Finally
            If owner IsNot Nothing AndAlso hideOwner Then
                If shouldHideOwner Then
                    owner.Opacity = ownerOpacity
                    owner.IsEnabled = ownerEnabled
                    ' Brings the owner back to the foreground after it was invisible and disabled.
                    owner.Activate()
                End If

                owner.ShowInTaskbar = ownerShowInTaskbar
            End If
        End Try

        ' Nothing marks a cancel. An accepted empty entry with allowEmpty returns an empty string
        ' instead.
        Return Nothing
    End Function

    Private Sub InputString_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        InputTextBox.Focus()
        ' Selecting the initial value lets the first keystroke replace it.
        If InputTextBox.Text.Length > 0 Then InputTextBox.SelectAll()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Confirm()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Confirm()
        ' The trimmed value is what gets returned, e.g. "  ab " yields "ab".
        Dim value As String = If(InputTextBox.Text, String.Empty).Trim()

        ' On failure a message is shown and the dialog stays open for another try.
        If Not AllowEmpty AndAlso String.IsNullOrWhiteSpace(value) Then
            StatusTextBlock.Text = "Внеси вредност."
            InputTextBox.Focus()
            Exit Sub
        End If

        ResultText = value
        ' Setting DialogResult on a modal window closes it, and ShowDialog returns True.
        Me.DialogResult = True
    End Sub

    Private Sub InputString_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            e.Handled = True
            Me.DialogResult = False
        End If

    End Sub

    Private Sub InputTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Plain Enter confirms. Shift+Enter is not handled here and passes on to the text box.
        If e.Key = Key.Enter AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.Shift Then
            e.Handled = True
            Confirm()
        ElseIf e.Key = Key.Escape Then
            e.Handled = True
            Me.DialogResult = False
        End If
    End Sub


    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left Then
            ' DragMove needs the left button held down, hence the check.
            Me.DragMove()
        End If
    End Sub
End Class
