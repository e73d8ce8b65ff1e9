' Keeps the characters that article search ignores. They are read from the company settings once
' and cached, and are removed from search text.
Imports MySql.Data.MySqlClient

Public Class ArticleSearchSettings
    Dim XX As Company
    Sub New(Company As Company)
        XX = Company
    End Sub

    Dim LastReaded As String
    Dim Readed As Boolean
    Public Property Chars As String
        Get
            ' Only the first read hits the settings store. Later reads return the cached string
            ' until the setter replaces it.
            If Not Readed Then
                LastReaded = XX.GetSettings("Search article ignored chars")
                Readed = True
                ' Any failure while applying the characters to the article list is swallowed, so
                ' reading the property does not throw from there.
                Try
                    XX.Articles.Apply_Ignorred_Chars(LastReaded)
                Catch ex As Exception

                End Try

            End If
            Return LastReaded
        End Get
        Set(value As String)
            XX.SaveSettings("Search article ignored chars", value)
            LastReaded = value
        End Set
    End Property

    Public Sub IgnoreChars(ByRef Original As String)
        ' Each character is removed everywhere it occurs. For example, with Chars "-." the input
        ' "AB-1.2" becomes "AB12".
        For Each item In Chars
            Original = Original.Replace(item, "")
        Next
    End Sub
End Class
