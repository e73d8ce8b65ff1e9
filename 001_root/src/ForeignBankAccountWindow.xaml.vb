' Modal dialog for entering or editing a foreign-currency bank account. Passing an existing
' account switches the title and the primary button text and fills the four text boxes. Enter
' moves focus from field to field and saves from the Swift box, while Escape, Cancel and Close end
' the dialog with a false result. Saving requires bank and account, and it writes into the passed
' object or a new one, which ResultAccount then exposes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ForeignBankAccountWindow
    Private ReadOnly EditingItem As BankAccountEditorResult
    Public ReadOnly Property ResultAccount As BankAccountEditorResult

    Public Sub New(Optional account As BankAccountEditorResult = Nothing)
        InitializeComponent()

        EditingItem = account
        If EditingItem IsNot Nothing Then
            TitleTextBlock.Text = "Уреди девизна сметка"
            SetPrimaryActionText("Зачувај")
            BankTextBox.Text = EditingItem.Bank
            AccountTextBox.Text = EditingItem.Account
            IbanTextBox.Text = EditingItem.IBAN
            SwiftTextBox.Text = EditingItem.Swift
        End If
    End Sub

    Private Sub SetPrimaryActionText(text As String)
        Dim button = FindSaveButton(Me)
        If button IsNot Nothing Then
            button.Content = text
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk of the visual tree returning the first Button in grid column 1 whose Width
    ''' is not 56; it returns Nothing when none matches, so the caller leaves the text unchanged.
    ''' </summary>
    Private Shared Function FindSaveButton(parent As DependencyObject) As Button
        If parent Is Nothing Then Return Nothing

        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim button = TryCast(child, Button)
            If button IsNot Nothing AndAlso Grid.GetColumn(button) = 1 Then
                If Not button.Width.Equals(56) Then
                    Return button
                End If
            End If

            Dim found = FindSaveButton(child)
            If found IsNot Nothing Then Return found
        Next

        Return Nothing
    End Function

    Private Sub ForeignBankAccountWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        BankTextBox.FocusContent()
    End Sub

    ''' <summary>
    ''' Marking the key handled keeps the focused text box from receiving Enter or Escape.
    ''' </summary>
    Private Sub ForeignBankAccountWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Escape Then
            e.Handled = True
            DialogResult = False
            Close()
            Return
        End If

        If e.Key = Key.Enter Then
            e.Handled = True
            If SwiftTextBox.IsKeyboardFocusWithin Then
                SaveButton_Click(Me, New RoutedEventArgs())
            Else
                Dim current = TryCast(Keyboard.FocusedElement, UIElement)
                current?.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
            End If
        End If
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(BankTextBox.Text) OrElse String.IsNullOrWhiteSpace(AccountTextBox.Text) Then
            StatusTextBlock.Text = "Внесете банка и банкарска сметка."
            Return
        End If

        ' In edit mode the caller's own object is changed in place and returned, so the caller
        ' sees the edits even without reading ResultAccount.
        Dim result = If(EditingItem, New BankAccountEditorResult())
        result.Bank = BankTextBox.Text.Trim()
        result.Account = AccountTextBox.Text.Trim()
        result.IBAN = IbanTextBox.Text.Trim()
        result.Swift = SwiftTextBox.Text.Trim()
        ' Every saved account is marked foreign with a fixed EUR currency, whatever it was before.
        result.IsForeign = True
        result.Currency = "EUR"

        ' Writes the auto-property's backing field, since ResultAccount is read-only; on cancel it
        ' stays Nothing.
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

    ''' <summary>
    ''' The window drags by its custom title bar, because DragMove is started from a left-button
    ''' press there.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        DragMove()
    End Sub
End Class
