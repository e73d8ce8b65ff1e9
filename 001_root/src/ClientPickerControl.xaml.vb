' Provides a filterable client list for choosing a client, with keyboard and button shortcuts that
' report the choice through events rather than a return value. Callers supply clients with
' LoadClients, which stores them in _allClients and marks the control ready. ApplyFilter then
' rebuilds ClientsPreview from that list on every filter text change and refreshes the empty-state
' text, the action buttons and the first-row selection. Text changes are ignored until LoadClients
' has run. Enter, F5, double-click and the Select button all go through CommitCurrentSelection,
' which picks the highlighted client or, failing that, asks for a new client named by the filter
' text.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Linq

Partial Public Class ClientPickerControl
    Inherits UserControl

    ''' <summary>
    ''' Full unfiltered client list that ApplyFilter reads on every rebuild; LoadClients replaces it
    ''' as a whole instead of editing it.
    ''' </summary>
    Private _allClients As New List(Of Client)()
    ''' <summary>
    ''' Set by LoadClients; until then FilterTextBox_TextChanged skips filtering, so text changes
    ''' before loading do not rebuild the preview from an empty list.
    ''' </summary>
    Private _ready As Boolean

    ''' <summary>
    ''' Carries the Client behind the selected row when a selection is committed.
    ''' </summary>
    Public Event ClientSelected(client As Client)
    Public Event UndefinedSelected()
    Public Event AllClientsSelected()
    ''' <summary>
    ''' Carries the trimmed filter text, which may be empty when raised by Insert or the New client
    ''' button but not when raised by CommitCurrentSelection.
    ''' </summary>
    Public Event NewClientRequested(suggestedName As String)

    ''' <summary>
    ''' Rows bound to ClientsGrid; every assignment runs OnClientsPreviewChanged, which refreshes
    ''' the empty-state text and the buttons.
    ''' </summary>
    Public Shared ReadOnly ClientsPreviewProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(ClientsPreview), GetType(ObservableCollection(Of ClientPickerPreviewItem)), GetType(ClientPickerControl),
            New PropertyMetadata(New ObservableCollection(Of ClientPickerPreviewItem)(), AddressOf OnClientsPreviewChanged)
            )
    ''' <summary>
    ''' Both option flags default to True and share one callback, which only re-evaluates button
    ''' visibility.
    ''' </summary>
    Public Shared ReadOnly AllowUndefinedSelectionProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(AllowUndefinedSelection), GetType(Boolean), GetType(ClientPickerControl),
            New PropertyMetadata(True, AddressOf OnSelectionOptionsChanged)
            )
    Public Shared ReadOnly AllowAllClientsSelectionProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(AllowAllClientsSelection), GetType(Boolean), GetType(ClientPickerControl),
            New PropertyMetadata(True, AddressOf OnSelectionOptionsChanged)
            )

    Public Property ClientsPreview As ObservableCollection(Of ClientPickerPreviewItem)
        Get
            Return CType(GetValue(ClientsPreviewProperty), ObservableCollection(Of ClientPickerPreviewItem))
        End Get
        Set(value As ObservableCollection(Of ClientPickerPreviewItem))
            SetValue(ClientsPreviewProperty, value)
        End Set
    End Property

    Public Property AllowUndefinedSelection As Boolean
        Get
            Return CBool(GetValue(AllowUndefinedSelectionProperty))
        End Get
        Set(value As Boolean)
            SetValue(AllowUndefinedSelectionProperty, value)
        End Set
    End Property

    Public Property AllowAllClientsSelection As Boolean
        Get
            Return CBool(GetValue(AllowAllClientsSelectionProperty))
        End Get
        Set(value As Boolean)
            SetValue(AllowAllClientsSelectionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no row is selected or the selected item is not a preview row.
    ''' </summary>
    Public ReadOnly Property SelectedPreview As ClientPickerPreviewItem
        Get
            Return TryCast(ClientsGrid.SelectedItem, ClientPickerPreviewItem)
        End Get
    End Property

    ''' <summary>
    ''' The state updates run before any clients load, so the empty-state text shows and Select
    ''' starts disabled; focusing the filter waits for the Loaded event.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        UpdateEmptyState()
        UpdateActionButtons()
        AddHandler Loaded, AddressOf ClientPickerControl_Loaded
    End Sub

    Public Sub LoadClients(clients As IEnumerable(Of Client))
        ' A null argument becomes an empty list; ToList copies the sequence, so later changes to
        ' the caller's collection do not affect filtering.
        _allClients = If(If(clients, Enumerable.Empty(Of Client)()).ToList(), New List(Of Client)())
        _ready = True
        ' Rebuilds with the current filter text, so text typed before loading is applied now.
        ApplyFilter()
    End Sub

    Public Sub ApplyLanguage(language As TranslateX.LanguageX)
        ' Each label is looked up in TranslateX by its source-language key; the ID column header
        ' stays literal.
        FilterWatermarkText.Text = TranslateX.TextTranslationData.Translate("пребарувај клиенти", language)
        NewClientButton.Content = TranslateX.TextTranslationData.Translate("Нов клиент", language)
        SelectButton.Content = TranslateX.TextTranslationData.Translate("Избери", language)
        UndefinedButton.Content = TranslateX.TextTranslationData.Translate("Неодреден", language)
        AllClientsButton.Content = TranslateX.TextTranslationData.Translate("Сите клиенти", language)
        EmptyStateText.Text = TranslateX.TextTranslationData.Translate("Нема клиенти", language)

        ' Headers are set by position, so the grid must define at least five columns in the order
        ' ID, client, phone, address, city; with fewer columns none is renamed.
        If ClientsGrid.Columns.Count >= 5 Then
            ClientsGrid.Columns(0).Header = "ID"
            ClientsGrid.Columns(1).Header = TranslateX.TextTranslationData.Translate("клиент", language)
            ClientsGrid.Columns(2).Header = TranslateX.TextTranslationData.Translate("телефон", language)
            ClientsGrid.Columns(3).Header = TranslateX.TextTranslationData.Translate("адреса", language)
            ClientsGrid.Columns(4).Header = TranslateX.TextTranslationData.Translate("град", language)
        End If
    End Sub

    ''' <summary>
    ''' Searches only the rows currently shown, so a client hidden by the filter is not selected,
    ''' and with no match the existing selection is kept.
    ''' </summary>
    Public Sub SelectClientById(clientId As Integer)
        Dim row = If(ClientsPreview IsNot Nothing,
                     ClientsPreview.FirstOrDefault(Function(x) x.SourceClient IsNot Nothing AndAlso x.SourceClient.ID = clientId),
                     Nothing)
        If row IsNot Nothing Then
            ClientsGrid.SelectedItem = row
            ClientsGrid.ScrollIntoView(row)
        End If
    End Sub

    Private Sub ClientPickerControl_Loaded(sender As Object, e As RoutedEventArgs)
        FocusFilter()
    End Sub

    Private Sub FocusFilter()
        FilterTextBox.Focus()
        ' Puts the caret after any existing text, so typing extends the filter instead of
        ' inserting at the start.
        FilterTextBox.CaretIndex = FilterTextBox.Text.Length
    End Sub

    Private Sub ApplyFilter()
        Dim filtered = New ObservableCollection(Of ClientPickerPreviewItem)()
        ' The filter is trimmed and lower-cased once, and names and addresses are lower-cased per
        ' client, which gives a case-insensitive substring match.
        Dim filter = (If(FilterTextBox.Text, String.Empty)).Trim().ToLowerInvariant()
        Dim source As IEnumerable(Of Client) = _allClients

        If filter <> String.Empty Then
            ' A client matches when the filter occurs in its display name or address, or equals
            ' its ID. For example, filter "12" matches ID 12 and any name containing "12", but not
            ' ID 123 unless its name or address contains "12".
            source = _allClients.Where(Function(client)
                                           Dim name = If(client.Display_Name, String.Empty)
                                           Dim address = If(client.Address, String.Empty)
                                           ' The ID test is exact string equality and is tried
                                           ' only when Main_Modul.IsNumeric accepts the filter;
                                           ' Number is not searched.
                                           Dim idMatch = Main_Modul.IsNumeric(filter) AndAlso client.ID.ToString() = filter
                                           Return name.ToLowerInvariant().Contains(filter) OrElse
                                                  address.ToLowerInvariant().Contains(filter) OrElse
                                                  idMatch
                                       End Function)
        End If

        ' The Where query is lazy, so the match runs here, once per client.
        For Each c As Client In source
            Dim addressParts As New List(Of String)
            If Not String.IsNullOrWhiteSpace(c.Address) Then addressParts.Add(c.Address.Trim())
            If Not String.IsNullOrWhiteSpace(c.Number) Then addressParts.Add(c.Number.Trim())
            ' Street and number are joined by one space with blank parts skipped: Address " Main
            ' St " and Number "5" give "Main St 5", and a blank address gives just "5".
            Dim combinedAddress = String.Join(" ", addressParts).Trim()

            filtered.Add(New ClientPickerPreviewItem With {
                .Id = c.ID.ToString(),
                .Client = c.Display_Name,
                .Phone = FirstNonEmpty(c.Phone, c.Phone1, c.Phone2),
                .Address = combinedAddress,
                .City = If(c.City, String.Empty),
                .SourceClient = c
            })
        Next

        ' Assigning a new collection instead of editing the old one is what fires
        ' OnClientsPreviewChanged; the two updates that follow repeat that work.
        ClientsPreview = filtered
        UpdateEmptyState()
        UpdateActionButtons()
        ' Selection comes last, after the grid has received the new rows.
        SelectFirstRow()
    End Sub

    ''' <summary>
    ''' With rows present, the selection is posted at Loaded priority so that it runs after the grid
    ''' has processed the new ItemsSource; otherwise the selection is cleared at once.
    ''' </summary>
    Private Sub SelectFirstRow()
        If ClientsGrid Is Nothing OrElse ClientsPreview Is Nothing OrElse ClientsPreview.Count = 0 Then
            ClientsGrid.SelectedItem = Nothing
            Return
        End If

        Dim firstRow = ClientsPreview(0)
        Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(
            Sub()
                If ClientsGrid Is Nothing OrElse ClientsPreview Is Nothing OrElse ClientsPreview.Count = 0 Then
                    Return
                End If

                ' Another filter pass may have replaced ClientsPreview before this callback runs;
                ' the Contains check stops a row from an older list from being selected.
                If ClientsPreview.Contains(firstRow) Then
                    ClientsGrid.SelectedItem = firstRow
                    ClientsGrid.ScrollIntoView(firstRow)
                End If
            End Sub))
    End Sub

    Private Shared Sub OnClientsPreviewChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = TryCast(d, ClientPickerControl)
        If picker Is Nothing Then Return
        picker.UpdateEmptyState()
        picker.UpdateActionButtons()
    End Sub

    Private Shared Sub OnSelectionOptionsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = TryCast(d, ClientPickerControl)
        If picker Is Nothing Then Return
        picker.UpdateActionButtons()
    End Sub

    Private Sub UpdateEmptyState()
        If EmptyStateText Is Nothing Then Return
        Dim itemsSource = ClientsPreview
        ' Shown when the preview is null or has no rows, and collapsed otherwise.
        EmptyStateText.Visibility = If(itemsSource Is Nothing OrElse itemsSource.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub UpdateActionButtons()
        ' Select is enabled whenever rows exist, even with none selected; in that case
        ' CommitCurrentSelection falls back to a new-client request.
        Dim hasRows = ClientsPreview IsNot Nothing AndAlso ClientsPreview.Count > 0
        If SelectButton IsNot Nothing Then
            SelectButton.IsEnabled = hasRows
        End If
        If UndefinedButton IsNot Nothing Then
            UndefinedButton.Visibility = If(AllowUndefinedSelection, Visibility.Visible, Visibility.Collapsed)
        End If
        If AllClientsButton IsNot Nothing Then
            AllClientsButton.Visibility = If(AllowAllClientsSelection, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Clamps the new index to the row range. With 10 rows, Down at index 9 stays at 9. Up with no
    ''' selection (index -1) gives -2, clamped to 0, and Down from -1 gives 0.
    ''' </summary>
    Private Sub MoveSelection(offset As Integer)
        If ClientsGrid.Items.Count = 0 Then Return
        Dim newIndex = Math.Max(0, Math.Min(ClientsGrid.Items.Count - 1, ClientsGrid.SelectedIndex + offset))
        ClientsGrid.SelectedIndex = newIndex
        ClientsGrid.ScrollIntoView(ClientsGrid.SelectedItem)
    End Sub

    ''' <summary>
    ''' Prefers the selected row's client. With no usable row, non-blank filter text becomes a
    ''' new-client request, and blank text does nothing.
    ''' </summary>
    Private Sub CommitCurrentSelection()
        Dim selected = SelectedPreview
        If selected IsNot Nothing AndAlso selected.SourceClient IsNot Nothing Then
            RaiseEvent ClientSelected(selected.SourceClient)
            Return
        End If

        Dim candidateName = (If(FilterTextBox.Text, String.Empty)).Trim()
        If candidateName <> String.Empty Then
            RaiseEvent NewClientRequested(candidateName)
        End If
    End Sub

    Private Sub FilterTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not _ready Then Return
        ApplyFilter()
    End Sub

    Private Sub FilterTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Down
                e.Handled = True
                MoveSelection(1)
            Case Key.Up
                e.Handled = True
                MoveSelection(-1)
            Case Key.Enter
                e.Handled = True
                CommitCurrentSelection()
            ' Escape first clears non-blank filter text; only an Escape on blank text raises
            ' AllClientsSelected, and only when that option is allowed.
            Case Key.Escape
                e.Handled = True
                If String.IsNullOrWhiteSpace(FilterTextBox.Text) Then
                    If AllowAllClientsSelection Then
                        RaiseEvent AllClientsSelected()
                    End If
                Else
                    FilterTextBox.Clear()
                End If
            ' F5 commits the same way Enter does.
            Case Key.F5
                e.Handled = True
                CommitCurrentSelection()
            Case Key.Insert
                e.Handled = True
                RaiseEvent NewClientRequested((If(FilterTextBox.Text, String.Empty)).Trim())
        End Select
    End Sub

    Private Sub ClientsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        CommitCurrentSelection()
    End Sub

    ''' <summary>
    ''' In the grid, Escape returns focus to the filter box and leaves the filter text unchanged.
    ''' </summary>
    Private Sub ClientsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                e.Handled = True
                CommitCurrentSelection()
            Case Key.Escape
                e.Handled = True
                FocusFilter()
            Case Key.Insert
                e.Handled = True
                RaiseEvent NewClientRequested((If(FilterTextBox.Text, String.Empty)).Trim())
        End Select
    End Sub

    ''' <summary>
    ''' Button state is refreshed on every selection change, although hasRows depends only on the
    ''' row count.
    ''' </summary>
    Private Sub ClientsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateActionButtons()
    End Sub

    Private Sub SelectButton_Click(sender As Object, e As RoutedEventArgs)
        CommitCurrentSelection()
    End Sub

    Private Sub UndefinedButton_Click(sender As Object, e As RoutedEventArgs)
        ' The event is raised only while the option is allowed, which matches the button's
        ' visibility rule.
        If AllowUndefinedSelection Then RaiseEvent UndefinedSelected()
    End Sub

    Private Sub AllClientsButton_Click(sender As Object, e As RoutedEventArgs)
        If AllowAllClientsSelection Then RaiseEvent AllClientsSelected()
    End Sub

    Private Sub NewClientButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent NewClientRequested((If(FilterTextBox.Text, String.Empty)).Trim())
    End Sub

    ''' <summary>
    ''' Returns the first value that is neither null nor whitespace, untrimmed; a null array or
    ''' all-blank values give an empty string.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values() As String) As String
        Return If(values Is Nothing, String.Empty,
                  If(values.FirstOrDefault(Function(value) Not String.IsNullOrWhiteSpace(value)), String.Empty))
    End Function
End Class
