' Represents one article line of a packet. Its name and price are looked up in the company's
' article list by ArtID, and quantity changes and deletions go straight to the
' articles_packet_items table.
Imports MySql.Data.MySqlClient
Public Class ArticlesPacketItem
    Dim XX As Company
    Dim pref As String = ""
    Public Property ID As Integer
    Public Property ArtID As Integer
    Public ReadOnly Property Name As String
        Get
            ' Reload(False) runs before each lookup, so the name reflects the article list at the
            ' time it is read.
            XX.Articles.Reload(False)
            Return XX.Articles.List.Find(Function(x) x.ID = ArtID).Name
        End Get
    End Property
    Public ReadOnly Property Price As Decimal
        Get
            XX.Articles.Reload(False)
            Return XX.Articles.List.Find(Function(x) x.ID = ArtID).Price_Out
        End Get
    End Property

    Public Property Quantity As Decimal
    Sub New(Company As Company)
        XX = Company
        ' The table prefix comes from the company, except for MSSQL sources, which use bare table
        ' names.
        pref = XX.Prefix
        Select Case XX.SourceType
            Case DataSourceType.MSSQL : pref = ""
        End Select
    End Sub
    Public Sub ChangeQuantity(NewValue As Decimal)
        ' Invariant culture keeps a dot as the decimal separator in the SQL, so 2,5 in a comma
        ' culture is written as 2.5.
        XX.RunQuery("update " & pref & "articles_packet_items set quantity = " & NewValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where id = " & ID)
        ' The cached quantity changes only after RunQuery returns.
        _Quantity = NewValue
    End Sub


    Public Sub DeleteMe()
        XX.RunQuery("delete from " & pref & "articles_packet_items where id = " & ID)
    End Sub
End Class
