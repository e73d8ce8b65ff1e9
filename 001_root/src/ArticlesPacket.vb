' Reads and updates a packet of articles stored in two tables: the packet's item rows, and the
' packet row that holds its prices. The constructor picks the table-name prefix once from the
' company, and every query prepends it. Every query filters by ID, so ID must be assigned before
' any method is called. UpdateNormalPrice reads the items through GetArticles, sums them, and
' writes the total back to the packet row.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports root.Domain

Public Class ArticlesPacket

    Private XX As Company
    Private pref As String = ""


    ''' <summary>
    ''' The prefix is fixed here for the object's whole lifetime, so a change to the company's
    ''' source type or prefix later has no effect on this instance.
    ''' </summary>
    Public Sub New(Company As Company)
        XX = Company
        ' MSSQL sources use table names without the company prefix.
        pref = XX.Prefix
        Select Case XX.SourceType
            Case DataSourceType.MSSQL
                pref = ""
        End Select
    End Sub

    Public Property ID As Integer

    Public Property Name As String

    Public Property Articles As Integer

    Public Property NormalPrice As Decimal

    Public Property Price As Decimal

    Public Function GetArticles() As List(Of ArticlesPacketItem)
        Dim Lista As New List(Of ArticlesPacketItem)
        ' Only rows whose packetID equals the current ID are read; a packet with no items yields
        ' an empty list rather than Nothing.
        Dim ds As DataTable = XX.GetRecords("select * from " + pref + "articles_packet_items where packetID = " + CStr(Me.ID))
        For Each row As DataRow In ds.Rows
            Dim API As New ArticlesPacketItem(XX)
            API.ID = CInt(row("id"))
            API.ArtID = CInt(row("article_id"))
            API.Quantity = CDec(row("quantity"))
            Lista.Add(API)
        Next
        Return Lista
    End Function

    Public Sub AddNew(article_id As Integer, Quantity As Decimal)
        ' Quantity is formatted with the invariant culture, so the decimal separator is always a
        ' dot whatever the UI culture; for example 2,5 entered in a comma locale is written as
        ' 2.5.
        XX.RunQuery("insert into " + pref + "articles_packet_items (packetID, article_id, quantity) values (" + "'" + CStr(Me.ID) + "', " + "'" + CStr(article_id) + "', " + "'" + Quantity.ToString(CultureInfo.InvariantCulture) + "'); ", "", "")
    End Sub

    ''' <summary>
    ''' Sums quantity times price over the packet's items; for example 2 × 10 plus 1 × 5.5 gives
    ''' 25.5, which is stored in normal_price and returned. An empty packet stores 0, and the
    ''' NormalPrice property is not assigned here.
    ''' </summary>
    Public Function UpdateNormalPrice() As Decimal
        Dim Lista As List(Of ArticlesPacketItem) = Me.GetArticles()
        Dim tmp As Decimal = 0
        For Each o As ArticlesPacketItem In Lista
            tmp += o.Quantity * o.Price
        Next
        XX.RunQuery("update " + pref + "articles_packets set normal_price = " + tmp.ToString(CultureInfo.InvariantCulture) + " where id = " + CStr(Me.ID), "", "")
        Return tmp
    End Function

    Public Sub UpdatePrice(NewPrice As Decimal)
        ' The database is written first and the Price property updated afterwards, so Price still
        ' holds the old value if RunQuery throws.
        XX.RunQuery("update " + pref + "articles_packets set price = " + NewPrice.ToString(CultureInfo.InvariantCulture) + " where id = " + CStr(Me.ID), "", "")
        Me.Price = NewPrice
    End Sub
End Class
