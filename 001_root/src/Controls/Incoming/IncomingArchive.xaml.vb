' Lists incoming documents for a date range, filters them in memory by client and by archived
' state, and shows the items of the selected document in a second grid where only quantities,
' prices and taxes can be edited. InitializeContext stores the company and connection and starts
' RefreshArchive. RefreshArchive loads documents on a background task into _documents.
' ApplyFilters then builds sorted wrapper rows, binds them, and selects the first one, which binds
' that row's items through SelectDocumentCell and ShowDocumentItems. _archiveLoadVersion discards
' results from loads that a newer load has superseded. New, edit and PLT-print commands are raised
' as events for the host, while delete, archive, activate and item edits write to the database
' themselves and then reload or report status.
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Namespace Controls.Incoming
Partial Public Class IncomingArchive
    ''' <summary>
    ''' Falls back to today minus 30 days when the picker has no selection. The time part is dropped
    ''' and the kind is set to Unspecified, so the load receives a plain calendar date.
    ''' </summary>
    Private Function GetFromDate() As Date
        Dim selectedDate As Date = If(_fromDatePicker.SelectedDate, _
                                      Date.Today.AddDays(-30))
        Return Date.SpecifyKind(selectedDate.Date, DateTimeKind.Unspecified)
    End Function

    ''' <summary>
    ''' Falls back to today when nothing is picked, and strips time and kind the same way as the
    ''' start date.
    ''' </summary>
    Private Function GetToDate() As Date
        Dim selectedDate As Date = If(_toDatePicker.SelectedDate, _
                                      Date.Today)
        Return Date.SpecifyKind(selectedDate.Date, DateTimeKind.Unspecified)
    End Function

    ' Create the reusable date picker card used by the archive filter.
    Private ReadOnly _fromDatePicker As New DateCardPicker() With
    {
        .ShowLabel = False,
        .ValueFontSize = 13,
        .HorizontalAlignment = HorizontalAlignment.Stretch
    }

    ''' <summary>
    ''' Same settings as the start picker; the constructor places both pickers into their XAML host
    ''' controls.
    ''' </summary>
    Private ReadOnly _toDatePicker As New DateCardPicker() With
    {
        .ShowLabel = False,
        .ValueFontSize = 13,
        .HorizontalAlignment = HorizontalAlignment.Stretch
    }

    ' Gets raised when the user clicks the top-right NEW button.
    Public Event NewIncomingRequested As EventHandler

    ''' <summary>
    ''' Raised only by the domestic menu item; the NEW button and the foreign menu item both raise
    ''' NewIncomingRequested instead.
    ''' </summary>
    Public Event NewDomesticIncomingRequested As EventHandler

    ''' <summary>
    ''' Raised only by EditSelectedDocument, after the selected row has passed its forex type check.
    ''' </summary>
    Public Event EditIncomingRequested As EventHandler(Of IncomingArchiveEditRequestedEventArgs)

    ''' <summary>
    ''' Raised only for PLT rows that are not forex rows; forex rows are printed locally instead.
    ''' </summary>
    Public Event PrintPltRequested As EventHandler(Of IncomingArchivePrintRequestedEventArgs)

    ''' <summary>
    ''' Supplies the table prefix, the client list, Delete_Row and Update_Tables; loading and saving
    ''' both return early while this or _connection is Nothing.
    ''' </summary>
    Private _company As Company
    Private _connection As User_Connection
    ''' <summary>
    ''' Result of the last load that was still current when it finished; stays Nothing until then,
    ''' and ApplyFilters treats Nothing as an empty list.
    ''' </summary>
    Private _documents As DocumentXs
    ''' <summary>
    ''' Nothing means no client filter is applied.
    ''' </summary>
    Private _selectedClient As Client
    ''' <summary>
    ''' Cycled All, Active, Archived by the status button and read by ApplyFilters.
    ''' </summary>
    Private _activeStatus As ActiveStatus = ActiveStatus.All
    ''' <summary>
    ''' Incremented by each RefreshArchive call; a load applies its result only if its captured
    ''' value still equals this field.
    ''' </summary>
    Private _archiveLoadVersion As Integer
    ''' <summary>
    ''' The row whose items are bound to ItemsGrid and whose TotalsChanged is subscribed;
    ''' SaveEditedArchiveItem takes the table year from its document.
    ''' </summary>
    Private _shownItemsRow As IncomingArchiveDocumentRow

    ''' <summary>
    ''' Pickers can only be hosted after InitializeComponent has created the host controls. The
    ''' defaults give the last 30 days, and the summary is primed with an empty list so it reads
    ''' zero. No data is loaded until InitializeContext supplies a company and a connection.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        FromDatePickerHost.Content = _fromDatePicker
        ToDatePickerHost.Content = _toDatePicker
        _fromDatePicker.SelectedDate = Date.Today.AddDays(-30)
        _toDatePicker.SelectedDate = Date.Today
        UpdateStatusButton()
        UpdateClientButton()
        UpdateSummary(New List(Of IncomingArchiveDocumentRow))
    End Sub

    ''' <summary>
    ''' Loads only when both arguments are non-null; otherwise they are just stored, and
    ''' RefreshArchive keeps returning early until both are set.
    ''' </summary>
    Public Sub InitializeContext(company As Company, connection As User_Connection)
        _company = company
        _connection = connection

        If _company IsNot Nothing AndAlso _connection IsNot Nothing Then
            RefreshArchive()
        End If
    End Sub

    ''' <summary>
    ''' A WPF element can have only one parent, so the actions panel is first removed from its
    ''' current Panel before the caller places it elsewhere. The header rows are then collapsed to
    ''' zero height so no empty band remains, and the panel is restyled to sit right-aligned in the
    ''' host's header.
    ''' </summary>
    Public Function TakeHeaderControls() As UIElement
        Dim oldParent As Panel = TryCast(ArchiveActionsPanel.Parent, Panel)
        If oldParent IsNot Nothing Then
            oldParent.Children.Remove(ArchiveActionsPanel)
        End If

        HeaderBorder.Visibility = Visibility.Collapsed
        HeaderRow.Height = New GridLength(0)
        HeaderSpacerRow.Height = New GridLength(0)
        ArchiveActionsPanel.Margin = New Thickness(24, 0, 12, 0)
        ArchiveActionsPanel.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
        ArchiveActionsPanel.VerticalAlignment = System.Windows.VerticalAlignment.Center

        Return ArchiveActionsPanel
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: no row sets a status message, forex rows go to the local print
    ''' window, rows that are not PLT get an information box, and only PLT rows reach the host
    ''' through PrintPltRequested.
    ''' </summary>
    Public Sub RequestPrintSelectedPlt()
        Dim selectedRow As IncomingArchiveDocumentRow = GetSelectedRow()
        Dim selectedDocument As DocumentX = If(selectedRow Is Nothing, Nothing, selectedRow.Document)
        If selectedDocument Is Nothing Then
            StatusTextBlock.Text = "нема селектиран прием"
            Return
        End If

        If IsForexDocument(selectedRow) Then
            PrintSelectedDocument()
            Return
        End If

        If Not IsPltDocument(selectedRow) Then
            MessageBox.Show("Селектираниот прием не е ПЛТ.",
                            "Печатење ПЛТ",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        RaiseEvent PrintPltRequested(Me, New IncomingArchivePrintRequestedEventArgs(selectedDocument))
    End Sub

    ''' <summary>
    ''' Runs after every completed load and after each filter change, without querying the database;
    ''' it rebuilds the grid rows from the cached _documents each time.
    ''' </summary>
    Private Sub ApplyFilters()
        ' Filter the loaded DocumentX cache in memory.
        Dim filteredDocuments As IEnumerable(Of DocumentX) = If(_documents IsNot Nothing,
                                                                _documents.Items,
                                                                New List(Of DocumentX))

        ' Narrow the visible documents to the selected client.
        If _selectedClient IsNot Nothing Then
            filteredDocuments = filteredDocuments.Where(Function(document)
                                                            Return document.Client_ID = _selectedClient.ID
                                                        End Function)
        End If

        ' Active keeps documents whose Archived is null or False, Archived keeps only True, and
        ' All adds no condition.
        Select Case _activeStatus
            Case ActiveStatus.Active
                filteredDocuments = filteredDocuments.Where(Function(document)
                                                                Return Not document.Archived.HasValue OrElse
                                                                       Not document.Archived.Value
                                                            End Function)

            Case ActiveStatus.Archived
                filteredDocuments = filteredDocuments.Where(Function(document)
                                                                Return document.Archived.HasValue AndAlso
                                                                       document.Archived.Value
                                                            End Function)
        End Select

        ' Render newest first, then highest internal number within the day.
        Dim orderedDocuments As List(Of DocumentX) = filteredDocuments _
            .OrderByDescending(Function(document)
                                   ' Undated documents sort as Date.MinValue and end up last.
                                   ' Within one date, a missing Number counts as 0, so numbers 12,
                                   ' null and 7 on the same day render as 12, 7, null.
                                   Return If(document.Document_Date.HasValue, document.Document_Date.Value, Date.MinValue)
                               End Function) _
            .ThenByDescending(Function(document)
                                  Return document.Number.GetValueOrDefault()
                              End Function) _
            .ToList()

        ' Materialize wrapper rows so WPF always receives a concrete collection.
        Dim rows As List(Of IncomingArchiveDocumentRow) = orderedDocuments _
            .Select(Function(document) New IncomingArchiveDocumentRow(document)) _
            .ToList()

        ' Every call creates new wrapper objects, so rows bound earlier are replaced; selecting
        ' the first new row rebinds the items grid to a current wrapper.
        DocumentsGrid.ItemsSource = rows
        UpdateSummary(rows)

        ' Selecting the first row also shows its items; with no rows, the items grid is cleared
        ' and a status message explains the empty result.
        If rows.Count > 0 Then
            SelectDocumentCell(rows(0))
        Else
            ItemsGrid.ItemsSource = Nothing
            StatusTextBlock.Text = "нема приеми за избраниот филтер"
        End If
    End Sub

    ''' <summary>
    ''' Counts the rows and sums Amount_In; N2 formats with two decimals in the current culture, so
    ''' rows of 100, 250.5 and 0 give 3 and 350.50.
    ''' </summary>
    Private Sub UpdateSummary(rows As IList(Of IncomingArchiveDocumentRow))
        Dim amountIn As Decimal = rows.Sum(Function(row) row.Amount_In)
        SummaryTextBlock.Text = $"{rows.Count} приеми / {amountIn:N2}"
    End Sub

    ''' <summary>
    ''' Shows Short_Name unless it is null or whitespace, in which case Display_Name is shown.
    ''' </summary>
    Private Sub UpdateClientButton()
        If _selectedClient Is Nothing Then
            ClientFilterButton.Content = "сите клиенти"
        Else
            ClientFilterButton.Content = If(String.IsNullOrWhiteSpace(_selectedClient.Short_Name),
                                            _selectedClient.Display_Name,
                                            _selectedClient.Short_Name)
        End If

    End Sub

    ''' <summary>
    ''' Case Else covers ActiveStatus.All and any other value.
    ''' </summary>
    Private Sub UpdateStatusButton()
        Select Case _activeStatus
            Case ActiveStatus.Active
                StatusFilterButton.Content = "активни"

            Case ActiveStatus.Archived
                StatusFilterButton.Content = "архивирани"

            Case Else
                StatusFilterButton.Content = "активни + архивирани"
        End Select

    End Sub

    Private Function GetSelectedDocument() As DocumentX
        Dim selectedRow As IncomingArchiveDocumentRow = GetSelectedRow()
        Return If(selectedRow Is Nothing, Nothing, selectedRow.Document)
    End Function

    ''' <summary>
    ''' Tries three sources in order: the first selected cell, then CurrentItem, then
    ''' CurrentCell.Item. DataGridCellInfo is a structure, so CurrentCell always exists, but its
    ''' Item may be Nothing or not a document row, and then Nothing is returned.
    ''' </summary>
    Private Function GetSelectedRow() As IncomingArchiveDocumentRow
        Dim row As IncomingArchiveDocumentRow = Nothing

        If DocumentsGrid.SelectedCells.Count > 0 Then
            row = TryCast(DocumentsGrid.SelectedCells(0).Item, IncomingArchiveDocumentRow)
            If row IsNot Nothing Then
                Return row
            End If
        End If

        If DocumentsGrid.CurrentItem IsNot Nothing Then
            row = TryCast(DocumentsGrid.CurrentItem, IncomingArchiveDocumentRow)
            If row IsNot Nothing Then
                Return row
            End If
        End If

        row = TryCast(DocumentsGrid.CurrentCell.Item, IncomingArchiveDocumentRow)
        Return row
    End Function

    ''' <summary>
    ''' Replaces any selection with exactly one cell, defaulting to the first column, and makes that
    ''' cell current before showing the row's items. It returns without action when there is no row
    ''' or no columns, because a cell cannot be built without a column.
    ''' </summary>
    Private Sub SelectDocumentCell(row As IncomingArchiveDocumentRow,
                                   Optional column As DataGridColumn = Nothing)
        If row Is Nothing OrElse DocumentsGrid.Columns.Count = 0 Then
            Return
        End If

        Dim targetColumn As DataGridColumn = If(column, DocumentsGrid.Columns(0))
        Dim cellInfo As New DataGridCellInfo(row, targetColumn)

        DocumentsGrid.CurrentCell = cellInfo
        DocumentsGrid.SelectedCells.Clear()
        DocumentsGrid.SelectedCells.Add(cellInfo)
        ShowDocumentItems(row)
    End Sub

    ''' <summary>
    ''' The previous row is unsubscribed before the field is overwritten, so at most one row's
    ''' TotalsChanged is handled. If the same row is passed again, the handler is removed and added
    ''' back, which still leaves a single subscription. Passing Nothing clears the items grid.
    ''' </summary>
    Private Sub ShowDocumentItems(row As IncomingArchiveDocumentRow)
        If _shownItemsRow IsNot Nothing Then
            RemoveHandler _shownItemsRow.TotalsChanged, AddressOf SelectedDocumentTotalsChanged
        End If

        _shownItemsRow = row

        If row Is Nothing Then
            ItemsGrid.ItemsSource = Nothing
            Return
        End If

        AddHandler _shownItemsRow.TotalsChanged, AddressOf SelectedDocumentTotalsChanged
        ' Show every loaded item row under the selected document.
        ItemsGrid.ItemsSource = row.Items
        StatusTextBlock.Text = $"селектиран прием број {row.Document.Number}"
    End Sub

    ''' <summary>
    ''' Refreshes both grids so values recomputed by the row are redrawn. The summary is then
    ''' rebuilt from the rows currently in the document grid, keeping the count and total in step
    ''' with edited items.
    ''' </summary>
    Private Sub SelectedDocumentTotalsChanged(sender As Object, e As EventArgs)
        DocumentsGrid.Items.Refresh()
        ItemsGrid.Items.Refresh()

        Dim rows As List(Of IncomingArchiveDocumentRow) = DocumentsGrid.Items.OfType(Of IncomingArchiveDocumentRow)().ToList
        UpdateSummary(rows)
    End Sub

    ''' <summary>
    ''' The NEW button and the foreign menu item raise the same event; only the domestic menu item
    ''' uses its own event.
    ''' </summary>
    Private Sub NewIncomingButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent NewIncomingRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub NewDomesticMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent NewDomesticIncomingRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub NewForeignMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent NewIncomingRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub EditMenuItem_Click(sender As Object, e As RoutedEventArgs)
        EditSelectedDocument()
    End Sub

    Private Sub PrintMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RequestPrintSelectedPlt()
    End Sub

    Private Sub DeleteMenuItem_Click(sender As Object, e As RoutedEventArgs)
        DeleteSelectedDocument()
    End Sub

    Private Sub ArchiveMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ArchiveSelectedDocument()
    End Sub

    Private Sub ActivateMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ActivateSelectedDocument()
    End Sub

    ''' <summary>
    ''' Archive is enabled only for a selected document that is not archived, and activate only for
    ''' an archived one. A null Archived value counts as not archived.
    ''' </summary>
    Private Sub DocumentsContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        Dim selectedDocument As DocumentX = GetSelectedDocument()
        Dim hasSelection As Boolean = selectedDocument IsNot Nothing
        Dim isArchived As Boolean = hasSelection AndAlso selectedDocument.Archived.GetValueOrDefault(False)

        ArchiveDocumentMenuItem.IsEnabled = hasSelection AndAlso Not isArchived
        ActivateDocumentMenuItem.IsEnabled = hasSelection AndAlso isArchived
    End Sub

    Private Sub ReloadButton_Click(sender As Object, e As RoutedEventArgs)
        RefreshArchive()
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        DeleteSelectedDocument()
    End Sub

    ''' <summary>
    ''' Deleting needs both the UID and the document date, because the tables are split by year.
    ''' With prefix "c1_", the names become "c1_incomings_" and "c1_incoming_items_" followed by the
    ''' four-digit year of Document_Date. Both tables are handed to Delete_Row with the UID. The
    ''' list is reloaded only on success; an exception is shown in a warning box and the grid is
    ''' left as it was.
    ''' </summary>
    Private Sub DeleteSelectedDocument()
        Dim document As DocumentX = GetSelectedDocument()
        If document Is Nothing OrElse Not document.UID.HasValue Then
            Return
        End If

        If document.Document_Date Is Nothing Then
            Return
        End If

        ' Only the Да result continues; any other result returned by AskYesNo cancels the delete.
        If Main_Modul.AskYesNo($"Потврди бришење на прием број {document.Number}.",
                               "Бришење прием",
                               "Да, избриши",
                               "Не") <> AskResult.Да Then
            Return
        End If

        Try
            Dim documentsTable As String = $"{_company.Prefix}incomings_{document.Document_Date.Value.Year}"
            Dim itemsTable As String = $"{_company.Prefix}incoming_items_{document.Document_Date.Value.Year}"

            _company.Delete_Row(New List(Of String) From {documentsTable, itemsTable},
                                Nothing,
                                document.UID.Value)
            RefreshArchive()

        Catch ex As Exception
            MessageBox.Show(ex.Message,
                            "Грешка при бришење прием",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Editing is offered only for rows with Type_ID 2 or the label Девизна; other rows get an
    ''' information box and no event is raised.
    ''' </summary>
    Private Sub EditSelectedDocument()
        Dim selectedRow As IncomingArchiveDocumentRow = GetSelectedRow()
        Dim document As DocumentX = If(selectedRow Is Nothing, Nothing, selectedRow.Document)
        If document Is Nothing Then
            Return
        End If

        If selectedRow.Type_ID.GetValueOrDefault(0) <> 2 AndAlso selectedRow.Type_Label <> "Девизна" Then
            MessageBox.Show("Во моментов промена е поврзана само со девизна калкулација.",
                            "Промена на прием",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        RaiseEvent EditIncomingRequested(Me, New IncomingArchiveEditRequestedEventArgs(document))
    End Sub

    ''' <summary>
    ''' An already archived document only sets a status message. Otherwise the user must confirm,
    ''' and then the document archives itself.
    ''' </summary>
    Private Sub ArchiveSelectedDocument()
        Dim document As DocumentX = GetSelectedDocument()
        If document Is Nothing Then
            Return
        End If


        If document.Archived.GetValueOrDefault(False) Then
            StatusTextBlock.Text = "приемот е веќе архивиран"
            Return
        End If

        If Main_Modul.AskYesNo($"Потврди архивирање на прием број {document.Number}.",
                           "Архивирање прием",
                           "Да, архивирај",
                           "Не") <> AskResult.Да Then
            Return
        End If

        Try
            ' The result of Archive is converted with CBool. On True the list is reloaded; on
            ' False a warning is shown and the grid keeps its old state.
            If CBool(document.Archive()) Then
                RefreshArchive()
            Else
                MessageBox.Show("Приемот не е архивиран.",
                                "Архивирање прием",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message,
                            "Грешка при архивирање прием",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors archiving. A document that is not archived, including one with a null Archived
    ''' value, only gets a status message.
    ''' </summary>
    Private Sub ActivateSelectedDocument()
        Dim document As DocumentX = GetSelectedDocument()
        If document Is Nothing Then
            Return
        End If

        If Not document.Archived.GetValueOrDefault(False) Then
            StatusTextBlock.Text = "приемот е веќе активен"
            Return
        End If

        If Main_Modul.AskYesNo($"Потврди активирање на прием број {document.Number}.",
                           "Активирање прием",
                           "Да, активирај",
                           "Не") <> AskResult.Да Then
            Return
        End If

        Try
            If document.Unarchive() Then
                RefreshArchive()
            Else
                MessageBox.Show("Приемот не е активиран.",
                                "Активирање прием",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message,
                            "Грешка при активирање прием",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Reached from RequestPrintSelectedPlt for forex rows and repeats the forex check itself. The
    ''' print window is modal and owned by the window hosting this control; if the control is not in
    ''' a window, GetWindow returns Nothing and the dialog has no owner.
    ''' </summary>
    Private Sub PrintSelectedDocument()
        Dim selectedRow As IncomingArchiveDocumentRow = GetSelectedRow()
        Dim document As DocumentX = If(selectedRow Is Nothing, Nothing, selectedRow.Document)
        If document Is Nothing Then
            Return
        End If

        ' The print window only handles forex receipts.
        If Not IsForexDocument(selectedRow) Then
            MessageBox.Show("Формата за печатење е подготвена за девизни калкулации.",
                            "Печатење",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)
            Return
        End If

        Dim printWindow As New ForexCalculationPrintWindow(document) With
            {
                .Owner = Window.GetWindow(Me)
            }
        printWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' A row counts as PLT by Type_ID 1, by the label ПЛТ, or by its Type value being
    ''' IncomingInvoice_PLT. A null Type_ID is read as 0 and matches no id, and a null row is never
    ''' PLT.
    ''' </summary>
    Private Shared Function IsPltDocument(row As IncomingArchiveDocumentRow) As Boolean
        If row Is Nothing Then
            Return False
        End If

        If row.Type_ID.GetValueOrDefault(0) = 1 OrElse row.Type_Label = "ПЛТ" Then
            Return True
        End If

        Return row.Type.HasValue AndAlso row.Type.Value = DocumentType.IncomingInvoice_PLT
    End Function

    ''' <summary>
    ''' Same three-way test for forex rows, using id 2, the label Девизна and
    ''' IncomingInvoiceForeign.
    ''' </summary>
    Private Shared Function IsForexDocument(row As IncomingArchiveDocumentRow) As Boolean
        If row Is Nothing Then
            Return False
        End If

        If row.Type_ID.GetValueOrDefault(0) = 2 OrElse row.Type_Label = "Девизна" Then
            Return True
        End If

        Return row.Type.HasValue AndAlso row.Type.Value = DocumentType.IncomingInvoiceForeign
    End Function

    ''' <summary>
    ''' Does nothing until a company is set. The client collection is created on first use and
    ''' re-read every time the dialog opens, and the current client is preselected. Each of the
    ''' three picker events closes the dialog. The undefined and all-clients choices both clear the
    ''' filter to Nothing, so both show every client's documents.
    ''' </summary>
    Private Sub ClientFilterButton_Click(sender As Object, e As RoutedEventArgs)
        If _company IsNot Nothing Then
            Dim applied As Boolean? = Nothing

            Dim picker As New ClientPickerControl() With {
                .AllowUndefinedSelection = True,
                .AllowAllClientsSelection = True
            }

            If _company.Clients Is Nothing Then
                _company.Clients = New Clients(_company)
            End If

            _company.Clients.Read(False)
            picker.LoadClients(_company.Clients.List)

            If _selectedClient IsNot Nothing Then
                picker.SelectClientById(_selectedClient.ID)
            End If

            Dim dialog As New Window With {
                .Title = "Селекција на клиент",
                .Width = 900,
                .Height = 620,
                .MinWidth = 760,
                .MinHeight = 520,
                .Content = picker,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Owner = Window.GetWindow(Me),
                .Background = Brushes.Transparent
            }

            AddHandler picker.ClientSelected, Sub(selectedClient As Client)
                                                  _selectedClient = selectedClient
                                                  applied = True
                                                  dialog.Close()
                                              End Sub

            AddHandler picker.UndefinedSelected, Sub()
                                                     _selectedClient = Nothing
                                                     applied = True
                                                     dialog.Close()
                                                 End Sub

            AddHandler picker.AllClientsSelected, Sub()
                                                      _selectedClient = Nothing
                                                      applied = True
                                                      dialog.Close()
                                                  End Sub

            dialog.ShowDialog()

            ' applied stays Nothing when the user closes the window without choosing, so the
            ' filter and the grid stay unchanged.
            If applied.HasValue AndAlso applied.Value Then
                UpdateClientButton()
                ApplyFilters()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each click advances the status filter one step and re-filters the cached documents without
    ''' reloading.
    ''' </summary>
    Private Sub StatusFilterButton_Click(sender As Object, e As RoutedEventArgs)
        Select Case _activeStatus
            Case ActiveStatus.All
                _activeStatus = ActiveStatus.Active

            Case ActiveStatus.Active
                _activeStatus = ActiveStatus.Archived

            Case Else
                _activeStatus = ActiveStatus.All
        End Select

        UpdateStatusButton()
        ApplyFilters()
    End Sub

    ''' <summary>
    ''' Keeps the items grid in step with the document grid; with no usable row, the items grid is
    ''' cleared and the old row's handler is removed.
    ''' </summary>
    Private Sub DocumentsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selectedRow As IncomingArchiveDocumentRow = GetSelectedRow()
        If selectedRow Is Nothing Then
            ShowDocumentItems(Nothing)
            Return
        End If

        ShowDocumentItems(selectedRow)
    End Sub

    ''' <summary>
    ''' Only the five editable bound properties may enter edit mode. Columns without a simple
    ''' binding path give Nothing, match none of the names, and are cancelled too.
    ''' </summary>
    Private Sub ItemsGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
        Dim propertyName As String = GetColumnBindingPath(e.Column)
        If propertyName <> "Quantity" AndAlso
           propertyName <> "Price_In" AndAlso
           propertyName <> "Price_Out" AndAlso
           propertyName <> "Tax_In" AndAlso
           propertyName <> "Tax_Out" Then

            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' CellEditEnding fires before the edited value reaches the row object. The save is therefore
    ''' queued at Background priority so it runs after the binding has updated the row; saving
    ''' directly here would write the old value. Cancelled edits are ignored.
    ''' </summary>
    Private Sub ItemsGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction <> DataGridEditAction.Commit Then
            Return
        End If

        Dim row As IncomingArchiveItemRow = TryCast(e.Row.Item, IncomingArchiveItemRow)
        Dim propertyName As String = GetColumnBindingPath(e.Column)
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return
        End If

        Dispatcher.BeginInvoke(New Action(Sub() SaveEditedArchiveItem(row, propertyName)),
                               System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Returns the path only for bound columns whose Binding is a plain Binding. A column bound to
    ''' "Price_In" gives "Price_In"; template columns and other binding kinds give Nothing.
    ''' </summary>
    Private Shared Function GetColumnBindingPath(column As DataGridColumn) As String
        Dim boundColumn As DataGridBoundColumn = TryCast(column, DataGridBoundColumn)
        Dim columnBinding As Binding = TryCast(If(boundColumn Is Nothing, Nothing, boundColumn.Binding), Binding)
        Return If(columnBinding Is Nothing OrElse columnBinding.Path Is Nothing, Nothing, columnBinding.Path.Path)
    End Function

    ''' <summary>
    ''' Writes a single column of one item row into the items table for the shown document's year.
    ''' It needs the context, a positive item ID, a dated document and a known column name, and
    ''' silently skips properties that have no column mapping. The value text comes from the row's
    ''' GetDatabaseValue. A Nothing or unsuccessful result is reported in both the status line and a
    ''' warning box.
    ''' </summary>
    Private Sub SaveEditedArchiveItem(row As IncomingArchiveItemRow,
                                      propertyName As String)
        If _company Is Nothing OrElse _connection Is Nothing OrElse _shownItemsRow Is Nothing Then
            Return
        End If

        If row.ID <= 0 Then
            StatusTextBlock.Text = "ставката нема валиден ID за запишување"
            Return
        End If

        Dim document As DocumentX = _shownItemsRow.Document
        If document Is Nothing OrElse document.Document_Date Is Nothing Then
            StatusTextBlock.Text = "приемот нема валиден датум за запишување"
            Return
        End If

        Dim columnName As String = GetItemColumnName(propertyName)
        If String.IsNullOrWhiteSpace(columnName) Then
            Return
        End If

        Try
            Dim itemsTable As String = $"{_company.Prefix}incoming_items_{document.Document_Date.Value.Year}"
            Dim value As String = row.GetDatabaseValue(propertyName)
            Dim result As Data_Out = _company.Update_Tables(New List(Of String) From {itemsTable},
                                                            row.ID,
                                                            Nothing,
                                                            New List(Of Insert_Pair) From {
                                                                New Insert_Pair(columnName, value)
                                                            })

            If result Is Nothing OrElse Not result.Success Then
                ' When the result or its Message is Nothing, a fixed failure text is used instead.
                Dim message As String = If(result?.Message, "неуспешно запишување")
                StatusTextBlock.Text = message
                MessageBox.Show(message,
                                "Грешка при запишување ставка",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning)
                Return
            End If

            StatusTextBlock.Text = $"запишана ставка {row.Code}"

        Catch ex As Exception
            StatusTextBlock.Text = "грешка при запишување ставка"
            MessageBox.Show(ex.Message,
                            "Грешка при запишување ставка",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the same five properties that ItemsGrid_BeginningEdit allows to their column names; any
    ''' other name gives Nothing and the save is skipped. A new editable column therefore needs an
    ''' entry in both places.
    ''' </summary>
    Private Shared Function GetItemColumnName(propertyName As String) As String
        Select Case propertyName
            Case "Quantity"
                Return "quantity"

            Case "Price_In"
                Return "price_in"

            Case "Price_Out"
                Return "price_out"

            Case "Tax_In"
                Return "tax_in"

            Case "Tax_Out"
                Return "tax_out"

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Walks up from the clicked element to its row; clicks outside rows, such as on headers or
    ''' empty space, keep default handling. Inside a row, the clicked cell is selected (or the first
    ''' column if no cell is found) and the event is marked handled, so the grid's own selection
    ''' logic never runs and a click always leaves exactly one selected cell.
    ''' </summary>
    Private Sub DocumentsGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then
            Return
        End If

        Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        Dim clickedColumn As DataGridColumn = If(cell Is Nothing, Nothing, cell.Column)
        SelectDocumentCell(TryCast(row.Item, IncomingArchiveDocumentRow), clickedColumn)
        Keyboard.Focus(DocumentsGrid)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Arrow keys are handled here so navigation always goes through SelectDocumentCell and updates
    ''' the items grid; other keys pass through. The move starts from the selected row, or the first
    ''' row if none is selected. Moves are clamped, so with 5 rows, Down on index 4 gives Min(4, 5),
    ''' which stays at 4.
    ''' </summary>
    Private Sub DocumentsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If DocumentsGrid.Items.Count = 0 OrElse DocumentsGrid.Columns.Count = 0 Then
            Return
        End If

        Dim row As IncomingArchiveDocumentRow = GetSelectedRow()
        If row Is Nothing Then
            row = TryCast(DocumentsGrid.Items(0), IncomingArchiveDocumentRow)
        End If

        Dim rowIndex As Integer = DocumentsGrid.Items.IndexOf(row)
        If rowIndex < 0 Then
            rowIndex = 0
        End If

        ' With no current column, navigation starts at column 0.
        Dim currentColumn As DataGridColumn = DocumentsGrid.CurrentCell.Column
        Dim columnIndex As Integer = If(currentColumn Is Nothing, 0, DocumentsGrid.Columns.IndexOf(currentColumn))
        If columnIndex < 0 Then
            columnIndex = 0
        End If

        Select Case e.Key
            Case Key.Down
                rowIndex = Math.Min(DocumentsGrid.Items.Count - 1, rowIndex + 1)

            Case Key.Up
                rowIndex = Math.Max(0, rowIndex - 1)

            Case Key.Right
                columnIndex = Math.Min(DocumentsGrid.Columns.Count - 1, columnIndex + 1)

            Case Key.Left
                columnIndex = Math.Max(0, columnIndex - 1)

            Case Else
                Return
        End Select

        Dim targetRow As IncomingArchiveDocumentRow = TryCast(DocumentsGrid.Items(rowIndex), IncomingArchiveDocumentRow)
        If targetRow IsNot Nothing Then
            SelectDocumentCell(targetRow, DocumentsGrid.Columns(columnIndex))
            DocumentsGrid.ScrollIntoView(targetRow, DocumentsGrid.Columns(columnIndex))
            Keyboard.Focus(DocumentsGrid)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the clicked cell before the context menu opens, so its Opened handler sees the
    ''' clicked document. The event is not marked handled, so the menu still opens.
    ''' </summary>
    Private Sub DocumentsGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then
            Return
        End If

        Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        Dim clickedColumn As DataGridColumn = If(cell Is Nothing, Nothing, cell.Column)
        SelectDocumentCell(TryCast(row.Item, IncomingArchiveDocumentRow), clickedColumn)
        Keyboard.Focus(DocumentsGrid)
    End Sub

    ''' <summary>
    ''' The search starts with the element itself, so a child that is already of type T is returned
    ''' unchanged. Nothing is returned when the chain ends without a match.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim current As DependencyObject = child

        While current IsNot Nothing
            Dim typedParent As T = TryCast(current, T)
            If typedParent IsNot Nothing Then
                Return typedParent
            End If

            current = GetParentObject(current)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' A FrameworkContentElement such as a Run is not a Visual, and VisualTreeHelper.GetParent
    ''' throws for it, so its logical Parent is used instead. Any other element that is not a Visual
    ''' or Visual3D ends the walk with Nothing.
    ''' </summary>
    Private Shared Function GetParentObject(source As DependencyObject) As DependencyObject
        If source Is Nothing Then
            Return Nothing
        End If

        Dim contentElement As FrameworkContentElement = TryCast(source, FrameworkContentElement)
        If contentElement IsNot Nothing Then
            Return contentElement.Parent
        End If

        If TypeOf source Is Visual OrElse TypeOf source Is Visual3D Then
            Return VisualTreeHelper.GetParent(source)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The connection, prefix and dates are captured on the UI thread before Task.Run, because the
    ''' background lambda must not touch the pickers. Each call takes a new version number. If load
    ''' 1 starts, then load 2 starts, and load 1 finishes first, load 1 sees 1 ≠ 2 and drops its
    ''' result, so only load 2 is applied.
    ''' </summary>
    Public Async Sub RefreshArchive()
        If _company Is Nothing OrElse _connection Is Nothing Then
            Return
        End If

        StatusTextBlock.Text = "се вчитуваат приемите"
        Dim loadVersion As Integer = _archiveLoadVersion + 1
        _archiveLoadVersion = loadVersion

        Dim fromDate As Date = GetFromDate()
        Dim toDate As Date = GetToDate()
        Try
            Dim currentConnection As User_Connection = _connection
            Dim prefix As String = _company.Prefix
            ' Table base names are passed without a year; the date range, zeros,
            ' DocumentType.IncomingInvoice_PLT, "document_date", True and an empty string go to
            ' Read unchanged.
            Dim documents As DocumentXs = Await Task.Run(Function()
                                                             Dim incomingDocuments As New DocumentXs(currentConnection,
                                                                                                    $"{prefix}incomings",
                                                                                                    $"{prefix}incoming_items")
                                                             incomingDocuments.Read(fromDate,
                                                                                    toDate,
                                                                                    0,
                                                                                    0,
                                                                                    DocumentType.IncomingInvoice_PLT,
                                                                                    0,
                                                                                    "document_date",
                                                                                    True,
                                                                                    "")
                                                             Return incomingDocuments
                                                         End Function)

            ' Await resumes on the WPF dispatcher, so this check and the updates below run on the
            ' UI thread.
            If loadVersion <> _archiveLoadVersion Then
                Return
            End If

            _documents = documents
            ApplyFilters()

        Catch ex As Exception
            ' Failures of superseded loads are dropped silently, like their results.
            If loadVersion <> _archiveLoadVersion Then
                Return
            End If

            StatusTextBlock.Text = "грешка при вчитување"
            Try
                ' The full exception text goes to a file in the current working directory; if
                ' writing fails, the error is ignored so the message box still appears.
                File.WriteAllText("incoming_archive_error.txt", ex.ToString())
            Catch
            End Try

            MessageBox.Show(ex.Message,
                            "Грешка при вчитување приеми",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning)
        End Try
    End Sub

End Class

End Namespace
