' Shows a company's articles in a data grid, narrowed by a search box and a stats filter, with a
' summary panel and action buttons kept in step. Setting the Company dependency property calls
' ReloadArticles. That method builds the control's own article list, sets lot flags and group
' names on it, then hands it to ApplyFilteredArticles. ApplyFilteredArticles filters that list and
' rebinds the grid. Each path through these methods ends by refreshing the summary, the buttons
' and the watermark together. All visible labels come from Tr, which looks up the current
' language.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ArticlesMain
    Inherits UserControl

#Region "Constructor and Events"

    ''' <summary>
    ''' The full unfiltered set for the current company; every search starts again from this list,
    ''' not from what the grid shows.
    ''' </summary>
    Private _allArticles As List(Of Article)
    Private _leftAlignedTextStyle As Style
    Private _rightAlignedTextStyle As Style
    Private _booleanIndicatorStyle As Style
    Private _selectedArticle As Article
    Private _activeStatsFilter As String

    Public Event NewRequested As NewRequestedEventHandler
    Public Event HistoryRequested As HistoryRequestedEventHandler

    ''' <summary>
    ''' The column styles are built before ConfigureColumns runs, so they already exist when it
    ''' executes.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        _allArticles = New List(Of Article)()

        _leftAlignedTextStyle = CreateTextColumnStyle(HorizontalAlignment.Left, New Thickness(2, 0, 0, 0))
        _rightAlignedTextStyle = CreateTextColumnStyle(HorizontalAlignment.Right, New Thickness(0, 0, 2, 0))
        _booleanIndicatorStyle = CreateBooleanIndicatorStyle()

        ApplyTranslations()
        ConfigureColumns()
        UpdateSearchWatermark()
        UpdateSummary(Nothing)
        UpdateActionButtons()

        ' Focusing waits for Loaded, because the search box cannot take focus before the control
        ' is in the visual tree.
        AddHandler Me.Loaded, AddressOf ArticlesMain_Loaded
    End Sub

    Private Sub ArticlesMain_Loaded(sender As Object, e As RoutedEventArgs)
        ' Fokus na searchbox pri vcituvanje
        Dispatcher.BeginInvoke(
        Sub()
            SearchTextBox.Focus()
            SearchTextBox.SelectAll()
        End Sub,
        System.Windows.Threading.DispatcherPriority.Input)
    End Sub

    Public Sub ApplyTranslations()
        SearchWatermarkTextBlock.Text = Tr("пребарувај")

        NewArticleButton.Content = Tr("Нов артикл")
        DeleteArticleButton.Content = Tr("Бришење")
        HistoryButton.Content = Tr("Историја")
        ExportButton.Content = Tr("Експорт")
        ImportButton.Content = Tr("Импорт")

        SummaryTitleTextBlock.Text = Tr("Сумарник")
        StatsStockQtyText.Title = Tr("вкупна количина")
        StatsBarcodeText.Title = Tr("со баркод")
        StatsGroupsText.Title = Tr("во група")
        StatsHomeMadeText.Title = Tr("мк")
        StatsPublicText.Title = Tr("јавни")
        StatsEditedText.Title = Tr("последна измена")
    End Sub

    Private Shared Function Tr(sourceText As String) As String
        Return TranslateX.TextTranslationData.Translate(sourceText, TranslateX.TranslationManager.CurrentLanguage)
    End Function

#End Region


#Region "Load and Refresh"

    ''' <summary>
    ''' Errors never leave this method: any exception clears the list and grid and is shown in a
    ''' message box instead.
    ''' </summary>
    Public Sub ReloadArticles()
        Try
            ' With no company the grid is rebound to an empty list rather than left showing the
            ' previous company's articles.
            If Me.Company Is Nothing Then
                _allArticles = New List(Of Article)()
                ApplyFilteredArticles()
                Return
            End If

            If Me.Company.Articles Is Nothing Then
                Me.Company.Articles = New Articles(Me.Company)
            End If

            SummaryTextBlock.Text = Tr("Се вчитуваат артикли...")

            ' For a local company connection no reload is done, and the articles already held in
            ' memory are used.
            If Not IsLocalCompanyConnection(Me.Company) Then
                Me.Company.Articles.Reload(True)
            End If

            ' A Nothing list becomes empty, and ToList gives this control a list of its own to
            ' filter.
            _allArticles = If(Me.Company.Articles.List, New List(Of Article)()).ToList()
            ApplyArticleLotSettings()
            ApplyArticleGroupNames()
            ApplyFilteredArticles()
        Catch ex As Exception
            _allArticles = New List(Of Article)()
            ArticlesDataGrid.ItemsSource = Nothing
            UpdateSummary(Nothing)
            UpdateActionButtons()
            UpdateSearchWatermark()
            MessageBox.Show(ex.Message, Tr("Грешка при вчитување артикли"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Only called after ReloadArticles has checked that Company is set. Articles absent from the
    ''' settings get False; for example, with settings {5: True}, ID 5 gets True and ID 7 gets
    ''' False.
    ''' </summary>
    Private Sub ApplyArticleLotSettings()
        Dim settings = Me.Company.GetArticleLotSettings()

        For Each article In _allArticles
            Dim enabled As Boolean = False
            article.Lot_Enabled = If(settings.TryGetValue(article.ID, enabled), enabled, False)
        Next
    End Sub

    ''' <summary>
    ''' WPF calls this only when the value actually changes, so assigning the same company again
    ''' does not reload.
    ''' </summary>
    Private Shared Sub OnCompanyChanged(d As DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ArticlesMain)
        If control IsNot Nothing Then control.ReloadArticles()
    End Sub

    Private Sub ApplyFilteredArticles()
        ' The query is trimmed and lowercased once, so "  AB " becomes "ab" and matches a code
        ' such as "xAb1".
        Dim query = If(SearchTextBox?.Text, String.Empty).Trim().ToLowerInvariant()
        Dim filtered As List(Of Article) = _allArticles

        If query <> String.Empty Then
            filtered = _allArticles.Where(Function(article) ContainsText(article.Code, query) OrElse
                                                            ContainsText(article.Supplier_Code, query) OrElse
                                                            ContainsText(article.Name, query) OrElse
                                                            ContainsText(article.Barcode, query) OrElse
                                                            ContainsValue(article.Group_ID, query)).ToList()
        End If

        ' The stats filter narrows whatever the text search left.
        filtered = ApplyStatsFilter(filtered)

        ' With an empty query, filtered is the same instance as _allArticles. Clearing first
        ' forces the grid to rebind, since setting an unchanged value raises no change.
        ArticlesDataGrid.ItemsSource = Nothing
        ArticlesDataGrid.ItemsSource = filtered

        UpdateSummary(filtered)
        UpdateActionButtons()
        UpdateSearchWatermark()
    End Sub

#End Region


#Region "CSV Columns"

    Private Shared ReadOnly ArticleCsvColumns As String() = {
    "id", "code", "supplier_code", "name", "barcode", "unit",
    "price_in", "price_out", "tax_in", "tax_out", "group_id",
    "is_home_made", "is_kitchen", "is_repro", "is_service",
    "is_decimal_quantity", "is_public"
    }

#End Region


#Region "Constants and Fields"

    ''' <summary>
    ''' Shared by every instance of the control, since the converters hold no per-control state.
    ''' </summary>
    Private Shared ReadOnly _booleanToVisibilityConverter As New BooleanToVisibilityConverter()
    Private Shared ReadOnly _zeroAsEmptyConverter As New ZeroAsEmptyConverter()
    Private Shared ReadOnly _negativeNumberBrushConverter As New NegativeNumberBrushConverter()

#End Region


#Region "Dependency Properties"

    Public Shared ReadOnly IsEmbeddedProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsEmbedded), GetType(Boolean), GetType(ArticlesMain), New PropertyMetadata(False))

    Public Shared ReadOnly CompanyProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Company), GetType(Company), GetType(ArticlesMain), New PropertyMetadata(Nothing, AddressOf OnCompanyChanged))

    Public Property IsEmbedded As Boolean
        Get
            Return CBool(GetValue(IsEmbeddedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsEmbeddedProperty, value)
        End Set
    End Property

    Public Property Company As Company
        Get
            Return DirectCast(GetValue(CompanyProperty), Company)
        End Get
        Set(value As Company)
            SetValue(CompanyProperty, value)
        End Set
    End Property

#End Region


#Region "Search Helpers"

    Private Shared Function ContainsText(value As String, query As String) As Boolean
        ' The query must already be lowercased. Null and whitespace-only values never match.
        Return Not String.IsNullOrWhiteSpace(value) AndAlso value.ToLowerInvariant().Contains(query)
    End Function

    Private Shared Function ContainsValue(value As Integer?, query As String) As Boolean
        ' Matches on the digits as a substring, so query "1" matches group 12 as well as group 1;
        ' a missing group never matches.
        Return value IsNot Nothing AndAlso value.ToString().Contains(query)
    End Function

#End Region

#Region "Formatting Helpers"

    Private Shared Function FormatInt(value As Integer) As String
        ' Uses the current culture's group separator, so 1234567 becomes "1,234,567" under en-US.
        Return value.ToString("N0", CultureInfo.CurrentCulture)
    End Function

    Private Shared Function FormatNumber(value As Decimal) As String
        ' Produces the same output as FormatMoney: two decimals with grouping, so 1234.5 becomes
        ' "1,234.50" under en-US.
        Return value.ToString("N2", CultureInfo.CurrentCulture)
    End Function

    Private Shared Function FormatMoney(value As Decimal) As String
        Return value.ToString("N2", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Nothing values are skipped rather than counted as zero, so {2, Nothing, 4} averages to 3. An
    ''' empty or all-Nothing input returns 0 instead of throwing.
    ''' </summary>
    Private Shared Function AverageNullable(articles As IEnumerable(Of Article), selector As Func(Of Article, Decimal?)) As Decimal
        Dim values = articles.Select(selector).Where(Function(item) item IsNot Nothing).Select(Function(item) item.Value).ToList()
        If values.Count = 0 Then Return New Decimal
        Return values.Average()
    End Function

#End Region


End Class
