' A modal WPF picker that lists one company's bank accounts, narrows them as the user types, and
' hands back the chosen account through SelectedBankAccount with DialogResult set to True. The
' constructor copies the company's accounts into an observable collection whose default view
' carries the text filter, and the grid, keyboard handlers and selection helpers all act on that
' filtered item list. Each filter change refreshes the view, selects the first visible row and
' updates the empty-state text. New domestic or foreign accounts come from child dialogs; each is
' registered on the company, then the list is reloaded and the new row selected by its account
' number. The window is clipped to a rounded region once its native handle exists and again on
' every resize.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop

''' <summary>
''' Plain data holder for the fields of one bank account entry, including whether it is foreign and
''' its currency.
''' </summary>
Public Class BankAccountEditorResult
    Public Property Bank As String
    Public Property Account As String
    Public Property IBAN As String
    Public Property Swift As String
    Public Property Note As String
    Public Property IsForeign As Boolean
    Public Property Currency As String
End Class

''' <summary>
''' Selects one company bank account from the grid.
''' </summary>
Partial Public Class BankAccountPickerWindow
    Inherits Window

    ''' <summary>
    ''' The constructor rejects Nothing here, so later methods use it without further checks.
    ''' </summary>
    Private ReadOnly _company As Company
    ''' <summary>
    ''' Given in device-independent units; ApplyRoundedWindowRegion doubles it and scales it by DPI
    ''' to get the corner ellipse diameter.
    ''' </summary>
    Private Const WindowCornerRadius As Integer = 24
    Private _BankAccounts As ObservableCollection(Of Bank_Account)
    ''' <summary>
    ''' The default view of _BankAccounts; the filter set on it in the constructor applies to every
    ''' binding that uses this default view.
    ''' </summary>
    Private _BankAccountsView As ICollectionView

    <DllImport("gdi32.dll", EntryPoint:="CreateRoundRectRgn")>
    Private Shared Function CreateRoundRectRgn(left As Integer, top As Integer, right As Integer, bottom As Integer, width As Integer, height As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowRgn")>
    Private Shared Function SetWindowRgn(hwnd As IntPtr, hRgn As IntPtr, redraw As Boolean) As Integer
    End Function

    Public ReadOnly Property BankAccounts As ObservableCollection(Of Bank_Account)
        Get
            Return _BankAccounts
        End Get
    End Property

    Public ReadOnly Property BankAccountsView As ICollectionView
        Get
            Return _BankAccountsView
        End Get
    End Property

    Public Property SelectedBankAccount As Bank_Account

    ''' <summary>
    ''' InitializeComponent runs first so FilterTextBox, AccountsGrid and EmptyStateText exist
    ''' before LoadBankAccounts selects rows, and the filter is attached before loading so the first
    ''' refresh already applies it.
    ''' </summary>
    Public Sub New(company As Company)
        InitializeComponent()

        If company Is Nothing Then Throw New ArgumentNullException(NameOf(company))

        _company = company
        _BankAccounts = New ObservableCollection(Of Bank_Account)
        _BankAccountsView = CollectionViewSource.GetDefaultView(BankAccounts)
        BankAccountsView.Filter = AddressOf BankAccountFilter
        ' Bindings in the window's markup resolve against this instance's public properties.
        DataContext = Me
        LoadBankAccounts()
        AddHandler Loaded, AddressOf BankAccountPickerWindow_Loaded
    End Sub

    Private Sub BankAccountPickerWindow_Loaded(sender As Object, e As RoutedEventArgs)
        FilterTextBox.FocusContent()
    End Sub

    ''' <summary>
    ''' The native window handle first exists here, so this is the earliest point the region can be
    ''' applied.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ApplyRoundedWindowRegion()
    End Sub

    ''' <summary>
    ''' The region has a fixed pixel size, so it must be rebuilt whenever the window is resized.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        ApplyRoundedWindowRegion()
    End Sub

    Private Sub ApplyRoundedWindowRegion()
        Dim source As HwndSource = TryCast(PresentationSource.FromVisual(Me), HwndSource)

        If source Is Nothing OrElse source.Handle = IntPtr.Zero Then
            Return
        End If

        ' M11 and M22 are the device scale factors; at 150 percent a 400 by 300 window becomes 600
        ' by 450 pixels and the diameter becomes CInt(24 × 2 × 1.5) = 72.
        Dim scaleX As Double = source.CompositionTarget.TransformToDevice.M11
        Dim scaleY As Double = source.CompositionTarget.TransformToDevice.M22
        Dim width As Integer = CInt(Math.Ceiling(ActualWidth * scaleX))
        Dim height As Integer = CInt(Math.Ceiling(ActualHeight * scaleY))

        ' Before the first layout ActualWidth and ActualHeight can be zero, and an empty region
        ' would hide the window.
        If width <= 0 OrElse height <= 0 Then
            Return
        End If

        Dim diameter As Integer = CInt(WindowCornerRadius * 2 * scaleX)
        ' The right and bottom edges are exclusive, so the +1 covers the last pixel row and
        ' column. Diameter is 2 × 24 = 48 at 100 percent scaling. After a successful SetWindowRgn
        ' the system owns the region handle.
        Dim region As IntPtr = CreateRoundRectRgn(0, 0, width + 1, height + 1, diameter, diameter)
        SetWindowRgn(source.Handle, region, True)
    End Sub

    ''' <summary>
    ''' Rebuilds the collection from the company's freshly reloaded list, so any earlier selection
    ''' is dropped and the first visible row is selected again.
    ''' </summary>
    Private Sub LoadBankAccounts()
        BankAccounts.Clear()

        ' Same lazy creation as EnsureBankAccounts.
        If _company.Bank_Accounts Is Nothing Then
            _company.Bank_Accounts = New Bank_Accounts(_company)
        End If

        _company.Bank_Accounts.Reload(True)

        For Each BankAccount As Bank_Account In _company.Bank_Accounts.List
            BankAccounts.Add(BankAccount)
        Next

        BankAccountsView.Refresh()
        SelectFirstRow()
        UpdateEmptyState()
    End Sub

    ''' <summary>
    ''' An empty or whitespace-only filter passes every account; otherwise a row passes when any of
    ''' six fields contains the trimmed text, ignoring case. The ID is matched as text, so typing 12
    ''' matches IDs 12, 112 and 120.
    ''' </summary>
    Private Function BankAccountFilter(value As Object) As Boolean
        Dim bankAccount As Bank_Account = TryCast(value, Bank_Account)

        If bankAccount Is Nothing Then Return False

        Dim filterText As String = If(FilterTextBox?.Text, "").Trim()

        If filterText.Length = 0 Then Return True

        Return ContainsText(bankAccount.ID.ToString(), filterText) OrElse
               ContainsText(bankAccount.Bank, filterText) OrElse
               ContainsText(bankAccount.Account, filterText) OrElse
               ContainsText(bankAccount.IBAN, filterText) OrElse
               ContainsText(bankAccount.Swift, filterText) OrElse
               ContainsText(bankAccount.Note, filterText)
    End Function

    ''' <summary>
    ''' A Nothing field is treated as empty, so it never matches a non-empty term.
    ''' </summary>
    Private Shared Function ContainsText(value As String, term As String) As Boolean
        Return If(value, "").IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Sub FilterTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Guards against text changes raised before the constructor has created the view.
        If BankAccountsView Is Nothing Then Return
        BankAccountsView.Refresh()
        SelectFirstRow()
        UpdateEmptyState()
    End Sub

    ''' <summary>
    ''' Arrow keys move the grid selection while focus stays in the text box, and Escape here closes
    ''' the window.
    ''' </summary>
    Private Sub FilterTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Down
                e.Handled = True
                MoveSelection(1)
            Case Key.Up
                e.Handled = True
                MoveSelection(-1)
            Case Key.Enter, Key.Return
                e.Handled = True
                CommitSelection()
            Case Key.Escape
                e.Handled = True
                Close()
        End Select
    End Sub

    ''' <summary>
    ''' Marking the keys handled stops the grid's own Enter and arrow handling; Escape here returns
    ''' focus to the filter instead of closing.
    ''' </summary>
    Private Sub AccountsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Down
                e.Handled = True
                MoveSelection(1)
            Case Key.Up
                e.Handled = True
                MoveSelection(-1)
            Case Key.Enter, Key.Return
                e.Handled = True
                CommitSelection()
            Case Key.Escape
                e.Handled = True
                FilterTextBox.FocusContent()
        End Select
    End Sub

    Private Sub AccountsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        CommitSelection()
    End Sub

    Private Sub SelectButton_Click(sender As Object, e As RoutedEventArgs)
        CommitSelection()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub NewDomesticAccountLabel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        e.Handled = True
        AddDomesticBankAccount()
    End Sub

    Private Sub NewForeignAccountLabel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        e.Handled = True
        AddForeignBankAccount()
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove is only valid while the left button is down.
        If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

    ''' <summary>
    ''' ShowDialog returns a nullable Boolean, so both False and Nothing count as a cancel.
    ''' Registration or reload errors are shown as a warning, and focus returns to the filter box on
    ''' every path.
    ''' </summary>
    Private Sub AddDomesticBankAccount()
        Dim AccountWindow As New DomesticBankAccountWindow(Nothing) With {
            .Owner = Me
        }

        If AccountWindow.ShowDialog() <> True OrElse AccountWindow.ResultAccount Is Nothing Then
            FilterTextBox.FocusContent()
            Return
        End If

        Try
            EnsureBankAccounts()
            _company.Bank_Accounts.Register_New(AccountWindow.ResultAccount.Bank,
                                                AccountWindow.ResultAccount.Account,
                                                AccountWindow.ResultAccount.Note)
            LoadBankAccounts()
            SelectBankAccountByAccount(AccountWindow.ResultAccount.Account)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Bank account", MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            FilterTextBox.FocusContent()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the domestic case, but IBAN and Swift are also passed to Register_New.
    ''' </summary>
    Private Sub AddForeignBankAccount()
        Dim AccountWindow As New ForeignBankAccountWindow(Nothing) With {
            .Owner = Me
        }

        If AccountWindow.ShowDialog() <> True OrElse AccountWindow.ResultAccount Is Nothing Then
            FilterTextBox.FocusContent()
            Return
        End If

        Try
            EnsureBankAccounts()
            _company.Bank_Accounts.Register_New(AccountWindow.ResultAccount.Bank,
                                                AccountWindow.ResultAccount.Account,
                                                AccountWindow.ResultAccount.IBAN,
                                                AccountWindow.ResultAccount.Swift,
                                                AccountWindow.ResultAccount.Note)
            LoadBankAccounts()
            SelectBankAccountByAccount(AccountWindow.ResultAccount.Account)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Bank account", MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            FilterTextBox.FocusContent()
        End Try
    End Sub

    ''' <summary>
    ''' Without a selected row nothing happens; setting DialogResult closes the modal window and
    ''' makes ShowDialog return True.
    ''' </summary>
    Private Sub CommitSelection()
        Dim Selected As Bank_Account = TryCast(AccountsGrid.SelectedItem, Bank_Account)

        If Selected Is Nothing Then Return

        SelectedBankAccount = Selected
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Items holds only the rows the filter lets through, so an empty filtered list clears the
    ''' selection instead.
    ''' </summary>
    Private Sub SelectFirstRow()
        If AccountsGrid Is Nothing OrElse AccountsGrid.Items.Count = 0 Then
            If AccountsGrid IsNot Nothing Then AccountsGrid.SelectedItem = Nothing
            Return
        End If

        AccountsGrid.SelectedIndex = 0
        AccountsGrid.ScrollIntoView(AccountsGrid.SelectedItem)
    End Sub
    Private Sub MoveSelection(offset As Integer)
        If AccountsGrid.Items.Count = 0 Then Return

        ' Clamps to the visible rows: with 5 rows and row 4 selected, Down gives Min(4, 5) = 4;
        ' with no selection (index -1), Up gives Max(0, -2) = 0.
        Dim NewIndex As Integer = Math.Max(0, Math.Min(AccountsGrid.Items.Count - 1, AccountsGrid.SelectedIndex + offset))
        AccountsGrid.SelectedIndex = NewIndex
        AccountsGrid.ScrollIntoView(AccountsGrid.SelectedItem)
    End Sub

    Private Sub EnsureBankAccounts()
        If _company.Bank_Accounts Is Nothing Then _company.Bank_Accounts = New Bank_Accounts(_company)
    End Sub

    ''' <summary>
    ''' Selects the first visible row whose account number matches ignoring case; if the filter
    ''' hides the new account, the first-row selection from LoadBankAccounts stays.
    ''' </summary>
    Private Sub SelectBankAccountByAccount(accountNumber As String)
        If String.IsNullOrWhiteSpace(accountNumber) Then Return

        For Each Item As Object In AccountsGrid.Items
            Dim BankAccount As Bank_Account = TryCast(Item, Bank_Account)

            If BankAccount IsNot Nothing AndAlso String.Equals(BankAccount.Account, accountNumber, StringComparison.OrdinalIgnoreCase) Then
                AccountsGrid.SelectedItem = BankAccount
                AccountsGrid.ScrollIntoView(BankAccount)
                Return
            End If

        Next
    End Sub

    ''' <summary>
    ''' The text shows both when the company has no accounts and when the filter hides all of them.
    ''' </summary>
    Private Sub UpdateEmptyState()
        If EmptyStateText Is Nothing Then Return

        If AccountsGrid Is Nothing OrElse AccountsGrid.Items.Count = 0 Then
            EmptyStateText.Visibility = Visibility.Visible
        Else
            EmptyStateText.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class
