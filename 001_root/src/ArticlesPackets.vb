Imports MySql.Data.MySqlClient
''' <summary>
''' MSSQL sources use no table prefix. Every other source type puts the company prefix before each
''' table name.
''' </summary>
Public Class ArticlesPackets
    Dim XX As Company
    Public Property _Items As New List(Of ArticlesPacket)
    Public Property _DataTable As DataTable
    Dim Loaded As Boolean
    Dim pref As String = ""
    Sub New(Company As Company)
        XX = Company
        pref = XX.Prefix
        Select Case XX.SourceType
            Case DataSourceType.MSSQL : pref = ""
        End Select
    End Sub
    Sub AddNew(Article As ArticlesPacket)


    End Sub
    Sub Filter(Data As String)


    End Sub

    Public Sub DeletePacket(ID As Integer)
        XX.RunQuery("delete from " & pref & "articles_packets where id = " & ID)
    End Sub

    ''' <summary>
    ''' Backslashes and single quotes in the name are doubled, so the name stays a single SQL string literal.
    ''' </summary>
    Sub AddNew(Name As String, Price As Decimal)
        XX.RunQuery("insert into " & pref & "articles_packets (name, price) values ('" & Replace(Replace(Name, "\", "\\"), "'", "''") & "', '" & Price.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'); ")
    End Sub
End Class
