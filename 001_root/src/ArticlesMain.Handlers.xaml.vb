' Event handlers for an articles list control. Stats labels set or clear a filter key in
' _activeStatsFilter, which ApplyStatsFilter turns into a predicate; both label clicks and search
' text changes rerun ApplyFilteredArticles. Double-clicks on the grid either open the group or
' barcode editor or flip a boolean column through reflection. Cell edits are saved the same way:
' save first, then set the in-memory property, then recount the summary. Any save failure shows
' the message and reloads the articles. Deletion checks stock for the strict warehouse role, asks
' for confirmation, deletes and reloads.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class ArticlesMain
    Inherits UserControl

    ''' <summary>
    ''' Returns the same list when no key is set or the key is unknown; otherwise it returns a new
    ''' filtered list. Null fields count as false or zero through GetValueOrDefault, so an article
    ''' with null On_Stock is treated as zero stock and matches "zeroStock".
    ''' </summary>
    Private Function ApplyStatsFilter(articles As List(Of Article)) As List(Of Article)
        If String.IsNullOrWhiteSpace(_activeStatsFilter) Then
            Return articles
        End If

        Select Case _activeStatsFilter
            Case "services"
                Return articles.Where(Function(article) article.Is_Service.GetValueOrDefault(False)).ToList()
            Case "material"
                Return articles.Where(Function(article) Not article.Is_Service.GetValueOrDefault(False)).ToList()
            ' Stock and price keys first exclude services. For "margin", Price_Out 10 with null
            ' Price_In gives 10 - 0 = 10, which is not zero, so the article is included.
            Case "stockArticles"
                Return articles.Where(Function(article) _
                    Not article.Is_Service.GetValueOrDefault(False) AndAlso
                    (article.On_Stock.GetValueOrDefault(0D) > 0D)).ToList()
            Case "margin"
                Return articles.Where(Function(article) _
                    Not article.Is_Service.GetValueOrDefault(False) AndAlso
                    ((article.Price_Out.GetValueOrDefault(0D) - article.Price_In.GetValueOrDefault(0D)) <> 0D)).ToList()
            Case "zeroStock"
                Return articles.Where(Function(article) _
                    Not article.Is_Service.GetValueOrDefault(False) AndAlso
                    (article.On_Stock.GetValueOrDefault(0D) = 0D)).ToList()
            Case "negativeStock"
                Return articles.Where(Function(article) _
                    Not article.Is_Service.GetValueOrDefault(False) AndAlso
                    (article.On_Stock.GetValueOrDefault(0D) < 0D)).ToList()
            ' Requires Min_Quantity to be set and uses an inclusive bound: Min_Quantity 5 with
            ' null On_Stock gives 0 <= 5, so it matches. "aboveMax" below uses a strict
            ' greater-than instead.
            Case "lowStock"
                Return articles.Where(Function(article) _
                    Not article.Is_Service.GetValueOrDefault(False) AndAlso
                    article.Min_Quantity.HasValue AndAlso
                    (article.On_Stock.GetValueOrDefault(0D) <= article.Min_Quantity.Value)).ToList()
            Case "aboveMax"
                Return articles.Where(Function(article) _
                    Not article.Is_Service.GetValueOrDefault(False) AndAlso
                    article.Max_Quantity.HasValue AndAlso
                    (article.On_Stock.GetValueOrDefault(0D) > article.Max_Quantity.Value)).ToList()
            Case "barcode"
                Return articles.Where(Function(article) Not String.IsNullOrWhiteSpace(article.Barcode)).ToList()
            Case "groups"
                Return articles.Where(Function(article) article.Group_ID.GetValueOrDefault(0) > 0).ToList()
            Case "homeMade"
                Return articles.Where(Function(article) article.Is_Home_Made.GetValueOrDefault(False)).ToList()
            Case "kitchen"
                Return articles.Where(Function(article) article.Is_Kitchen.GetValueOrDefault(False)).ToList()
            ' The complement of "kitchen": articles with null Is_Kitchen and services also count
            ' as bar.
            Case "bar"
                Return articles.Where(Function(article) Not article.Is_Kitchen.GetValueOrDefault(False)).ToList()
            Case "repro"
                Return articles.Where(Function(article) article.Is_Repro.GetValueOrDefault(False)).ToList()
            ' Matches when either produced quantity is non-zero, including negative values.
            Case "production"
                Return articles.Where(Function(article) _
                    (article.Produced.GetValueOrDefault(0D) <> 0D) OrElse
                    (article.Produced_Gray.GetValueOrDefault(0D) <> 0D)).ToList()
            Case "decimal"
                Return articles.Where(Function(article) article.Is_Decimal_Quantity).ToList()
            Case "integer"
                Return articles.Where(Function(article) Not article.Is_Decimal_Quantity).ToList()
            Case "public"
                Return articles.Where(Function(article) article.Is_Public).ToList()
            ' Null and zero prices are both excluded here, whereas the tax keys below treat a null
            ' tax as zero and include it.
            Case "priceIn"
                Return articles.Where(Function(article) article.Price_In.HasValue AndAlso article.Price_In.Value <> 0D).ToList()
            Case "priceOut"
                Return articles.Where(Function(article) article.Price_Out.HasValue AndAlso article.Price_Out.Value <> 0D).ToList()
            Case "taxInZero"
                Return articles.Where(Function(article) article.Tax_In.GetValueOrDefault(0D) = 0D).ToList()
            Case "taxOutZero"
                Return articles.Where(Function(article) article.Tax_Out.GetValueOrDefault(0D) = 0D).ToList()
            Case Else
                Return articles
        End Select
    End Function

    ''' <summary>
    ''' The label's Tag carries the filter key. An empty tag or "clear" resets the filter, and
    ''' clicking the active key again (compared case-insensitively) toggles it off. Marking the
    ''' event handled stops the click from reaching parent elements.
    ''' </summary>
    Private Sub StatsLabel_Click(sender As Object, e As MouseButtonEventArgs)
        Dim label = TryCast(sender, FrameworkElement)
        Dim filter = TryCast(label?.Tag, String)
        If String.IsNullOrWhiteSpace(filter) OrElse filter = "clear" Then
            _activeStatsFilter = Nothing
        ElseIf String.Equals(_activeStatsFilter, filter, StringComparison.OrdinalIgnoreCase) Then
            _activeStatsFilter = Nothing
        Else
            _activeStatsFilter = filter
        End If

        ApplyFilteredArticles()
        e.Handled = True
    End Sub

    Private Sub SearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ApplyFilteredArticles()
    End Sub

    Private Sub ArticlesDataGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateActionButtons()
    End Sub

    Private Sub ArticlesDataGrid_CurrentCellChanged(sender As Object, e As EventArgs)
        UpdateActionButtons()
    End Sub

    ''' <summary>
    ''' Walks up from the clicked element to its cell. When the click did not land in a cell, it
    ''' falls back to the grid's current column, keyed by SortMemberPath.
    ''' </summary>
    Private Sub ArticlesDataGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim article = GetSelectedArticle()
        Dim clickedCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        Dim clickedColumn = If(clickedCell?.Column, ArticlesDataGrid.CurrentColumn)
        If article Is Nothing OrElse clickedColumn Is Nothing OrElse Company Is Nothing Then
            Return
        End If

        ' Group and barcode columns open their own editors and return before the boolean toggle
        ' logic runs.
        Select Case clickedColumn.SortMemberPath
            Case "Group_Name"
                SelectArticleGroup(article)
                e.Handled = True
                Return
            Case "Barcode"
                EditArticleBarcode(article)
                e.Handled = True
                Return
        End Select

        ' Only columns listed as boolean toggles flip on double-click; other columns are left to
        ' normal cell editing.
        If Not IsBooleanToggleProperty(clickedColumn.SortMemberPath) Then
            Return
        End If

        Try
            ' Looks up a public instance property of Article named by the column path; if no such
            ' property exists, nothing is saved.
            Dim targetProperty = GetType(Article).GetProperty(clickedColumn.SortMemberPath, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            If targetProperty Is Nothing Then
                Return
            End If

            ' A null value counts as false, so a null flag becomes true on the first toggle.
            Dim currentValue = Convert.ToBoolean(If(targetProperty.GetValue(article), False))
            Dim newValue = Not currentValue
            ' Lot_Enabled is saved through its own company call. Saving happens before
            ' SetArticleProperty, so the in-memory article changes only after the save succeeded.
            If clickedColumn.SortMemberPath = "Lot_Enabled" Then
                Company.SaveArticleLotSetting(article.ID, newValue)
            Else
                SaveArticleValue(article, clickedColumn.SortMemberPath, newValue)
            End If
            SetArticleProperty(article, clickedColumn.SortMemberPath, newValue)
            ' Re-reads all rows so the flipped value is shown, then recounts the summary from the
            ' grid's current ItemsSource.
            ArticlesDataGrid.Items.Refresh()
            UpdateSummary(TryCast(ArticlesDataGrid.ItemsSource, IEnumerable(Of Article)))
            e.Handled = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Tr("Грешка при зачувување"), MessageBoxButton.OK, MessageBoxImage.Error)
            ReloadArticles()
        End Try
    End Sub

    ''' <summary>
    ''' Only committed edits are saved; cancelled edits fall through untouched.
    ''' </summary>
    Private Sub ArticlesDataGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction <> DataGridEditAction.Commit Then
            Return
        End If

        Dim article = TryCast(e.Row.Item, Article)
        If article Is Nothing OrElse Company Is Nothing Then
            Return
        End If

        Dim propertyName = e.Column.SortMemberPath
        ' Boolean columns are skipped because the double-click handler already saves them.
        If String.IsNullOrWhiteSpace(propertyName) OrElse IsBooleanToggleProperty(propertyName) Then
            Return
        End If

        Try
            ' The value is read from the editing element, because the bound item has not been
            ' updated yet when this event fires.
            Dim newValue = GetEditedValue(e.EditingElement, propertyName, article)
            SaveArticleValue(article, propertyName, newValue)
            SetArticleProperty(article, propertyName, newValue)
            UpdateSummary(TryCast(ArticlesDataGrid.ItemsSource, IEnumerable(Of Article)))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Tr("Грешка при зачувување"), MessageBoxButton.OK, MessageBoxImage.Error)
            ReloadArticles()
        End Try
    End Sub

    ''' <summary>
    ''' Raises the event only when a company is set; the subscriber does the creation.
    ''' </summary>
    Private Sub NewArticleButton_Click(sender As Object, e As RoutedEventArgs)
        If Company Is Nothing Then
            Return
        End If

        RaiseEvent NewRequested(Company)
    End Sub

    ''' <summary>
    ''' Order: the stock guard for the strict role, then confirmation, then the delete and reload.
    ''' Any non-empty block message stops the delete.
    ''' </summary>
    Private Sub DeleteArticleButton_Click(sender As Object, e As RoutedEventArgs)
        Dim article = GetSelectedArticle()
        If Company Is Nothing OrElse article Is Nothing OrElse Company.Articles Is Nothing Then
            Return
        End If

        If IsStrictWarehouseDeleteGuardEnabled() Then
            Dim blockMessage = GetStrictWarehouseDeleteBlockMessage(article)
            If Not String.IsNullOrWhiteSpace(blockMessage) Then
                MessageBox.Show(blockMessage, Tr("Бришење артикл"), MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If
        End If

        If AskYesNo(String.Format(Tr("Дали сте сигурни дека сакате да го избришете артиклот '{0}'?"), article.Name), Tr("Бришење артикл"), Tr("Да, избриши"), Tr("Не")) <> AskResult.Да Then
            Return
        End If

        Try
            ' The selection is cleared before reloading, since the deleted article no longer
            ' exists.
            Company.Articles.DeleteArticle(Company, Company.Parent_Connection, article.ID)
            _selectedArticle = Nothing
            ReloadArticles()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Tr("Грешка при бришење"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' True only for the MagacionerStriktno role; a missing company or connection yields false.
    ''' </summary>
    Private Function IsStrictWarehouseDeleteGuardEnabled() As Boolean
        Return Company IsNot Nothing AndAlso Company.Parent_Connection IsNot Nothing AndAlso Company.Parent_Connection.Role = User_Role.MagacionerStriktno
    End Function

    ''' <summary>
    ''' Returns an empty string when deletion may proceed and a message when it must be blocked. A
    ''' failed or missing stock query blocks the delete rather than allowing it.
    ''' </summary>
    Private Function GetStrictWarehouseDeleteBlockMessage(article As Article) As String
        Try
            Dim out = New Warehouse_Articles(Company).GetOnStock()
            If out Is Nothing OrElse Not out.Success Then
                Dim errorText = If(out Is Nothing OrElse String.IsNullOrWhiteSpace(out.Message), Tr("непозната грешка"), out.Message)
                Return String.Format(Tr("Артиклот не може да се избрише затоа што не може да се провери лагерот. Причина: {0}"), errorText)
            End If

            ' A null list, or no row for this article, means no stock is recorded, so the delete
            ' is allowed.
            If out.List Is Nothing Then
                Return String.Empty
            End If

            Dim row = out.List.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.Article_ID = article.ID)
            If row Is Nothing Then
                Return String.Empty
            End If

            Dim blockedWarehouses As New List(Of String)()
            ' Checks row indexes 0 through 3. Any non-zero value blocks the delete, negatives
            ' included: row(2) = -1.456 is listed as warehouse 2 with value -1.46, because the
            ' 0.## format rounds to two decimals.
            For warehouseIndex = 0 To 3
                Dim stockValue = row(warehouseIndex)
                If Math.Abs(stockValue) > 0D Then
                    blockedWarehouses.Add(String.Format(CultureInfo.CurrentCulture, "магацин {0}: {1:0.##}", warehouseIndex, stockValue))
                End If
            Next

            If blockedWarehouses.Count = 0 Then
                Return String.Empty
            End If

            Return String.Format(Tr("Артиклот '{0}' не може да се избрише затоа што има лагер: {1}. Прво испразнете го лагерот, па повторете го бришењето."), article.Name, String.Join(", ", blockedWarehouses))
        Catch ex As Exception
            Return String.Format(Tr("Артиклот не може да се избрише затоа што не може да се провери лагерот. Причина: {0}"), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Raises the history event only when both a company and a selected article exist.
    ''' </summary>
    Private Sub HistoryButton_Click(sender As Object, e As RoutedEventArgs)
        Dim article = GetSelectedArticle()
        If Company Is Nothing OrElse article Is Nothing Then
            Return
        End If

        RaiseEvent HistoryRequested(Company, article)
    End Sub

End Class
