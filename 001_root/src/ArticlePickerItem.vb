''' <summary>
''' Holds the display fields of one article for the picker. FromArticle builds it from an Article,
''' and Matches decides whether it passes the filter text.
''' </summary>
Public Class ArticlePickerItem
    Public Property Id As Integer
    Public Property Code As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Barcode As String = String.Empty
    Public Property GroupName As String = String.Empty

    Public ReadOnly Property DisplayName As String
        Get
            If String.IsNullOrWhiteSpace(Me.Code) Then
                Return Me.Name
            End If
            ' Example: Code "42" and Name "Milk" give "42 - Milk", while a blank Code gives just
            ' "Milk".
            Return $"{Code} - {Name}"
        End Get
    End Property

    Public Function Matches(query As String) As Boolean
        If String.IsNullOrWhiteSpace(query) Then Return True

        ' Text fields compare case-insensitively under the current culture, but the Id test uses
        ' String.Contains, which is ordinal.
        Return Contains(DisplayName, query) _
            OrElse Contains(Barcode, query) _
            OrElse Contains(GroupName, query) _
            OrElse Id.ToString().Contains(query)
    End Function

    Public Shared Function FromArticle(article As Article) As ArticlePickerItem
        If article Is Nothing Then Return New ArticlePickerItem()

        Return New ArticlePickerItem() With {
            .Id = article.ID,
            .Code = If(article.Code.HasValue, article.Code.Value.ToString(), String.Empty),
            .Name = If(article.Name, String.Empty),
            .Barcode = If(article.Barcode, String.Empty),
            .GroupName = If(article.Group_Name, String.Empty)
        }
    End Function

    Private Shared Function Contains(value As String, query As String) As Boolean
        ' A Nothing value is treated as empty, so it matches no non-empty query.
        Return (If(value, String.Empty)).IndexOf(query, StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function
End Class
