' Hosts the article picker control in a dialog and turns its events into a dialog result. The list
' given to the constructor is handed to the control once the window has loaded. A chosen article
' is stored in SelectedArticle and closes the dialog with True, while a Nothing selection or the
' close button closes it with False. New-article requests are forwarded unchanged through the
' window's own event, and the window stays open.
Imports System.Windows
Imports System.Windows.Input

Public Class ArticlePickerWindow
    Public Property SelectedArticle As ArticlePickerItem

    Public Event NewArticleRequested(suggestedName As String)

    Private ReadOnly _articles As IEnumerable(Of ArticlePickerItem)

    Public Sub New(articles As IEnumerable(Of ArticlePickerItem))
        InitializeComponent()
        _articles = articles
        AddHandler ArticlePickerControlHost.ArticleSelected, AddressOf Me.ArticlePickerControlHost_ArticleSelected
        AddHandler ArticlePickerControlHost.NewArticleRequested, AddressOf Me.ArticlePickerControlHost_NewArticleRequested
        AddHandler Loaded, AddressOf Me.ArticlePickerWindow_Loaded
    End Sub

    Private Sub ArticlePickerWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ArticlePickerControlHost.LoadArticles(Me._articles)
    End Sub

    Public Sub LoadArticles(articles As IEnumerable(Of ArticlePickerItem))
        ' Replaces the control's list. This also happens at load time, when the constructor's list
        ' is passed in.
        ArticlePickerControlHost.LoadArticles(articles)
    End Sub

    Private Sub ArticlePickerControlHost_ArticleSelected(article As ArticlePickerItem)
        ' Nothing arrives when Escape is pressed on an empty filter, and it is treated as a
        ' cancel.
        If article Is Nothing Then
            Me.DialogResult = False
            Me.Close()

            Exit Sub

        End If
        Me.SelectedArticle = article
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove only works while the left button is held, so it is called only in that state.
        If e.ButtonState = MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub


    Private Sub ArticlePickerControlHost_NewArticleRequested(suggestedName As String)
        RaiseEvent NewArticleRequested(suggestedName)
    End Sub

End Class
