' Dialog that creates or edits a domestic bank account. Given an existing BankAccountEditorResult,
' it prefills the fields and relabels the title and save button; otherwise it starts empty. Saving
' requires bank and account text, writes trimmed values with a fixed MKD currency, and exposes the
' object through ResultAccount with DialogResult True. Escape, Cancel and Close all end with
' DialogResult False. Enter moves focus forward, except in the note field, where it saves.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input

Partial Public Class DomesticBankAccountWindow
    Inherits Window

    ''' <summary>
    ''' When set, saving mutates this same instance instead of creating a new one.
    ''' </summary>
    Private ReadOnly EditingItem As BankAccountEditorResult
    Private _ResultAccount As BankAccountEditorResult

    Public ReadOnly Property ResultAccount As BankAccountEditorResult
        Get
            Return _ResultAccount
        End Get
    End Property

    Public Sub New(Optional account As BankAccountEditorResult = Nothing)
        InitializeComponent()

        EditingItem = account
        If EditingItem IsNot Nothing Then
            TitleTextBlock.Text = "Уреди денарска сметка"
            SetPrimaryActionText("Зачувај")
            BankTextBox.Text = EditingItem.Bank
            AccountTextBox.Text = EditingItem.Account
            NoteTextBox.Text = EditingItem.Note
        End If
    End Sub

    Private Sub SetPrimaryActionText(text As String)
        Dim saveButton = FindSaveButton(Me)
        If saveButton IsNot Nothing Then
            saveButton.Content = text
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search for the first Button in grid column 1 whose Width is not 56. A skipped
    ''' button's own children are still searched.
    ''' </summary>
    Private Shared Function FindSaveButton(parent As DependencyObject) As Button
        If parent Is Nothing Then Return Nothing
        For index As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, index)
            Dim button = TryCast(child, Button)
            If button IsNot Nothing AndAlso Grid.GetColumn(button) = 1 Then
                If Not button.Width.Equals(56) Then
                    Return button
                End If
            End If
            Dim nested = FindSaveButton(child)
            If nested IsNot Nothing Then Return nested
        Next
        Return Nothing
    End Function


    Private Sub DomesticBankAccountWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        BankTextBox.FocusContent()
    End Sub

    Private Sub DomesticBankAccountWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Escape Then
            ' Marking the key handled keeps Escape and Enter from reaching the focused control.
            e.Handled = True
            DialogResult = False
            Close()
            Exit Sub
        End If

        If e.Key = Key.Enter Then
            e.Handled = True
            ' Enter in the note box saves; anywhere else it acts like Tab and moves to the next
            ' focusable element.
            If NoteTextBox.IsKeyboardFocusWithin Then
                SaveButton_Click(Me, New RoutedEventArgs())
            Else
                Dim elementWithFocus = TryCast(Keyboard.FocusedElement, UIElement)
                If elementWithFocus IsNot Nothing Then
                    elementWithFocus.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                End If
            End If
        End If
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(BankTextBox.Text) OrElse String.IsNullOrWhiteSpace(AccountTextBox.Text) Then
            StatusTextBlock.Text = "Внесете банка и банкарска сметка."
            Return
        End If

        ' For an edit, the caller's object is changed in place and also returned as ResultAccount.
        Dim result = If(EditingItem, New BankAccountEditorResult())
        result.Bank = BankTextBox.Text.Trim()
        result.Account = AccountTextBox.Text.Trim()
        result.Note = NoteTextBox.Text.Trim()
        ' Forced for every save, overriding any foreign flag or currency already on an edited
        ' item.
        result.IsForeign = False
        result.Currency = "MKD"
        ' ResultAccount is set only here, so a cancelled dialog leaves it Nothing.
        _ResultAccount = result
        DialogResult = True
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Lets the custom title bar move the borderless window while the left button is held.
        DragMove()
    End Sub

End Class
