' Shows a list of articles that can be filtered and picked with the keyboard or mouse.
' LoadArticles stores the full list and marks the control ready. After that, every change to the
' filter text rebuilds ArticlesPreview from that list, refreshes the empty-state text and the
' Select button, and selects the first row. Key handlers on the filter box and the grid move the
' selection and commit it through ArticleSelected. They cancel by raising ArticleSelected with
' Nothing, or raise NewArticleRequested with the trimmed filter text.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ArticlePickerControl
    Inherits UserControl


    ''' <summary>
    ''' The change callback keeps the empty-state text and the Select button in step whenever a
    ''' different collection is assigned to this property.
    ''' </summary>
    Public Shared ReadOnly ArticlesPreviewProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ArticlesPreview),
                                    GetType(ObservableCollection(Of ArticlePickerItem)),
                                    GetType(ArticlePickerControl),
                                    New PropertyMetadata(New ObservableCollection(Of ArticlePickerItem)(),
                                                         AddressOf OnArticlesPreviewChanged))

    ''' <summary>
    ''' This is the unfiltered source list. ApplyFilter always builds the preview from it, so a
    ''' collection assigned to ArticlesPreview from outside is replaced on the next filter pass.
    ''' </summary>
    Private _allArticles As New List(Of ArticlePickerItem)
    ''' <summary>
    ''' Stays False until LoadArticles first runs, so text typed before the list arrives does not
    ''' start a filter pass.
    ''' </summary>
    Private _ready As Boolean

    Public Event ArticleSelected(article As ArticlePickerItem)
    Public Event NewArticleRequested(suggestedName As String)

    Public Property ArticlesPreview As ObservableCollection(Of ArticlePickerItem)
        Get
            Return DirectCast(GetValue(ArticlesPreviewProperty), ObservableCollection(Of ArticlePickerItem))
        End Get
        Set(value As ObservableCollection(Of ArticlePickerItem))
            SetValue(ArticlesPreviewProperty, value)
        End Set
    End Property

    Public ReadOnly Property SelectedPreview As ArticlePickerItem
        Get
            ' Returns Nothing when no row is selected or when the selected item is not an
            ' ArticlePickerItem.
            Return TryCast(ArticlesGrid.SelectedItem, ArticlePickerItem)
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' These run before any articles are loaded, so the empty-state text starts visible and the
        ' Select button starts disabled.
        UpdateEmptyState()
        UpdateActionButtons()
        AddHandler Loaded, AddressOf ArticlePickerControl_Loaded
    End Sub

    Public Sub LoadArticles(articles As IEnumerable(Of ArticlePickerItem))
        ' A Nothing sequence becomes an empty list. ToList takes a snapshot, so later changes to
        ' the caller's sequence do not reach the control.
        _allArticles = If(articles, Enumerable.Empty(Of ArticlePickerItem)()).ToList()
        _ready = True
        ApplyFilter()
    End Sub

    Public Sub LoadArticles(articles As IEnumerable(Of Article))
        ' Each Article is mapped through FromArticle, so a Nothing entry becomes a blank item with
        ' Id 0.
        LoadArticles(If(articles, Enumerable.Empty(Of Article)()).Select(Function(article) ArticlePickerItem.FromArticle(article)))
    End Sub

    Public Sub SelectArticleById(articleId As Integer)
        Dim match As ArticlePickerItem
        If Me.ArticlesPreview IsNot Nothing Then
            ' Only the currently filtered rows are searched. An article hidden by the filter is
            ' not found, and the selection stays as it was.
            match = Me.ArticlesPreview.FirstOrDefault(Function(article) article.Id = articleId)
            If match IsNot Nothing Then
                ArticlesGrid.SelectedItem = match
                ArticlesGrid.ScrollIntoView(match)
            End If

        End If
    End Sub


    Private Sub ArticlePickerControl_Loaded(sender As Object, e As RoutedEventArgs)
        FocusFilter()
    End Sub

    Private Sub FocusFilter()
        FilterTextBox.Focus()
        ' Puts the caret at the end so new typing extends the existing filter.
        FilterTextBox.CaretIndex = FilterTextBox.Text.Length
    End Sub

    Private Sub ApplyFilter()
        Dim filteredItems As New ObservableCollection(Of ArticlePickerItem)
        ' Example: "  12 " is trimmed to "12", and an item with Id 112 passes through its Id text.
        ' A blank query skips Matches and keeps the whole list.
        Dim query = If(FilterTextBox.Text, String.Empty).Trim()
        For Each article In If(query = String.Empty, _allArticles, _allArticles.Where(Function(item) item.Matches(query)))
            filteredItems.Add(article)
        Next

        ' A new collection is always a different reference, so this assignment fires
        ' OnArticlesPreviewChanged. The two update calls that follow repeat that work.
        Me.ArticlesPreview = filteredItems
        UpdateEmptyState()
        UpdateActionButtons()
        ' Selecting the top match after each pass lets Enter commit it without any arrow keys.
        SelectFirstRow()

    End Sub


    Private Sub SelectFirstRow()
        ' With no rows, the selection is cleared and nothing is scrolled.
        If ArticlesGrid Is Nothing OrElse ArticlesGrid.Items.Count = 0 Then
            ArticlesGrid.SelectedItem = Nothing
            Exit Sub
        End If

        ArticlesGrid.SelectedIndex = 0
        ArticlesGrid.ScrollIntoView(ArticlesGrid.SelectedItem)
    End Sub

    Private Shared Sub OnArticlesPreviewChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ArticlePickerControl)
        If control IsNot Nothing Then
            control.UpdateEmptyState()
            control.UpdateActionButtons()
        End If
    End Sub

    Private Sub UpdateEmptyState()
        If EmptyStateText Is Nothing Then Exit Sub

        Dim source = ArticlesPreview
        EmptyStateText.Visibility = If(source Is Nothing OrElse source.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub UpdateActionButtons()
        If SelectButton Is Nothing Then Exit Sub
        ' The button depends on the row count, not on whether a row is selected.
        ' CommitCurrentSelection does nothing when no row is selected.
        SelectButton.IsEnabled = ArticlesPreview IsNot Nothing AndAlso ArticlesPreview.Count > 0
    End Sub

    Private Sub FilterTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Me._ready Then
            ApplyFilter()
        End If
    End Sub

    Private Sub MoveSelection(offset As Integer)
        If ArticlesGrid.Items.Count = 0 Then Return

        ' Clamps to the row range. Example: with 5 rows, row 4 selected and offset 1, Min(4, 5)
        ' keeps the last row. With no selection (index -1) and offset -1, Max(0, -2) picks row 0.
        Dim nextIndex = Math.Max(0, Math.Min(ArticlesGrid.Items.Count - 1, ArticlesGrid.SelectedIndex + offset))
        ArticlesGrid.SelectedIndex = nextIndex
        ArticlesGrid.ScrollIntoView(ArticlesGrid.SelectedItem)
    End Sub

    Private Sub CommitCurrentSelection()
        Dim currentArticle = SelectedPreview
        ' With no row selected no event is raised, so ArticleSelected only receives Nothing from
        ' the Escape branch below.
        If currentArticle Is Nothing Then Exit Sub
        RaiseEvent ArticleSelected(currentArticle)
    End Sub

    Private Sub FilterTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        Select Case e.Key
            Case Key.Enter
                e.Handled = True
                CommitCurrentSelection()

            Case Key.Escape
                e.Handled = True
                ' Escape on a blank filter raises ArticleSelected with Nothing to cancel.
                ' Otherwise, clearing the text fires TextChanged, which reruns ApplyFilter and
                ' shows the full list.
                If String.IsNullOrWhiteSpace(Me.FilterTextBox.Text) Then
                    RaiseEvent ArticleSelected(Nothing)
                Else
                    Me.FilterTextBox.Clear()
                End If

            Case Key.Down
                e.Handled = True
                MoveSelection(1)

            Case Key.Up
                e.Handled = True
                MoveSelection(-1)

            ' F5 commits the selection exactly like Enter.
            Case Key.F5
                e.Handled = True
                CommitCurrentSelection()

            Case Key.Insert
                e.Handled = True
                ' The trimmed filter text is passed as the suggested name for the new article.
                RaiseEvent NewArticleRequested(If(FilterTextBox.Text, String.Empty).Trim())
        End Select
    End Sub

    Private Sub ArticlesGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        CommitCurrentSelection()
    End Sub

    Private Sub ArticlesGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                e.Handled = True
                CommitCurrentSelection()
            Case Key.Escape
                e.Handled = True
                ' In the grid, Escape sends focus back to the filter box instead of cancelling.
                FocusFilter()
            Case Key.Insert
                e.Handled = True
                RaiseEvent NewArticleRequested(If(FilterTextBox.Text, String.Empty).Trim())

        End Select
    End Sub

    Private Sub ArticlesGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        UpdateActionButtons()
    End Sub

    Private Sub SelectButton_Click(sender As Object, e As RoutedEventArgs)
        CommitCurrentSelection()
    End Sub

    Private Sub NewArticleButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent NewArticleRequested(If(FilterTextBox.Text, String.Empty).Trim())
    End Sub

End Class
