' Loads a company's article groups as JSON through its parent connection and caches them in List,
' fetching again only on request or when the list is empty.
Imports Newtonsoft.Json

Public Class ArticlesGroups

    Public XX As Company
    Public List As New List(Of ArticleGroup)

    Sub New(Company As Company)
        Me.XX = Company
    End Sub

    Sub Read(Reload As Boolean)

        ' Because an empty list counts as unloaded, an empty result is fetched again on every
        ' call.
        If Reload = True Or List.Count = 0 Then
            List = JsonConvert.DeserializeObject(Of List(Of ArticleGroup))(XX.Parent_Connection.Get_Records("articles_groups", "", "", ""))
        End If

    End Sub

End Class

Public Class ArticleGroup

    Public Property ID As Integer
    Public Property Name As String
    Public Property Description As String
    Public Property Class_ID As String

End Class
