' Screen for entering an incoming material invoice. The user picks a supplier through an event
' handled by the host, searches articles by code, supplier code, barcode or name, and enters a
' quantity and prices in linked net, gross and margin fields. Each entry becomes a row in a grid
' whose totals update as rows change. InitializeContext must run first with a company and
' connection; it loads articles and clients and sets the lot flags and tax mode. Registration
' builds a DocumentX from the grid rows, passes it to the company, raises IncomingRegistered and
' resets the form, while _selectedArticle ties the search box to the entry fields and two flags
' block re-entrant TextChanged handling.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Text.RegularExpressions
Imports TranslateX

Namespace Controls.Incoming
    Partial Public Class IncomingMaterialInvoice
        Inherits UserControl

        ''' <summary>
        ''' Set only by InitializeContext. While either is Nothing, registration returns early, and
        ''' article lookups return nothing while _company is Nothing.
        ''' </summary>
        Private _company As Company
        Private _connection As User_Connection

        ''' <summary>
        ''' Backing list for the article search popup; UpdateArticleSearchResults refills it and
        ''' HideArticleSearch empties it.
        ''' </summary>
        Private ReadOnly _articleResults As New ObservableCollection(Of IncomingArticlePreview)()
        ''' <summary>
        ''' Invoice lines shown in ItemsGrid and later converted to document items; its
        ''' CollectionChanged handler keeps the per-row PropertyChanged subscriptions and the totals
        ''' current.
        ''' </summary>
        Private ReadOnly _items As New ObservableCollection(Of IncomingInvoiceItemRow)()
        Private ReadOnly _documentDatePicker As New DateCardPicker() With {.ShowLabel = False, .ValueFontSize = 13, .HorizontalAlignment = HorizontalAlignment.Stretch}
        Private ReadOnly _expireDatePicker As New DateCardPicker() With {.ShowLabel = False, .ValueFontSize = 13, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ''' <summary>
        ''' The lot expiry picker can be edited from the keyboard, so Enter on its last date part
        ''' can add the line (see LotExpiryDatePicker_KeyUp).
        ''' </summary>
        Private ReadOnly _lotExpiryDatePicker As New DateCardPicker() With {.ShowLabel = False, .ValueFontSize = 13, .FocusMode = DateCardPickerFocusMode.FocusableEditable, .HorizontalAlignment = HorizontalAlignment.Stretch}
        ''' <summary>
        ''' Set through SetSelectedClient by the host; Nothing registers the document with client ID
        ''' 0.
        ''' </summary>
        Private _selectedClient As Client
        ''' <summary>
        ''' The article the entry fields belong to. It is cleared whenever the user edits the search
        ''' text and after a line is added.
        ''' </summary>
        Private _selectedArticle As Article
        ''' <summary>
        ''' True only while ApplyArticleRow writes the chosen name into the search box, so the
        ''' TextChanged handler does not clear the selection it has just made.
        ''' </summary>
        Private _isApplyingArticleSelection As Boolean
        ''' <summary>
        ''' Read by EntryField_TextChanged; SetEntryFieldText sets it around programmatic writes.
        ''' </summary>
        Private _isUpdatingEntryFields As Boolean

        ''' <summary>
        ''' Raised after a successful registration with the registered document, before the form is
        ''' reset.
        ''' </summary>
        Public Event IncomingRegistered(document As DocumentX)
        ''' <summary>
        ''' The control does not choose a client itself; the host handles this event and calls
        ''' SetSelectedClient or ClearSelectedClient.
        ''' </summary>
        Public Event ClientSelectionRequested As EventHandler

        Public Sub New()
            InitializeComponent()
            ' The pickers are created in code and placed into host content controls defined in the
            ' markup.
            DocumentDatePickerHost.Content = _documentDatePicker
            ExpireDatePickerHost.Content = _expireDatePicker
            LotExpiryDatePickerHost.Content = _lotExpiryDatePicker
            ArticleSearchGrid.ItemsSource = _articleResults
            ItemsGrid.ItemsSource = _items
            AddHandler ItemsGrid.Loaded, AddressOf ItemsGrid_Loaded
            AddHandler _items.CollectionChanged, AddressOf Items_CollectionChanged
            AddHandler _lotExpiryDatePicker.KeyUp, AddressOf LotExpiryDatePicker_KeyUp
            ' Both document dates start at today; the lot expiry stays empty until a lot-enabled
            ' article is chosen.
            _documentDatePicker.SelectedDate = Date.Today
            _expireDatePicker.SelectedDate = Date.Today
            _lotExpiryDatePicker.SelectedDate = Nothing
            ' Shows zero totals before any rows exist.
            UpdateTotals()
        End Sub

        ''' <summary>
        ''' Restyles the first Button found in the grid's visual tree with a plain bordered
        ''' template. The template holds only a Border, so the button shows no content. The handler
        ''' runs on Loaded because the grid's template parts do not exist before then.
        ''' </summary>
        Private Sub ItemsGrid_Loaded(sender As Object, e As RoutedEventArgs)
            Dim addButton = FindVisualChild(Of Button)(ItemsGrid)
            If addButton Is Nothing Then Return

            Dim visualTree As New FrameworkElementFactory(GetType(Border))
            visualTree.SetValue(Border.BackgroundProperty, New SolidColorBrush(Color.FromRgb(23, 49, 73)))
            visualTree.SetValue(Border.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(36, 80, 106)))
            visualTree.SetValue(Border.BorderThicknessProperty, New Thickness(0, 0, 1, 1))
            addButton.Template = New ControlTemplate(GetType(Button)) With {
                .VisualTree = visualTree
            }
        End Sub

        ''' <summary>
        ''' Depth-first search that tests each child and then searches its subtree before moving to
        ''' the next sibling, returning the first match in that order. Returns Nothing when no
        ''' element of type T exists.
        ''' </summary>
        Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
            If parent Is Nothing Then Return Nothing
            For index As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child = VisualTreeHelper.GetChild(parent, index)
                Dim match = TryCast(child, T)
                If match IsNot Nothing Then Return match
                match = FindVisualChild(Of T)(child)
                If match IsNot Nothing Then Return match
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Stores the context even when incomplete, but loads data only when both values are
        ''' present. Articles must be reloaded before ApplyArticleLotSettings, which writes flags
        ''' onto the loaded list.
        ''' </summary>
        Public Sub InitializeContext(company As Company, connection As User_Connection)
            _company = company
            _connection = connection
            If _company Is Nothing OrElse _connection Is Nothing Then Return
            If _company.Articles Is Nothing Then _company.Articles = New Articles(_company)
            _company.Articles.Reload(False)
            ApplyArticleLotSettings()
            If _company.Clients Is Nothing Then _company.Clients = New Clients(_company)
            _company.Clients.Read(False)
            ApplyLotTranslations()
            ApplyTaxMode()
            HideArticleSearch()
            FocusArticleSearchInput()
        End Sub

        ''' <summary>
        ''' Overwrites each article's Lot_Enabled from the company's lot settings, keyed by article
        ''' ID. An article missing from the settings gets False, so stale flags do not survive a
        ''' reload.
        ''' </summary>
        Private Sub ApplyArticleLotSettings()
            If _company?.Articles?.List Is Nothing Then Return
            Dim lotSettings = _company.GetArticleLotSettings()
            For Each article In _company.Articles.List
                Dim lotEnabled As Boolean
                article.Lot_Enabled = If(lotSettings.TryGetValue(article.ID, lotEnabled), lotEnabled, False)
            Next
        End Sub

        Private Sub ApplyLotTranslations()
            LotExpiryLabel.Text = Tr("Рок на траење")
            LotExpiryColumn.Header = Tr("рок")
            SearchLotColumn.Header = Tr("лот")
        End Sub

        ''' <summary>
        ''' Focus is queued at Input priority so it runs after the current layout and event work,
        ''' which could otherwise take focus back. The caret goes to the end of any existing text.
        ''' </summary>
        Public Sub FocusArticleSearchInput()
            Dispatcher.BeginInvoke(
                Sub()
                    ArticleSearchTextBox.Focus()
                    Keyboard.Focus(ArticleSearchTextBox)
                    ArticleSearchTextBox.CaretIndex = ArticleSearchTextBox.Text.Length
                End Sub,
                DispatcherPriority.Input
            )
        End Sub

        ''' <summary>
        ''' A company that is not tax-obligated gets disabled tax fields fixed at "0". Other code
        ''' checks IsEnabled to decide whether to load or clear tax values.
        ''' </summary>
        Private Sub ApplyTaxMode()
            Dim taxEnabled = _company IsNot Nothing AndAlso _company.Tax_Obligated
            TaxInTextBox.IsEnabled = taxEnabled
            TaxOutTextBox.IsEnabled = taxEnabled
            If Not taxEnabled Then
                TaxInTextBox.Text = "0"
                TaxOutTextBox.Text = "0"
            End If
        End Sub

        Private Sub ClientSelectorBorder_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
            RequestClientSelection()
        End Sub

        ''' <summary>
        ''' Preview handling catches F5 and F9 anywhere in the control before child controls see
        ''' them. F9 calls the click handler directly, and the IsEnabled check keeps it from
        ''' starting a second registration while one is running.
        ''' </summary>
        Private Sub IncomingMaterialInvoice_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.Key
                Case Key.F5
                    e.Handled = True
                    RequestClientSelection()
                Case Key.F9
                    e.Handled = True
                    If RegisterButton.IsEnabled Then
                        RegisterButton_Click(RegisterButton, New RoutedEventArgs(Button.ClickEvent, RegisterButton))
                    End If
            End Select
        End Sub

        Private Sub RequestClientSelection()
            RaiseEvent ClientSelectionRequested(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' A Nothing client, or one with ID 0 or less, shows the no-supplier label but is still
        ''' stored. Otherwise the label reads ID and name, for example "15 - name", using Short_Name
        ''' when Display_Name is blank.
        ''' </summary>
        Public Sub SetSelectedClient(client As Client)
            _selectedClient = client
            If client Is Nothing OrElse client.ID <= 0 Then
                lblClient.Text = "без добавувач"
                Return
            End If
            Dim clientText = If(String.IsNullOrWhiteSpace(client.Display_Name), client.Short_Name, client.Display_Name)
            lblClient.Text = $"{client.ID} - {clientText}"
        End Sub

        ''' <summary>
        ''' Unlike SetSelectedClient(Nothing), this shows the prompt to click and select a client.
        ''' </summary>
        Public Sub ClearSelectedClient()
            _selectedClient = Nothing
            lblClient.Text = "кликни за селектирање клиент"
        End Sub

        ''' <summary>
        ''' User typing drops the chosen article and reruns the search; writes made by
        ''' ApplyArticleRow are skipped through the flag.
        ''' </summary>
        Private Sub ArticleSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
            If _isApplyingArticleSelection Then Return
            _selectedArticle = Nothing
            UpdateArticleSearchResults()
        End Sub

        ''' <summary>
        ''' Enter picks the highlighted or first match and Insert opens the new-article dialog. Up
        ''' and Down open the results if needed and move focus into them. Escape is handled only
        ''' when the results are visible, so otherwise it can reach outer handlers.
        ''' </summary>
        Private Sub ArticleSearchTextBox_KeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.Key
                Case Key.Enter
                    e.Handled = True
                    SelectFirstMatchingArticle()
                Case Key.Insert
                    e.Handled = True
                    OpenNewArticleFromSearch()
                Case Key.Down
                    If TryShowSearchResults() Then
                        e.Handled = True
                        MoveArticleSearchSelection(1)
                        FocusArticleSearch()
                    End If
                Case Key.Up
                    If TryShowSearchResults() Then
                        e.Handled = True
                        MoveArticleSearchSelection(-1)
                        FocusArticleSearch()
                    End If
                Case Key.Escape
                    If ArticleSearchGrid.Visibility = Visibility.Visible Then
                        e.Handled = True
                        HideArticleSearch()
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Inside the results grid, Up on the first row (or with no row selected) returns focus to
        ''' the search box with the caret at the end instead of staying on the grid.
        ''' </summary>
        Private Sub ArticleSearchGrid_KeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.Key
                Case Key.Enter
                    e.Handled = True
                    ApplySelectedArticle()
                Case Key.Escape
                    e.Handled = True
                    ArticleSearchTextBox.Focus()
                    ArticleSearchTextBox.CaretIndex = ArticleSearchTextBox.Text.Length
                Case Key.Up
                    e.Handled = True
                    If ArticleSearchGrid.SelectedIndex <= 0 Then
                        ArticleSearchTextBox.Focus()
                        ArticleSearchTextBox.CaretIndex = ArticleSearchTextBox.Text.Length
                    Else
                        MoveArticleSearchSelection(-1)
                    End If
                Case Key.Down
                    e.Handled = True
                    MoveArticleSearchSelection(1)
            End Select
        End Sub

        Private Sub ArticleSearchGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            If ArticleSearchGrid.SelectedItem IsNot Nothing Then
                ApplySelectedArticle()
            End If
        End Sub

        ''' <summary>
        ''' Opens the new-article dialog pre-filled with the trimmed search text. After a save, the
        ''' article list is reloaded and the lot flags are applied again. The saved article is
        ''' applied directly; otherwise the first search match for the text is used. When the dialog
        ''' is cancelled or nothing matches, focus returns to the search box with its text selected.
        ''' Exceptions are shown as a message and not rethrown.
        ''' </summary>
        Private Sub OpenNewArticleFromSearch()
            Try
                If _company Is Nothing Then
                    Return
                End If

                HideArticleSearch()

                Dim searchText = (If(ArticleSearchTextBox.Text, String.Empty)).Trim()
                Dim articlePopup As New NewArticleMain(_company, searchText) With {
                    .Owner = Window.GetWindow(Me)
                }
                If articlePopup.ShowDialog() = True Then
                    If _company.Articles Is Nothing Then
                        _company.Articles = New Articles(_company)
                    End If
                    _company.Articles.Reload(True)
                    ApplyArticleLotSettings()

                    If articlePopup.SavedArticle IsNot Nothing Then
                        ' The preview is built from the article returned by the dialog, with Code
                        ' formatted in the invariant culture.
                        ApplyArticleRow(New IncomingArticlePreview With {
                            .Source = articlePopup.SavedArticle,
                            .Code = If(articlePopup.SavedArticle.Code Is Nothing, String.Empty, articlePopup.SavedArticle.Code.Value.ToString(CultureInfo.InvariantCulture)),
                            .SupplierCode = If(articlePopup.SavedArticle.Supplier_Code, String.Empty),
                            .Name = articlePopup.SavedArticle.Name,
                            .Barcode = If(articlePopup.SavedArticle.Barcode, String.Empty),
                            .Unit = If(articlePopup.SavedArticle.Unit, String.Empty),
                            .Price_In = If(articlePopup.SavedArticle.Price_In, 0D),
                            .Price_Out = If(articlePopup.SavedArticle.Price_Out, 0D),
                            .Last_Received = String.Empty,
                            .Lot_Display = If(articlePopup.SavedArticle.Lot_Enabled = True, Tr("да"), "-")
                        })
                        Return
                    End If

                    Dim matches = FindArticleRows(searchText)
                    If matches.Count > 0 Then
                        ApplyArticleRow(matches(0))
                        Return
                    End If
                End If

                Dispatcher.BeginInvoke(
                    Sub()
                        ArticleSearchTextBox.Focus()
                        ArticleSearchTextBox.SelectAll()
                    End Sub,
                    DispatcherPriority.Input
                )
            Catch ex As Exception
                ShowMessage(ex.Message, "Нов артикл", "OK")
            End Try
        End Sub

        ''' <summary>
        ''' The raw text is passed on untrimmed; only an empty box or no matches hide the popup.
        ''' Otherwise the results are replaced, the first row is selected and the grid is shown.
        ''' </summary>
        Private Sub UpdateArticleSearchResults()
            Dim query = If(ArticleSearchTextBox.Text, String.Empty)
            If query.Length = 0 Then
                HideArticleSearch()
                Return
            End If

            Dim matches = FindArticleRows(query)
            If matches.Count = 0 Then
                HideArticleSearch()
                Return
            End If

            _articleResults.Clear()
            For Each item In matches
                _articleResults.Add(item)
            Next
            SetArticleSearchSelection(0)
            ArticleSearchGrid.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Returns at most 25 previews. The score only drops articles that match nothing; the
        ''' remaining articles are ordered by article ID descending, not by score.
        ''' </summary>
        Private Function FindArticleRows(query As String) As List(Of IncomingArticlePreview)
            If _company Is Nothing OrElse _company.Articles Is Nothing Then
                Return New List(Of IncomingArticlePreview)
            End If

            Dim searchText = If(query, String.Empty)
            Dim normalizedSearch = NormalizeSearchValue(searchText)
            ' A query made only of whitespace is kept as typed, so a single space still matches
            ' any normalized name that contains a space. Any other query is trimmed and inner runs
            ' of whitespace are collapsed to one space.
            Dim exactSearch = If(searchText.Length > 0 AndAlso searchText.Trim().Length = 0, searchText, normalizedSearch)
            Dim numericCode As Integer
            ' "0042" parses as 42 and enables the code comparisons; "12 34" does not parse, so
            ' only text fields are compared.
            Dim isNumericQuery = Integer.TryParse(exactSearch, numericCode)

            Return _company.Articles.List _
                .Where(Function(article) article IsNot Nothing) _
                .Select(Function(article) New With {
                                     .Article = article,
                                     .Score = CalculateArticleScore(article, exactSearch, isNumericQuery, numericCode)
                                 }) _
                .Where(Function(match) match.Score < Integer.MaxValue) _
                .OrderByDescending(Function(match) match.Article.ID) _
                .Take(25) _
                .Select(Function(match) ToArticlePreview(match.Article)) _
                .ToList()
        End Function

        Private Function ToArticlePreview(article As Article) As IncomingArticlePreview
            Return New IncomingArticlePreview With {
                .Source = article,
                .Code = If(article.Code Is Nothing, String.Empty, article.Code.Value.ToString()),
                .SupplierCode = If(article.Supplier_Code, String.Empty),
                .Name = If(article.Name, String.Empty),
                .Barcode = If(article.Barcode, String.Empty),
                .Unit = If(article.Unit, String.Empty),
                .Price_In = If(article.Price_In, 0D),
                .Price_Out = If(article.Price_Out, 0D),
                .Last_Received = If(article.Last_Received, String.Empty),
                .Lot_Display = If(article.Lot_Enabled = True, Tr("да"), "-")
            }
        End Function

        ''' <summary>
        ''' Returns the lowest score over all fields: 0 to 2 for the numeric article code (equal,
        ''' starts with, contains), 3 to 5 for supplier code or barcode, and 6 to 8 for the name.
        ''' Each text field is tried with normalized text and again with all whitespace removed.
        ''' Integer.MaxValue means no field matched.
        ''' </summary>
        Private Shared Function CalculateArticleScore(article As Article, query As String, isNumericQuery As Boolean, numericCode As Integer) As Integer
            Dim bestScore = Integer.MaxValue
            Dim articleCode = If(article.Code Is Nothing, String.Empty, article.Code.Value.ToString())
            Dim normalizedSupplierCode = NormalizeSearchValue(article.Supplier_Code)
            Dim normalizedBarcode = NormalizeSearchValue(article.Barcode)
            Dim normalizedName = NormalizeSearchValue(article.Name)
            Dim compactSearch = CompactSearchValue(query)
            Dim compactSupplierCode = CompactSearchValue(article.Supplier_Code)
            Dim compactBarcode = CompactSearchValue(article.Barcode)
            Dim compactName = CompactSearchValue(article.Name)

            ' Example: query "12" against code 123 is not equal, but "123" starts with "12", so
            ' the score is 1; code 512 would score 2.
            If isNumericQuery AndAlso article.Code IsNot Nothing Then
                If article.Code.Value = numericCode Then
                    bestScore = Math.Min(bestScore, 0)
                ElseIf articleCode.StartsWith(query, StringComparison.OrdinalIgnoreCase) Then
                    bestScore = Math.Min(bestScore, 1)
                ElseIf articleCode.Contains(query, StringComparison.OrdinalIgnoreCase) Then
                    bestScore = Math.Min(bestScore, 2)
                End If
            End If

            bestScore = Math.Min(bestScore, GetTextMatchScore(normalizedSupplierCode, query, 3, 4, 5))
            bestScore = Math.Min(bestScore, GetTextMatchScore(normalizedBarcode, query, 3, 4, 5))
            bestScore = Math.Min(bestScore, GetTextMatchScore(normalizedName, query, 6, 7, 8))
            ' The compact pass lets "AB 12" find a barcode stored as "AB12", because both sides
            ' lose their whitespace before comparison.
            bestScore = Math.Min(bestScore, GetTextMatchScore(compactSupplierCode, compactSearch, 3, 4, 5))
            bestScore = Math.Min(bestScore, GetTextMatchScore(compactBarcode, compactSearch, 3, 4, 5))
            bestScore = Math.Min(bestScore, GetTextMatchScore(compactName, compactSearch, 6, 7, 8))
            Return bestScore
        End Function

        ''' <summary>
        ''' A blank value or empty query scores no match. Otherwise case-insensitive equality,
        ''' starts-with and contains return the three given scores, checked in that order.
        ''' </summary>
        Private Shared Function GetTextMatchScore(value As String, query As String, exactScore As Integer, startsWithScore As Integer, containsScore As Integer) As Integer
            If String.IsNullOrWhiteSpace(value) OrElse query Is Nothing OrElse query.Length = 0 Then
                Return Integer.MaxValue
            End If

            If value.Equals(query, StringComparison.OrdinalIgnoreCase) Then
                Return exactScore
            End If

            If value.StartsWith(query, StringComparison.OrdinalIgnoreCase) Then
                Return startsWithScore
            End If

            Return If(value.Contains(query, StringComparison.OrdinalIgnoreCase), containsScore, Integer.MaxValue)
        End Function

        Private Shared Function NormalizeSearchValue(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If
            ' Example: "  Milk   1L " becomes "Milk 1L".
            Return Regex.Replace(value.Trim(), "\s+", " ")
        End Function

        Private Shared Function CompactSearchValue(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If
            ' Example: "AB 12 34" becomes "AB1234".
            Return Regex.Replace(value, "\s+", String.Empty)
        End Function

        ''' <summary>
        ''' Reuses visible results; otherwise it rebuilds them from the current text and reports
        ''' whether any appeared.
        ''' </summary>
        Private Function TryShowSearchResults() As Boolean
            If ArticleSearchGrid.Visibility = Visibility.Visible AndAlso ArticleSearchGrid.Items.Count > 0 Then
                Return True
            End If

            UpdateArticleSearchResults()
            Return ArticleSearchGrid.Visibility = Visibility.Visible AndAlso ArticleSearchGrid.Items.Count > 0
        End Function

        ''' <summary>
        ''' Also clears the result rows, so Items.Count checks elsewhere see zero after hiding.
        ''' </summary>
        Private Sub HideArticleSearch()
            _articleResults.Clear()
            ArticleSearchGrid.Visibility = Visibility.Collapsed
            ArticleSearchGrid.SelectedItem = Nothing
        End Sub

        ''' <summary>
        ''' With results visible, the first row is selected if none is, and the selected row is
        ''' applied. With results hidden, the current text is searched again and the first match
        ''' applied directly, so Enter still works after Escape has closed the list.
        ''' </summary>
        Private Sub SelectFirstMatchingArticle()
            If ArticleSearchGrid.Visibility = Visibility.Visible AndAlso ArticleSearchGrid.SelectedItem Is Nothing AndAlso ArticleSearchGrid.Items.Count > 0 Then
                SetArticleSearchSelection(0)
            End If

            If ArticleSearchGrid.Visibility = Visibility.Visible Then
                ApplySelectedArticle()
                Return
            End If

            Dim matches = FindArticleRows(ArticleSearchTextBox.Text)
            If matches.Count = 0 Then
                HideArticleSearch()
                Return
            End If

            ApplyArticleRow(matches(0))
        End Sub

        ''' <summary>
        ''' Does nothing when no row is selected.
        ''' </summary>
        Private Sub ApplySelectedArticle()
            Dim row = TryCast(ArticleSearchGrid.SelectedItem, IncomingArticlePreview)
            If row Is Nothing Then Return
            ApplyArticleRow(row)
        End Sub

        ''' <summary>
        ''' Prices and taxes are loaded from the source article, not from the preview row's copies.
        ''' </summary>
        Private Sub ApplyArticleRow(row As IncomingArticlePreview)
            _selectedArticle = row.Source
            ' The flag is reset in Finally so a failing text write cannot leave TextChanged
            ' ignored for good.
            _isApplyingArticleSelection = True
            Try
                ArticleSearchTextBox.Text = row.Name
                ArticleSearchTextBox.CaretIndex = ArticleSearchTextBox.Text.Length
            Finally
                _isApplyingArticleSelection = False
            End Try

            PriceInTextBox.Text = FormatDecimal(row.Source.Price_In)
            PriceOutTextBox.Text = FormatDecimal(row.Source.Price_Out)
            ' Disabled tax fields keep "0" whatever tax the article stores.
            TaxInTextBox.Text = If(TaxInTextBox.IsEnabled, FormatDecimal(row.Source.Tax_In), "0")
            TaxOutTextBox.Text = If(TaxOutTextBox.IsEnabled, FormatDecimal(row.Source.Tax_Out), "0")
            ' Fills the net fields and margin from the gross prices just written.
            UpdateDerivedFieldsFromGrossValues()
            ' An existing nonblank quantity is kept. A blank one becomes "0", which
            ' TryAddCurrentItem rejects until it is changed.
            If String.IsNullOrWhiteSpace(QuantityTextBox.Text) Then QuantityTextBox.Text = "0"
            ConfigureLotEntry(_selectedArticle)

            HideArticleSearch()
            QuantityTextBox.Focus()
            QuantityTextBox.SelectAll()
        End Sub

        ''' <summary>
        ''' With no selection, Down starts at the first row and Up at the last. Otherwise the index
        ''' moves by offset and is clamped without wrapping; for example, with 5 rows, index 4 plus
        ''' 1 stays at 4.
        ''' </summary>
        Private Sub MoveArticleSearchSelection(offset As Integer)
            If ArticleSearchGrid.Items.Count = 0 Then Return
            Dim newIndex = ArticleSearchGrid.SelectedIndex
            If newIndex < 0 Then
                newIndex = If(offset > 0, 0, ArticleSearchGrid.Items.Count - 1)
            Else
                newIndex += offset
            End If

            newIndex = Math.Max(0, Math.Min(ArticleSearchGrid.Items.Count - 1, newIndex))
            SetArticleSearchSelection(newIndex)
        End Sub

        ''' <summary>
        ''' Hides the lot label and picker and collapses both grid columns to zero width when the
        ''' article has no lots. The expiry date is always cleared, so a date entered for an earlier
        ''' article never carries over.
        ''' </summary>
        Private Sub ConfigureLotEntry(article As Article)
            Dim lotEnabled = article IsNot Nothing AndAlso article.Lot_Enabled.GetValueOrDefault(False)
            LotExpiryLabel.Visibility = If(lotEnabled, Visibility.Visible, Visibility.Collapsed)
            LotExpiryDatePickerHost.Visibility = If(lotEnabled, Visibility.Visible, Visibility.Collapsed)
            LotExpiryGapColumn.Width = If(lotEnabled, New GridLength(6), New GridLength(0))
            LotExpiryInputColumn.Width = If(lotEnabled, New GridLength(170), New GridLength(0))
            _lotExpiryDatePicker.SelectedDate = Nothing
        End Sub

        Private Sub FocusArticleSearch()
            If ArticleSearchGrid.Items.Count = 0 Then
                Return
            End If

            ArticleSearchGrid.Focus()
            If ArticleSearchGrid.SelectedIndex < 0 Then
                SetArticleSearchSelection(0)
            End If
        End Sub

        ''' <summary>
        ''' Clamps index into range. Setting CurrentCell to the first column lets keyboard
        ''' navigation continue from the selected row, and ScrollIntoView keeps that row visible in
        ''' the popup.
        ''' </summary>
        Private Sub SetArticleSearchSelection(index As Integer)
            If ArticleSearchGrid.Items.Count = 0 Then Return
            index = Math.Max(0, Math.Min(ArticleSearchGrid.Items.Count - 1, index))
            ArticleSearchGrid.SelectedIndex = index
            Dim selectedItem = ArticleSearchGrid.SelectedItem
            If selectedItem Is Nothing Then Return
            If ArticleSearchGrid.Columns.Count > 0 Then
                ArticleSearchGrid.CurrentCell = New DataGridCellInfo(selectedItem, ArticleSearchGrid.Columns(0))
            End If
            ArticleSearchGrid.ScrollIntoView(selectedItem)
        End Sub

        ''' <summary>
        ''' Returns True only when a line was added. Without a selected article, it first applies
        ''' the best match for the search text. Applying sets the quantity to "0" only when it is
        ''' blank, so the quantity check below still decides.
        ''' </summary>
        Private Function TryAddCurrentItem() As Boolean
            If _selectedArticle Is Nothing Then
                SelectFirstMatchingArticle()
                If _selectedArticle Is Nothing Then
                    StatusTextBlock.Text = "Избери артикл."
                    Return False
                End If
            End If

            ' An unparseable quantity falls back to 0 and is rejected like any non-positive one;
            ' unparseable prices and taxes silently become 0.
            Dim quantity = ParseDecimal(QuantityTextBox.Text, 0D)
            If quantity <= 0D Then
                StatusTextBlock.Text = "Количината мора да биде поголема од 0."
                Return False
            End If

            Dim priceIn = ParseDecimal(PriceInTextBox.Text, 0D)
            Dim taxIn = ParseDecimal(TaxInTextBox.Text, 0D)
            Dim priceOut = ParseDecimal(PriceOutTextBox.Text, 0D)
            Dim taxOut = ParseDecimal(TaxOutTextBox.Text, 0D)
            Dim lotEnabled = _selectedArticle.Lot_Enabled.GetValueOrDefault(False)
            Dim expiry As Date? = Nothing
            Dim lotOverride = String.Empty
            ' Lot-enabled articles need an expiry date before the line is created; other articles
            ' store Nothing.
            If lotEnabled Then
                expiry = _lotExpiryDatePicker.SelectedDate
                If Not expiry.HasValue Then
                    StatusTextBlock.Text = Tr("Внеси рок на траење за LOT артиклот.")
                    Return False
                End If
            End If
            ' Code falls back to 0 when the article has none, and Supplier_Code falls back to an
            ' empty string.
            Dim item = New IncomingInvoiceItemRow With {
                .Article_ID = _selectedArticle.ID,
                .Code = If(_selectedArticle.Code, 0),
                .Supplier_Code = If(_selectedArticle.Supplier_Code, String.Empty),
                .Name = _selectedArticle.Name,
                .Barcode = _selectedArticle.Barcode,
                .Unit = _selectedArticle.Unit,
                .Quantity = quantity,
                .Price_In = priceIn,
                .Tax_In = taxIn,
                .Price_Out = priceOut,
                .Tax_Out = taxOut,
                .Variations = String.Empty,
                .Is_Inventar = String.Empty,
                .Is_Inventar_Image = String.Empty,
                .Lot_Enabled = lotEnabled,
                .Lot_Code_Override = lotOverride,
                .Lot_Expiry_Date = expiry
            }

            _items.Add(item)
            UpdateTotals()

            ' Clears the entry area for the next line; tax fields go back to "0" when disabled,
            ' matching ApplyTaxMode.
            _selectedArticle = Nothing
            ArticleSearchTextBox.Clear()
            QuantityTextBox.Text = "0"
            PriceInBaseTextBox.Clear()
            PriceInTextBox.Clear()
            If TaxInTextBox.IsEnabled Then
                TaxInTextBox.Clear()
            Else
                TaxInTextBox.Text = "0"
            End If
            MarginTextBox.Clear()
            PriceOutBaseTextBox.Clear()
            PriceOutTextBox.Clear()
            If TaxOutTextBox.IsEnabled Then
                TaxOutTextBox.Clear()
            Else
                TaxOutTextBox.Text = "0"
            End If
            ConfigureLotEntry(Nothing)
            StatusTextBlock.Text = "Ставката е додадена."
            ArticleSearchTextBox.Focus()
            Return True
        End Function

        ''' <summary>
        ''' Each edited field recalculates the fields that depend on it. Net buy price updates gross
        ''' buy price. Gross prices or taxes update the net prices and margin. Margin updates net
        ''' and then gross sell price, and net sell price updates gross sell price. The flag keeps
        ''' this handler from reacting to those programmatic writes.
        ''' </summary>
        Private Sub EntryField_TextChanged(sender As Object, e As TextChangedEventArgs)
            If _isUpdatingEntryFields Then Return
            If sender Is PriceInBaseTextBox Then
                UpdateGrossInFromBase()
            ElseIf sender Is PriceInTextBox OrElse sender Is TaxInTextBox Then
                UpdateDerivedFieldsFromGrossValues()
            ElseIf sender Is MarginTextBox Then
                UpdateSellingFromMargin()
            ElseIf sender Is PriceOutBaseTextBox Then
                UpdateSellingGrossFromBase()
            ElseIf sender Is PriceOutTextBox OrElse sender Is TaxOutTextBox Then
                UpdateDerivedFieldsFromGrossValues()
            End If
        End Sub

        ''' <summary>
        ''' Enter moves through the entry order: quantity, gross buy price, margin, gross sell
        ''' price. From the sell fields it moves to the lot expiry picker or adds the line. Any
        ''' other field just moves focus to the next control.
        ''' </summary>
        Private Sub EntryField_KeyDown(sender As Object, e As KeyEventArgs)
            If e.Key <> Key.Enter Then Return
            e.Handled = True
            If sender Is QuantityTextBox OrElse sender Is PriceInBaseTextBox Then
                FocusAndSelectAll(PriceInTextBox)
            ElseIf sender Is PriceInTextBox OrElse sender Is TaxInTextBox Then
                FocusAndSelectAll(MarginTextBox)
            ElseIf sender Is MarginTextBox OrElse sender Is PriceOutBaseTextBox Then
                FocusAndSelectAll(PriceOutTextBox)
            ElseIf sender Is PriceOutTextBox OrElse sender Is TaxOutTextBox Then
                If _selectedArticle IsNot Nothing AndAlso _selectedArticle.Lot_Enabled = True Then
                    _lotExpiryDatePicker.FocusContent()
                Else
                    TryAddCurrentItem()
                End If
            Else
                Dim element = TryCast(sender, UIElement)
                If element IsNot Nothing Then
                    element.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs on KeyUp, and only when the picker reports its final date part focused, so Enter on
        ''' earlier parts of the date does not add the line too early.
        ''' </summary>
        Private Sub LotExpiryDatePicker_KeyUp(sender As Object, e As KeyEventArgs)
            If e.Key <> Key.Enter Then Return
            If Not _lotExpiryDatePicker.IsFinalDatePartFocused() Then Return

            e.Handled = True
            TryAddCurrentItem()
        End Sub

        ''' <summary>
        ''' Example: gross buy 118 with tax 18 gives net 100. Gross sell 150 with tax 18 gives net
        ''' 127.1186, shown as "127.12", so the margin is (127.1186 - 100) / 100 * 100 = 27.12. With
        ''' a net buy price of 0, the margin stays 0, which avoids dividing by zero.
        ''' </summary>
        Private Sub UpdateDerivedFieldsFromGrossValues()
            Dim grossIn = ParseDecimal(PriceInTextBox.Text, 0D)
            Dim taxIn = ParseDecimal(TaxInTextBox.Text, 0D)
            Dim grossOut = ParseDecimal(PriceOutTextBox.Text, 0D)
            Dim taxOut = ParseDecimal(TaxOutTextBox.Text, 0D)
            Dim baseIn = RemoveTax(grossIn, taxIn)
            Dim baseOut = RemoveTax(grossOut, taxOut)

            SetEntryFieldText(PriceInBaseTextBox, FormatDecimal(baseIn))
            SetEntryFieldText(PriceOutBaseTextBox, FormatDecimal(baseOut))

            Dim margin As Decimal = 0D
            If baseIn > 0D Then
                margin = ((baseOut - baseIn) / baseIn) * 100D
            End If
            ' SetEntryFieldText skips the margin field while it has focus, so a typed margin is
            ' not overwritten by the value recomputed from rounded prices.
            SetEntryFieldText(MarginTextBox, FormatDecimal(margin))
        End Sub

        Private Sub UpdateGrossInFromBase()
            Dim baseIn = ParseDecimal(PriceInBaseTextBox.Text, 0D)
            Dim taxIn = ParseDecimal(TaxInTextBox.Text, 0D)
            Dim grossIn = AddTax(baseIn, taxIn)
            SetEntryFieldText(PriceInTextBox, FormatDecimal(grossIn))
            UpdateDerivedFieldsFromGrossValues()
        End Sub

        ''' <summary>
        ''' Example: net buy 100 and margin 25 give net sell 125; with sell tax 18,
        ''' UpdateSellingGrossFromBase then writes gross 147.5. A net buy price of 0 or less gives
        ''' net sell 0.
        ''' </summary>
        Private Sub UpdateSellingFromMargin()
            Dim baseIn = RemoveTax(ParseDecimal(PriceInTextBox.Text, 0D), ParseDecimal(TaxInTextBox.Text, 0D))
            Dim margin = ParseDecimal(MarginTextBox.Text, 0D)
            Dim baseOut = If(baseIn <= 0D, 0D, baseIn * (1D + (margin / 100D)))
            SetEntryFieldText(PriceOutBaseTextBox, FormatDecimal(baseOut))
            UpdateSellingGrossFromBase()
        End Sub

        Private Sub UpdateSellingGrossFromBase()
            Dim baseOut = ParseDecimal(PriceOutBaseTextBox.Text, 0D)
            Dim taxOut = ParseDecimal(TaxOutTextBox.Text, 0D)
            Dim grossOut = AddTax(baseOut, taxOut)
            SetEntryFieldText(PriceOutTextBox, FormatDecimal(grossOut))
            UpdateDerivedFieldsFromGrossValues()
        End Sub

        ''' <summary>
        ''' Non-positive amounts give 0 and non-positive rates leave the amount unchanged; for
        ''' example, 100 at 18 gives 118.
        ''' </summary>
        Private Shared Function AddTax(amount As Decimal, taxPercent As Decimal) As Decimal
            If amount <= 0D Then Return 0D
            If taxPercent <= 0D Then Return amount
            Return amount * (1D + (taxPercent / 100D))
        End Function

        ''' <summary>
        ''' Inverse of AddTax with the same guards; for example, 118 at 18 gives 100.
        ''' </summary>
        Private Shared Function RemoveTax(amount As Decimal, taxPercent As Decimal) As Decimal
            If amount <= 0D Then Return 0D
            If taxPercent <= 0D Then Return amount
            Return amount / (1D + (taxPercent / 100D))
        End Function

        ''' <summary>
        ''' The flag stops EntryField_TextChanged from recalculating while a derived value is
        ''' written; without it, each write would start another round of updates. Equal text is
        ''' skipped so no TextChanged is raised at all. The field that has keyboard focus keeps
        ''' its typed text.
        ''' </summary>
        Private Sub SetEntryFieldText(textBox As TextBox, value As String)
            If textBox.Text = value Then Return
            If textBox.IsKeyboardFocusWithin Then Return
            _isUpdatingEntryFields = True
            textBox.Text = value
            _isUpdatingEntryFields = False
        End Sub

        ''' <summary>
        ''' Selection is queued so it runs after the click or focus change that caused it, which
        ''' would otherwise replace the selection with a caret.
        ''' </summary>
        Private Sub InputTextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            Dim textBox = TryCast(sender, TextBox)
            If textBox Is Nothing Then Return
            textBox.Dispatcher.BeginInvoke(Sub() textBox.SelectAll(), DispatcherPriority.Input)
        End Sub

        Private Sub FocusAndSelectAll(textBox As TextBox)
            textBox.Focus()
            Keyboard.Focus(textBox)
            textBox.SelectAll()
        End Sub

        Private Sub ItemsGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        End Sub

        ''' <summary>
        ''' Cancels editing of the expiry cell for rows without lots, so only lot-enabled rows get a
        ''' date.
        ''' </summary>
        Private Sub ItemsGrid_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs)
            If Object.ReferenceEquals(e.Column, LotExpiryColumn) Then
                Dim row = TryCast(e.Row.Item, IncomingInvoiceItemRow)
                If row Is Nothing OrElse row.Lot_Enabled = False Then
                    e.Cancel = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' The call is queued so the picker is searched for only after the cell's editing element
        ''' is in the visual tree; a missing picker is ignored.
        ''' </summary>
        Private Sub ItemsGrid_PreparingCellForEdit(sender As Object, e As DataGridPreparingCellForEditEventArgs)
            If Object.ReferenceEquals(e.Column, LotExpiryColumn) Then
                Dispatcher.BeginInvoke(
                    Sub()
                        Dim picker = FindVisualChild(Of DateCardPicker)(e.EditingElement)
                        picker?.FocusContent()
                    End Sub,
                    DispatcherPriority.Input
                )
            End If
        End Sub

        ''' <summary>
        ''' The sender is a picker inside a grid cell whose DataContext is the row. When either date
        ''' is Nothing, the nullable comparison yields Nothing, which If treats as false, so the
        ''' assignment still runs.
        ''' </summary>
        Private Sub LotExpiryDatePicker_SelectedDateChanged(sender As Object, e As EventArgs)
            Dim picker = TryCast(sender, DateCardPicker)
            Dim row = TryCast(picker?.DataContext, IncomingInvoiceItemRow)
            If row Is Nothing Then Return
            If row.Lot_Expiry_Date = picker.SelectedDate Then Return
            row.Lot_Expiry_Date = picker.SelectedDate
        End Sub

        ''' <summary>
        ''' Queued at ContextIdle so the picker finishes its own handling before the cell and then
        ''' the row are committed and focus returns to the grid.
        ''' </summary>
        Private Sub LotExpiryDatePicker_DateAccepted(sender As Object, e As EventArgs)
            Dispatcher.BeginInvoke(
                Sub()
                    ItemsGrid.CommitEdit(DataGridEditingUnit.Cell, True)
                    ItemsGrid.CommitEdit(DataGridEditingUnit.Row, True)
                    ItemsGrid.Focus()
                End Sub,
                DispatcherPriority.ContextIdle
            )
        End Sub

        ''' <summary>
        ''' Headers show 1-based positions. They are set only when a row is loaded, which is why a
        ''' deletion refreshes the grid.
        ''' </summary>
        Private Sub ItemsGrid_LoadingRow(sender As Object, e As DataGridRowEventArgs)
            e.Row.Header = (e.Row.GetIndex() + 1).ToString(CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>
        ''' Delete removes the selected line, unless the key comes from a TextBox being edited,
        ''' where it must delete text.
        ''' </summary>
        Private Sub ItemsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key <> Key.Delete Then Return
            If TypeOf e.OriginalSource Is TextBox Then Return

            Dim row = GetSelectedItemRow()
            If row Is Nothing Then Return
            e.Handled = True

            Dim removedIndex = _items.IndexOf(row)
            _items.Remove(row)
            ' Refresh regenerates the rows, so LoadingRow renumbers the headers after the removal.
            ItemsGrid.Items.Refresh()
            UpdateTotals()
            StatusTextBlock.Text = "Ставката е избришана."

            If _items.Count = 0 Then Return
            ' Keeps the cursor at the removed position, or on the new last row. For example,
            ' removing index 2 of 3 rows leaves 2 rows and selects index 1.
            Dim nextIndex = Math.Min(Math.Max(removedIndex, 0), _items.Count - 1)
            ItemsGrid.CurrentCell = New DataGridCellInfo(_items(nextIndex), ItemsGrid.Columns(0))
            ItemsGrid.SelectedCells.Clear()
            ItemsGrid.SelectedCells.Add(ItemsGrid.CurrentCell)
        End Sub

        ''' <summary>
        ''' Prefers the first selected cell's row, then the current item, then SelectedItem, so it
        ''' works in both cell and row selection modes.
        ''' </summary>
        Private Function GetSelectedItemRow() As IncomingInvoiceItemRow
            If ItemsGrid.SelectedCells.Count > 0 Then
                Dim selectedCellRow = TryCast(ItemsGrid.SelectedCells(0).Item, IncomingInvoiceItemRow)
                If selectedCellRow IsNot Nothing Then
                    Return selectedCellRow
                End If
            End If

            Dim currentRow = TryCast(ItemsGrid.CurrentItem, IncomingInvoiceItemRow)
            If currentRow IsNot Nothing Then
                Return currentRow
            End If

            Return TryCast(ItemsGrid.SelectedItem, IncomingInvoiceItemRow)
        End Function

        ''' <summary>
        ''' The button is disabled while registering and re-enabled in Finally, on success or
        ''' failure. Every error, including the lot check, goes through the Catch block, which shows
        ''' the message in the status line and in a warning box.
        ''' </summary>
        Private Sub RegisterButton_Click(sender As Object, e As RoutedEventArgs)
            If _company Is Nothing OrElse _connection Is Nothing Then Return
            If _items.Count = 0 Then
                StatusTextBlock.Text = "Нема ставки за прием."
                Return
            End If

            RegisterButton.IsEnabled = False
            StatusTextBlock.Text = "Се регистрира приемот..."

            Try
                ' Rows can be edited in the grid after they are added, so the lot expiry rule is
                ' checked again across all rows here.
                Dim invalidLotItem = _items.FirstOrDefault(Function(item) item.Lot_Enabled AndAlso Not item.Lot_Expiry_Date.HasValue)
                If invalidLotItem IsNot Nothing Then
                    Throw New InvalidOperationException(String.Format(CultureInfo.CurrentCulture, Tr("Недостасува рок на траење за LOT артиклот: {0}"), invalidLotItem.Name))
                End If
                If _company.Articles Is Nothing Then _company.Articles = New Articles(_company)
                If _company.Articles.List Is Nothing OrElse _company.Articles.List.Count = 0 Then
                    _company.Articles.Reload(False)
                End If

                ' With no client, Client_ID is 0. A missing document date falls back to today, and
                ' a missing expire date falls back to the document date and then to today.
                Dim document As New DocumentX(_connection, Item_Direction.Incoming) With {
                    .Items = _items.Select(Function(item) item.ToDocumentItem(_company)).ToList(),
                    .Client_ID = If(_selectedClient Is Nothing, 0, _selectedClient.ID),
                    .Type = DocumentType.IncomingInvoice_PLT,
                    .Document_Date = If(_documentDatePicker.SelectedDate, Date.Today),
                    .Expire_Date = If(_expireDatePicker.SelectedDate, If(_documentDatePicker.SelectedDate, Date.Today)),
                    .Note = String.Empty,
                    .Document_Number = If(DocumentNumberTextBox.Text, String.Empty),
                    .Fiscal = True
                }
                _company.Register_Magmat_Incoming(document, String.Empty)

                ' document.Number is read after Register_Magmat_Incoming returns.
                StatusTextBlock.Text = $"Успешно регистриран прием број {document.Number}."
                RaiseEvent IncomingRegistered(document)
                ResetAfterRegister()
            Catch ex As Exception
                Dim errorMessage = If(String.IsNullOrWhiteSpace(ex.Message), "Неуспешна регистрација на прием.", ex.Message)
                StatusTextBlock.Text = errorMessage
                MessageBox.Show(Window.GetWindow(Me), errorMessage, "Регистрација на прием", MessageBoxButton.OK, MessageBoxImage.Warning)
            Finally
                RegisterButton.IsEnabled = True
            End Try
        End Sub

        ''' <summary>
        ''' Empties the lines and entry fields and restores today's dates. ApplyTaxMode runs last so
        ''' the tax fields end at "0" when the company is not tax-obligated.
        ''' </summary>
        Private Sub ResetAfterRegister()
            _items.Clear()
            UpdateTotals()
            DocumentNumberTextBox.Clear()
            _documentDatePicker.SelectedDate = Date.Today
            _expireDatePicker.SelectedDate = Date.Today
            ArticleSearchTextBox.Clear()
            QuantityTextBox.Text = "0"
            PriceInTextBox.Clear()
            If TaxInTextBox.IsEnabled Then
                TaxInTextBox.Clear()
            Else
                TaxInTextBox.Text = "0"
            End If
            PriceOutTextBox.Clear()
            If TaxOutTextBox.IsEnabled Then
                TaxOutTextBox.Clear()
            Else
                TaxOutTextBox.Text = "0"
            End If
            _selectedArticle = Nothing
            ConfigureLotEntry(Nothing)
            HideArticleSearch()
            ApplyTaxMode()
            ArticleSearchTextBox.Focus()
        End Sub

        ''' <summary>
        ''' Subscribes to PropertyChanged on rows reported as added and unsubscribes rows reported
        ''' in OldItems, so edits made inside the grid also refresh the totals.
        ''' </summary>
        Private Sub Items_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            If e.OldItems IsNot Nothing Then
                For Each oldItem As IncomingInvoiceItemRow In e.OldItems
                    RemoveHandler oldItem.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If

            If e.NewItems IsNot Nothing Then
                For Each newItem As IncomingInvoiceItemRow In e.NewItems
                    AddHandler newItem.PropertyChanged, AddressOf Item_PropertyChanged
                Next
            End If

            UpdateTotals()
        End Sub

        ''' <summary>
        ''' Only properties that affect the buying amounts refresh the totals; selling-side changes
        ''' do not.
        ''' </summary>
        Private Sub Item_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(IncomingInvoiceItemRow.Quantity),
                     NameOf(IncomingInvoiceItemRow.Price_In),
                     NameOf(IncomingInvoiceItemRow.Tax_In),
                     NameOf(IncomingInvoiceItemRow.Amount_In),
                     NameOf(IncomingInvoiceItemRow.Tax_In_Amount)
                    UpdateTotals()
            End Select
        End Sub

        ''' <summary>
        ''' The net total is gross minus tax. For example, one row with Amount_In 118 and
        ''' Tax_In_Amount 18 shows 100.00, 18.00 and 118.00. Totals are written with a dot and two
        ''' decimals.
        ''' </summary>
        Private Sub UpdateTotals()
            Dim totalWithTax = _items.Sum(Function(x) x.Amount_In)
            Dim taxAmount = _items.Sum(Function(x) x.Tax_In_Amount)
            Dim totalWithoutTax = totalWithTax - taxAmount
            BaseTotalTextBlock.Text = totalWithoutTax.ToString("0.00", CultureInfo.InvariantCulture)
            TaxTotalTextBlock.Text = taxAmount.ToString("0.00", CultureInfo.InvariantCulture)
            GrandTotalTextBlock.Text = totalWithTax.ToString("0.00", CultureInfo.InvariantCulture)
        End Sub

        ''' <summary>
        ''' Accepts a comma or a dot as decimal separator: "1,5" becomes "1.5" and parses as 1.5.
        ''' Text with both, like "1.234,5", becomes "1.234.5", fails to parse and returns fallback,
        ''' as do Nothing and blank text.
        ''' </summary>
        Private Shared Function ParseDecimal(value As String, fallback As Decimal) As Decimal
            Dim result As Decimal
            If Decimal.TryParse((If(value, String.Empty)).Trim().Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                Return result
            End If
            Return fallback
        End Function

        ''' <summary>
        ''' Up to two decimals with no trailing zeros, in the invariant culture: 127.1186 gives
        ''' "127.12" and 3 gives "3". Nothing gives an empty string.
        ''' </summary>
        Private Shared Function FormatDecimal(value As Decimal?) As String
            If Not value.HasValue Then Return String.Empty
            Return value.Value.ToString("0.##", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Translates using the language of the connected user.
        ''' </summary>
        Private Function Tr(source As String) As String
            Return TextTranslationData.Translate(source, ResolveLanguage())
        End Function

        ''' <summary>
        ''' With no connection or user, the language ID defaults to 1 (Makedonski). Any ID not listed
        ''' maps to English.
        ''' </summary>
        Private Function ResolveLanguage() As LanguageX
            Select Case If(_connection?.User?.Language_ID, 1)
                Case 1 : Return LanguageX.Makedonski
                Case 2 : Return LanguageX.Albanski
                Case 3 : Return LanguageX.Turski
                Case 4 : Return LanguageX.Angliski
                Case 5 : Return LanguageX.Germanski
                Case 6 : Return LanguageX.Italijanski
                Case 7 : Return LanguageX.Francuski
                Case 8 : Return LanguageX.Ruski
                Case 9 : Return LanguageX.Spanski
                Case 10 : Return LanguageX.Srpski
                Case 11 : Return LanguageX.Grcki
                Case 12 : Return LanguageX.Kineski
                Case 13 : Return LanguageX.Arapski
                Case Else : Return LanguageX.Angliski
            End Select
        End Function

    End Class
End Namespace
