' Builds and reads the article grid for this control and fills its statistics panels. The current
' article comes from the grid, with a fallback to the last one found, and that choice decides
' which action buttons are enabled. Statistics are computed from a filtered list and shown next to
' the full count. Columns are created in code: text columns with one-way or two-way bindings, and
' read-only dot columns for yes/no flags. Values from edited cells are read back from a check box,
' a text box or the article property itself, and a group change is saved before the in-memory
' article is updated.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient

Partial Public Class ArticlesMain
    Inherits UserControl

    ''' <summary>
    ''' Tries three sources in turn: the grid's current item, then the item of the first selected
    ''' cell, then the cached _selectedArticle. Each successful lookup refreshes that cache, so the
    ''' last article found is still returned after the grid loses its selection. The result is
    ''' Nothing only if no article was ever found.
    ''' </summary>
    Private Function GetSelectedArticle() As Article
        Dim currentArticle = TryCast(ArticlesDataGrid?.CurrentItem, Article)
        If currentArticle IsNot Nothing Then
            _selectedArticle = currentArticle
            Return currentArticle
        End If
        ' The null checks here and on the current-item lookup let this run before the grid exists,
        ' and then only the cache is returned.
        If ArticlesDataGrid IsNot Nothing AndAlso ArticlesDataGrid.SelectedCells.Count > 0 Then
            Dim selectedArticle = TryCast(ArticlesDataGrid.SelectedCells(0).Item, Article)
            If selectedArticle IsNot Nothing Then
                _selectedArticle = selectedArticle
                Return selectedArticle
            End If
        End If
        Return _selectedArticle
    End Function

    ''' <summary>
    ''' Delete and history depend on the resolved article, which includes the cached fallback.
    ''' Export and import only need a company.
    ''' </summary>
    Private Sub UpdateActionButtons()
        Dim hasArticle = GetSelectedArticle() IsNot Nothing
        DeleteArticleButton.IsEnabled = hasArticle
        HistoryButton.IsEnabled = hasArticle
        ExportButton.IsEnabled = Company IsNot Nothing
        ImportButton.IsEnabled = Company IsNot Nothing
    End Sub

    ''' <summary>
    ''' A null argument becomes an empty list, so every count shows 0, and a null _allArticles
    ''' counts as empty too. The source is materialised once so the statistics below do not
    ''' enumerate it again.
    ''' </summary>
    Private Sub UpdateSummary(Optional filteredArticles As IEnumerable(Of Article) = Nothing)
        Dim filteredList = If(filteredArticles, Enumerable.Empty(Of Article)()).ToList()
        Dim allArticlesList = If(_allArticles, New List(Of Article)())
        SummaryTextBlock.Text = $"{filteredList.Count} {Tr("артикли")}"
        UpdateStatsPanel(filteredList, allArticlesList)
    End Sub

    Private Sub UpdateStatsPanel(filtered As List(Of Article), all As List(Of Article))
        ' StatsCountText is the only control checked, and it guards against running before the
        ' stats controls are created.
        If StatsCountText Is Nothing Then Return

        ' Articles whose Is_Service is Nothing count as material, so the service and material
        ' counts always add up to the filtered count.
        Dim serviceArticles = filtered.Where(Function(article) article.Is_Service.GetValueOrDefault(False)).ToList()
        Dim materialArticles = filtered.Where(Function(article) Not article.Is_Service.GetValueOrDefault(False)).ToList()
        ' Stock figures use material articles only, and a null On_Stock counts as 0. Positive,
        ' zero and negative stock therefore split the material articles with no overlap.
        Dim stockArticles = materialArticles.Where(Function(article) article.On_Stock.GetValueOrDefault(0D) > 0D).ToList()
        Dim totalQuantity = materialArticles.Sum(Function(article) article.On_Stock.GetValueOrDefault(0D))
        ' Each value is stock times price, for example 3 on stock at price 10 gives 30. Negative
        ' stock lowers the totals and the margin.
        Dim purchaseValue = materialArticles.Sum(Function(article) article.On_Stock.GetValueOrDefault(0D) * article.Price_In.GetValueOrDefault(0D))
        Dim saleValue = materialArticles.Sum(Function(article) article.On_Stock.GetValueOrDefault(0D) * article.Price_Out.GetValueOrDefault(0D))
        Dim zeroStockCount = materialArticles.AsEnumerable().Count(Function(article) article.On_Stock.GetValueOrDefault(0D) = 0D)
        Dim negativeStockCount = materialArticles.AsEnumerable().Count(Function(article) article.On_Stock.GetValueOrDefault(0D) < 0D)
        ' Low stock includes equality: stock 5 with Min_Quantity 5 counts as low. Above max is
        ' strict, and articles without a limit are never counted.
        Dim lowStockCount = materialArticles.AsEnumerable().Count(Function(article) article.Min_Quantity.HasValue AndAlso article.On_Stock.GetValueOrDefault(0D) <= article.Min_Quantity.Value)
        Dim aboveMaxCount = materialArticles.AsEnumerable().Count(Function(article) article.Max_Quantity.HasValue AndAlso article.On_Stock.GetValueOrDefault(0D) > article.Max_Quantity.Value)
        Dim barcodeCount = filtered.AsEnumerable().Count(Function(article) Not String.IsNullOrWhiteSpace(article.Barcode))
        ' A null Group_ID maps to 0, so ungrouped articles add one more distinct value to the
        ' group count.
        Dim groupsCount = filtered.Select(Function(article) article.Group_ID.GetValueOrDefault(0)).Distinct().Count()
        ' DefaultIfEmpty(Date.MinValue) keeps Max from throwing on an empty list. MinValue then
        ' marks "no edit date" when the edited text is set.
        Dim lastEditDate = filtered.Where(Function(article) article.Last_Edit.HasValue).Select(Function(article) article.Last_Edit.Value).DefaultIfEmpty(Date.MinValue).Max()

        ' The filtered count and the total of all articles are shown side by side, so an active
        ' filter is visible.
        StatsCountText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("филтрирани"), FormatInt(filtered.Count), "clear", True),
            New TitledLabelLine(Tr("вкупно"), FormatInt(all.Count), "clear", True)})
        StatsServiceText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("услуги"), FormatInt(serviceArticles.Count), "services", True),
            New TitledLabelLine(Tr("материјални"), FormatInt(materialArticles.Count), "material", True)})
        StatsStockQtyText.Text = FormatNumber(totalQuantity)
        StatsStockValueText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("набавна вред."), FormatMoney(purchaseValue), Nothing, False),
            New TitledLabelLine(Tr("продажна вред."), FormatMoney(saleValue), Nothing, False),
            New TitledLabelLine(Tr("маржа"), FormatMoney(saleValue - purchaseValue), Nothing, False)})
        StatsStockStateText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("артикли со лагер"), FormatInt(stockArticles.Count), "stockArticles", True),
            New TitledLabelLine(Tr("нулта залиха"), FormatInt(zeroStockCount), "zeroStock", True),
            New TitledLabelLine(Tr("негативна залиха"), FormatInt(negativeStockCount), "negativeStock", True),
            New TitledLabelLine(Tr("под минимум"), FormatInt(lowStockCount), "lowStock", True),
            New TitledLabelLine(Tr("над максимум"), FormatInt(aboveMaxCount), "aboveMax", True)})
        StatsBarcodeText.Text = FormatInt(barcodeCount)
        StatsGroupsText.Text = FormatInt(groupsCount)
        StatsHomeMadeText.Text = FormatInt(filtered.AsEnumerable().Count(Function(a) a.Is_Home_Made.GetValueOrDefault(False)))
        ' Kitchen and bar split every filtered article by Is_Kitchen, with null counted as bar, so
        ' the two numbers add up to the filtered count.
        StatsKitchenBarText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("кујна"), FormatInt(filtered.AsEnumerable().Count(Function(a) a.Is_Kitchen.GetValueOrDefault(False))), "kitchen", True),
            New TitledLabelLine(Tr("шанк"), FormatInt(filtered.AsEnumerable().Count(Function(a) Not a.Is_Kitchen.GetValueOrDefault(False))), "bar", True)})
        ' An article counts as production when either Produced or Produced_Gray is non-zero, with
        ' nulls taken as zero.
        StatsReproProductionText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("репро"), FormatInt(filtered.AsEnumerable().Count(Function(a) a.Is_Repro.GetValueOrDefault(False))), "repro", True),
            New TitledLabelLine(Tr("производствени"), FormatInt(filtered.AsEnumerable().Count(Function(a) a.Produced.GetValueOrDefault(0D) <> 0D OrElse a.Produced_Gray.GetValueOrDefault(0D) <> 0D)), "production", True)})
        StatsDecimalIntegerText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("децимални"), FormatInt(filtered.AsEnumerable().Count(Function(a) a.Is_Decimal_Quantity)), "decimal", True),
            New TitledLabelLine(Tr("целобројни"), FormatInt(filtered.AsEnumerable().Count(Function(a) Not a.Is_Decimal_Quantity)), "integer", True)})
        StatsPublicText.Text = FormatInt(filtered.AsEnumerable().Count(Function(a) a.Is_Public))
        StatsAveragePriceText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("прос. набавна"), FormatMoney(AverageNullable(filtered, Function(a) a.Price_In)), Nothing, False),
            New TitledLabelLine(Tr("прос. продажна"), FormatMoney(AverageNullable(filtered, Function(a) a.Price_Out)), Nothing, False)})
        ' A null tax rate counts as zero, so articles with no tax value fall into the no-VAT
        ' counts.
        StatsTaxText.SetItems(New TitledLabelLine() {
            New TitledLabelLine(Tr("без ДДВ влез"), FormatInt(filtered.AsEnumerable().Count(Function(article) article.Tax_In.GetValueOrDefault(0D) = 0D)), "taxInZero", True),
            New TitledLabelLine(Tr("без ДДВ излез"), FormatInt(filtered.AsEnumerable().Count(Function(article) article.Tax_Out.GetValueOrDefault(0D) = 0D)), "taxOutZero", True)})
        ' Shows "-" when no filtered article has a Last_Edit value.
        StatsEditedText.Text = If(lastEditDate = Date.MinValue, "-", $"{lastEditDate:dd.MM.yyyy HH:mm}")
    End Sub

    ''' <summary>
    ''' The watermark shows only while the search text is empty or whitespace. The null guard allows
    ''' calls before both controls exist.
    ''' </summary>
    Private Sub UpdateSearchWatermark()
        If SearchWatermarkTextBlock Is Nothing OrElse SearchTextBox Is Nothing Then Return
        SearchWatermarkTextBlock.Visibility = If(String.IsNullOrWhiteSpace(SearchTextBox.Text), Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Clearing first lets this run again without duplicating columns, and the calls below set the
    ''' display order. ID and Code are numeric but have no format, so they get numeric alignment
    ''' without the zero-as-empty converter.
    ''' </summary>
    Private Sub ConfigureColumns()
        ArticlesDataGrid.Columns.Clear()
        AddTextColumn("ID", "ID", 50, isNumeric:=True, isReadOnly:=True)
        AddTextColumn(Tr("шифра"), "Code", 70, isNumeric:=True)
        AddTextColumn(Tr("добавувачка"), "Supplier_Code", 100)
        AddTextColumn(Tr("назив"), "Name", 310)
        ' The positional arguments are format "N2" and isNumeric True, so the converter path is
        ' used.
        AddTextColumn(Tr("набавна"), "Price_In", 90, "N2", True)
        AddTextColumn(Tr("продажна"), "Price_Out", 90, "N2", True)
        ' The stock display column binds one-way, so it cannot be edited in the grid.
        AddTextColumn(Tr("на лагер"), "On_Stock_Display", 80, isNumeric:=True, isReadOnly:=True)
        AddTextColumn(Tr("ддв влез"), "Tax_In", 70, "N2", True)
        AddTextColumn(Tr("ддв излез"), "Tax_Out", 70, "N2", True)
        AddTextColumn(Tr("група"), "Group_Name", 150, isReadOnly:=True)
        AddTextColumn(Tr("баркод"), "Barcode", 130, isReadOnly:=True)
        AddBooleanIndicatorColumn(Tr("мк"), "Is_Home_Made", 40)
        AddBooleanIndicatorColumn(Tr("лот"), "Lot_Enabled", 42)
        AddBooleanIndicatorColumn(Tr("кујна").ToLower(CultureInfo.CurrentCulture), "Is_Kitchen", 56)
        AddBooleanIndicatorColumn(Tr("рп"), "Is_Repro", 40)
        AddBooleanIndicatorColumn(Tr("усл"), "Is_Service", 45)
        AddBooleanIndicatorColumn(Tr("дц"), "Is_Decimal_Quantity", 40)
        AddBooleanIndicatorColumn(Tr("јв"), "Is_Public", 40)
        AddTextColumn(Tr("посл. примен"), "Last_Received", 120, isReadOnly:=True)
        AddTextColumn(Tr("посл. прод."), "Last_Sold", 120, isReadOnly:=True)
    End Sub

    ''' <summary>
    ''' Read-only columns bind OneWay. Editable ones bind TwoWay with LostFocus, so the source is
    ''' written when the cell editor loses focus, not on each keystroke.
    ''' </summary>
    Private Sub AddTextColumn(header As String, path As String, width As Double,
                                      Optional format As String = Nothing, Optional isNumeric As Boolean = False,
                                      Optional isReadOnly As Boolean = False)
        Dim binding As New Binding(path) With {
            .Mode = If(isReadOnly, BindingMode.OneWay, BindingMode.TwoWay),
            .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus
        }
        ' A numeric column with a format passes the format as ConverterParameter to
        ' _zeroAsEmptyConverter instead of using StringFormat. A non-numeric column with a format
        ' uses StringFormat, and a column with no format gets a plain binding.
        If isNumeric AndAlso Not String.IsNullOrWhiteSpace(format) Then
            binding.Converter = _zeroAsEmptyConverter
            binding.ConverterParameter = format
        ElseIf Not String.IsNullOrWhiteSpace(format) Then
            binding.StringFormat = format
        End If

        ' SortMemberPath uses the bound path, so sorting follows that property. Numeric columns
        ' get a style from CreateNumericTextColumnStyle with a 2-unit right margin, and all other
        ' columns share _leftAlignedTextStyle.
        ArticlesDataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = header,
            .Binding = binding,
            .SortMemberPath = path,
            .Width = width,
            .ElementStyle = If(isNumeric, CreateNumericTextColumnStyle(path, New Thickness(0, 0, 2, 0)), _leftAlignedTextStyle),
            .IsReadOnly = isReadOnly
        })
    End Sub

    ''' <summary>
    ''' Builds the cell template in code: a stretched Grid holding a 12×12 ellipse whose visibility
    ''' is bound to the flag through _booleanToVisibilityConverter. The column is read-only, so
    ''' flags cannot be toggled in the grid, but it can still be sorted by the flag.
    ''' </summary>
    Private Sub AddBooleanIndicatorColumn(header As String, path As String, width As Double)

        Dim cellFactory As New FrameworkElementFactory(GetType(Grid))
        cellFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
        cellFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch)

        Dim ellipseFactory As New FrameworkElementFactory(GetType(Ellipse))
        ellipseFactory.SetValue(FrameworkElement.WidthProperty, 12.0)
        ellipseFactory.SetValue(FrameworkElement.HeightProperty, 12.0)
        ellipseFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        ellipseFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        ' Values set on the template factory outrank setters in _booleanIndicatorStyle for the
        ' same properties, so fill and stroke stay this colour.
        ellipseFactory.SetValue(Shape.FillProperty, New SolidColorBrush(Color.FromRgb(&H6F, &HE0, &H8F)))
        ellipseFactory.SetValue(Shape.StrokeProperty, New SolidColorBrush(Color.FromRgb(&H6F, &HE0, &H8F)))
        ellipseFactory.SetValue(FrameworkElement.StyleProperty, _booleanIndicatorStyle)
        ellipseFactory.SetBinding(UIElement.VisibilityProperty, New Binding(path) With {.Converter = _booleanToVisibilityConverter})
        cellFactory.AppendChild(ellipseFactory)

        Dim cellTemplate As New DataTemplate() With {
            .VisualTree = cellFactory
        }
        Dim column As New DataGridTemplateColumn() With {
            .Header = header,
            .CellTemplate = cellTemplate,
            .IsReadOnly = True,
            .SortMemberPath = path,
            .Width = width
        }
        ArticlesDataGrid.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' Check boxes come first: either the editor itself or the first one nested inside it, with a
    ''' null IsChecked read as False. A text box is parsed by ParseTextValue for the named property.
    ''' With any other editor, the article's current value is read by reflection, and an unknown
    ''' property name throws.
    ''' </summary>
    Private Function GetEditedValue(editingElement As FrameworkElement, propertyName As String, article As Article) As Object
        Dim checkBox = TryCast(editingElement, CheckBox)
        If checkBox Is Nothing Then
            checkBox = FindVisualChild(Of CheckBox)(editingElement)
        End If
        If checkBox IsNot Nothing Then
            Return checkBox.IsChecked.GetValueOrDefault()
        End If

        Dim textBox = TryCast(editingElement, TextBox)
        If textBox IsNot Nothing Then
            Return ParseTextValue(propertyName, textBox.Text)
        End If

        Dim propertyInfo = GetType(Article).GetProperty(propertyName)
        If propertyInfo Is Nothing Then
            Throw New Exception($"Непознато поле: {propertyName}")
        End If

        Return propertyInfo.GetValue(article)
    End Function

    ''' <summary>
    ''' Depth-first search: each child's subtree is searched before its next sibling, and the first
    ''' match is returned. A null parent or no match returns Nothing.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim typed = TryCast(child, T)
            If typed IsNot Nothing Then Return typed
            Dim nested = FindVisualChild(Of T)(child)
            If nested IsNot Nothing Then Return nested
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the element itself first, so a T passed in is returned as is, then walks up the
    ''' visual parents until a match or the root.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim current = child
        While current IsNot Nothing
            Dim typed = TryCast(current, T)
            If typed IsNot Nothing Then Return typed
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    Private Sub SelectArticleGroup(article As Article)
        Try
            ' The picker opens on the current group, with a null Group_ID sent as 0. A Nothing
            ' result means the user cancelled, and nothing changes.
            Dim selectedGroup = ShowArticleGroupPicker(article.Group_ID.GetValueOrDefault())
            If selectedGroup Is Nothing Then Return

            ' The value is saved before the in-memory article changes, so a failed save leaves the
            ' article untouched. Group ID 0 clears the name, and Items.Refresh redraws the rows to
            ' show it.
            SaveArticleValue(article, "Group_ID", selectedGroup.ID)
            article.Group_ID = selectedGroup.ID
            article.Group_Name = If(selectedGroup.ID = 0, String.Empty, selectedGroup.Name)
            ArticlesDataGrid.Items.Refresh()
        Catch ex As Exception
            ' On any failure the error is shown, and all articles are reloaded so the grid matches
            ' the stored data again.
            MessageBox.Show(ex.Message, Tr("Грешка при избор на група"), MessageBoxButton.OK, MessageBoxImage.Error)
            ReloadArticles()
        End Try
    End Sub

End Class
