' Holds one dining table's layout, colour, status and the open order items placed on it, and moves
' those items between the on_tables list and the sales tables in the database. Reload rebuilds
' _Items from the opened list held by XX.On_Tables. Bills, Price_Out_Total and
' Artcle_Total_Quantity read only that in-memory list, so they reflect the last Reload or AddItem.
' Close and CloseItems write each item into a monthly sales table and then delete its on_tables
' row. The move and waiter methods only update on_tables rows and leave _Items as it was until the
' next Reload.
Imports MySql.Data.MySqlClient
Imports root.SyneNo

Public Class Table
    Private XX As SyneNo
    Public Sub New(Company As Company)
        XX = Company
    End Sub
    ''' <summary>
    ''' Replaces the object set by the constructor, so every later query and Reload on this table
    ''' goes through the new one.
    ''' </summary>
    Friend Sub Attach(Coffee As SyneNo)
        XX = Coffee
    End Sub
    Private _ID As Integer
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Private _area_ID As Integer
    Public Property area_ID As Integer
        Get
            Return _area_ID
        End Get
        Set(value As Integer)
            _area_ID = value
        End Set
    End Property
    Private _client_id As Integer
    Public Property client_id As Integer
        Get
            Return _client_id
        End Get
        Set(value As Integer)
            _client_id = value
        End Set
    End Property
    Private _Number As Integer
    Public Property Number As Integer
        Get
            Return _Number
        End Get
        Set(value As Integer)
            _Number = value
        End Set
    End Property
    Private _Location_X As Short
    Public Property Location_X As Short
        Get
            Return _Location_X
        End Get
        Set(value As Short)
            _Location_X = value
        End Set
    End Property

    Private _Location_Y As Short
    Public Property Location_Y As Short
        Get
            Return _Location_Y
        End Get
        Set(value As Short)
            _Location_Y = value
        End Set
    End Property

    Private _Dimension_X As Short
    Public Property Dimension_X As Short
        Get
            Return _Dimension_X
        End Get
        Set(value As Short)
            _Dimension_X = value
        End Set
    End Property
    Private _Dimension_Y As Short
    Public Property Dimension_Y As Short
        Get
            Return _Dimension_Y
        End Get
        Set(value As Short)
            _Dimension_Y = value
        End Set
    End Property

    Private _Color_R As Short
    Public Property Color_R As Short
        Get
            Return _Color_R
        End Get
        Set(value As Short)
            _Color_R = value
        End Set
    End Property
    Private _Color_G As Short
    Public Property Color_G As Short
        Get
            Return _Color_G
        End Get
        Set(value As Short)
            _Color_G = value
        End Set
    End Property
    Private _Color_B As Short
    Public Property Color_B As Short
        Get
            Return _Color_B
        End Get
        Set(value As Short)
            _Color_B = value
        End Set
    End Property

    Private _Note As String
    Public Property Note As String
        Get
            Return _Note
        End Get
        Set(value As String)
            _Note = value
        End Set
    End Property
    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property
    Private _Systime As Date
    Public Property Systime As Date
        Get
            Return _Systime
        End Get
        Set(value As Date)
            _Systime = value
        End Set
    End Property
    Private _Last_Edit As Date
    Public Property Last_Edit As Date
        Get
            Return _Last_Edit
        End Get
        Set(value As Date)
            _Last_Edit = value
        End Set
    End Property
    Private _Waiter As Waiter
    Public Property Waiter As Waiter
        Get
            Return _Waiter
        End Get
        Set(value As Waiter)
            _Waiter = value
        End Set
    End Property
    ''' <summary>
    ''' Raised only by AddItem, after the item is already in _Items; Reload fills the list without
    ''' raising it.
    ''' </summary>
    Public Event ItemAdded(sender As DocumentXItemKitchen)
    Private __Items As New List(Of DocumentXItemKitchen)
    Public Property _Items As List(Of DocumentXItemKitchen)
        Get
            Return __Items
        End Get
        Set(value As List(Of DocumentXItemKitchen))
            __Items = value
        End Set
    End Property
    ''' <summary>
    ''' A Nothing value becomes an empty string before escaping, so a missing note or status is
    ''' stored as '' rather than NULL.
    ''' </summary>
    Private Shared Function SqlText(Value As String) As String
        Return MySqlHelper.EscapeString(If(Value, ""))
    End Function
    Public Sub Duplicate()
        Dim Max_Number As Integer = 0
        ' If the query fails or max(number) cannot be converted, the exception is swallowed and
        ' Max_Number stays 0, so the copy gets number 1.
        Try
            Max_Number = CInt(XX.GetRecords("SELECT max(number) as number FROM tables").Rows(0).Item("number"))
        Catch ex As Exception
        End Try
        ' The copy gets the next free number, for example max 7 gives 8, plus this table's area,
        ' position, size, colour, note and status; ID, client_id and the items are not copied.
        Dim MySql As String = "insert into tables set number = " & Max_Number + 1 & ", area_ID = " & area_ID & ", location_x = " & Location_X & ", location_y = " & Location_Y & ", dimension_x = " & Dimension_X & ", dimension_y = " & Dimension_Y & ", color_r = " & Color_R & ", color_g = " & Color_G & ", color_b = " & Color_B & ", note = '" & SqlText(Note) & "', status = '" & SqlText(Status) & "';"
        XX.RunQuery(MySql, "", "")
    End Sub
    Public Sub AddItem(Item As DocumentXItemKitchen)
        ' Every item already on the table must share the new item's Table_Number, otherwise this
        ' throws before anything is added.
        For Each t As DocumentXItemKitchen In _Items
            If t.Table_Number <> Item.Table_Number Then Throw New Exception("Diferent table number deteced")
        Next
        _Items.Add(Item)
        ' Only the first item that arrives while no waiter is set decides the table's waiter;
        ' later items never override it.
        If _Waiter Is Nothing Then _Waiter = Item.Waiter
        RaiseEvent ItemAdded(Item)
    End Sub
    ''' <summary>
    ''' Returns the distinct bill numbers in order of first appearance, e.g. items numbered 3, 3, 5
    ''' give [3, 5].
    ''' </summary>
    Public Function Bills() As List(Of Integer)
        Dim List As New List(Of Integer)
        For Each row As DocumentXItemKitchen In _Items
            If List.Contains(row.Number) = False Then List.Add(row.Number)
        Next
        Return List
    End Function
    Public Function Price_Out_Total() As Decimal
        Dim Result As Decimal = 0
        For Each t As DocumentXItemKitchen In _Items
            ' An item whose product throws is skipped rather than failing the total, e.g. 2 × 1.50
            ' plus 1 × 3.00 gives 6.00.
            Try
                Result += t.Quantity * t.Price_Out
            Catch ex As Exception

            End Try

        Next
        Return Result
    End Function
    Public Sub Reload()
        _Items.Clear()
        ' On_Tables is created on first use, so Reload works even if nothing has loaded it yet.
        If XX.On_Tables Is Nothing Then XX.On_Tables = New On_Tables(XX)
        ' AndAlso binds tighter than OrElse: an item matches if its linked Table has this Number,
        ' or if its own Table_Number equals it.
        Dim List As List(Of DocumentXItemKitchen) = XX.On_Tables.GetOpened.Where(Function(item) item IsNot Nothing AndAlso (item.Table IsNot Nothing AndAlso item.Table.Number = Number OrElse item.Table_Number = Number)).ToList
        ' With no open items the table is treated as free and its waiter is cleared.
        If List.Count = 0 Then
            _Waiter = Nothing
            Return
        End If
        ' The waiter comes from the first matching item that has one, and stays Nothing if none
        ' do.
        _Waiter = List.FirstOrDefault(Function(item) item.Waiter IsNot Nothing)?.Waiter
        For Each t As DocumentXItemKitchen In List
            ' Unlinked items are pointed back at this instance, while items already linked to
            ' another Table object keep that link.
            If t.Table Is Nothing Then t.Table = Me
            _Items.Add(t)
        Next
    End Sub
    Public Sub Close(Dostava As Boolean)
        ' Reload runs first so the close works on the current on_tables rows rather than a stale
        ' list.
        Reload()
        Dim SameBillsList As New List(Of List(Of DocumentXItemKitchen))
        For Each Row As DocumentXItemKitchen In _Items
            ' Unless Dostava is set, every item with Tax_Out 5 is changed to 18 before it is
            ' written.
            If Not Dostava Then
                If Row.Tax_Out = 5 Then Row.Tax_Out = 18
            End If
            Dim Added As Boolean = False
            ' Groups items by bill Number, keeping the order in which each bill first appears.
            For Each t As List(Of DocumentXItemKitchen) In SameBillsList
                If t(0).Number = Row.Number Then
                    Added = True
                    t.Add(Row)
                End If
            Next
            If Added = False Then
                Dim nt As New List(Of DocumentXItemKitchen) From {Row}
                SameBillsList.Add(nt)

            End If
        Next
        For Each t As List(Of DocumentXItemKitchen) In SameBillsList
            Dim MySql As String = ""
            Dim MySql_Delete As String = ""
            For Each r As DocumentXItemKitchen In t
                ' A missing Tax_Out is written as 0.
                Dim Tax As Integer = CInt(If(r.Tax_Out, 0))
                Dim Art As Article = XX.Articles.List.Find(Function(x) x.ID = r.Article_ID)
                ' The target table name comes from the item's Created year and two-digit month, so
                ' month 3 writes to ..._03. Price_in and price_base come from the article catalog,
                ' while price_out comes from the item. Prepared stays NULL unless TimePrepared's
                ' year is past 2000, so an unset date writes NULL. Each insert also increments the
                ' article's out_hits.
                MySql &= "insert into sale_items_coffee_" & r.Created.Year & "_" & r.Created.Month.ToString("00") & " (table_number, number, article_id, client_id, waiter_id, quantity, price_in, price_base, price_out, tax_percent, created, note, prepared) values (" & Number & ", " & r.Number & ", " & r.Article_ID & ", " & client_id & ", " & XX.ActiveWaiter.ID & ", " & Convert.ToString(r.Quantity, Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(Art.Price_In, Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(Art.Price_Out, Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(r.Price_Out, Globalization.CultureInfo.InvariantCulture) & ", " & Tax & ", '" & TimeToSql(r.Systime) & "', '" & SqlText(r.Note) & "', " & If(r.TimePrepared.Year > 2000, "'" & TimeToSql(r.TimePrepared) & "'", "NULL") & "); update articles set out_hits = out_hits + 1 where id = " & r.Article_ID & "; "
                MySql_Delete &= "delete from on_tables where id = " & r.ID & "; "
            Next
            ' Inserts run before the deletes, so rows leave on_tables only after their sales rows
            ' have been sent.
            XX.RunQuery(MySql, "", "")
            XX.RunQuery(MySql_Delete, "", "")
            _Items.Clear()
            _Waiter = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Closes only the given items. Unlike Close, it takes price_base from the item's
    ''' Price_Out_Base and the article ID from Row.Article, and writes no price_in or tax change.
    ''' </summary>
    Public Sub CloseItems(List As List(Of DocumentXItemKitchen))
        Dim MySql As String = ""
        Dim MySql_Delete As String = ""
        Dim ListNumbers As New List(Of Integer)
        For Each Row As DocumentXItemKitchen In List
            If Not ListNumbers.Contains(Row.Number) Then ListNumbers.Add(Row.Number)
            MySql &= "insert into sale_items_coffee_" & Row.Created.Year & "_" & Row.Created.Month.ToString("00") & " (table_number, number, article_id, client_id, waiter_id, quantity, price_base, price_out, tax_percent, created, note, prepared) values (" & Number & ", " & Row.Number & ", " & Row.Article.ID & ", " & client_id & ", " & XX.ActiveWaiter.ID & ", " & Convert.ToString(Row.Quantity, Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(Row.Price_Out_Base, Globalization.CultureInfo.InvariantCulture) & ", " & Convert.ToString(Row.Price_Out, Globalization.CultureInfo.InvariantCulture) & ", " & CInt(If(Row.Tax_Out, 0)) & ", '" & Main_Modul.TimeToSql(Row.Systime) & "', '" & SqlText(Row.Note) & "', " & If(Row.TimePrepared.Year > 2000, "'" & Main_Modul.TimeToSql(Row.TimePrepared) & "'", "NULL") & "); update articles set out_hits = out_hits + 1 where id = " & Row.Article.ID & ";"
            MySql_Delete &= "delete from on_tables where id = " & Row.ID & "; "
        Next
        XX.RunQuery(MySql, "", "")
        XX.RunQuery(MySql_Delete, "", "")
        ' Temp notes are removed once per distinct bill number that was closed.
        Dim NT As New TempNotes
        For Each n As Integer In ListNumbers
            NT.RemoveNote(n)
        Next
        ' Reload refreshes _Items and the waiter from whatever remains open on this table.
        Reload()
    End Sub
    Public Sub Move_Table_From(FromTable As Table)
        ' Every open row of FromTable is renumbered to this table. Neither table's _Items changes
        ' until it is reloaded, and only the source's in-memory waiter is cleared.
        XX.RunQuery("update on_tables set table_number = " & Number & " where table_number = " & FromTable.Number, "", "")
        FromTable.Waiter = Nothing
    End Sub
    Public Sub Move_Bill_From(Items As List(Of DocumentXItemKitchen))
        Dim MySql_Address As String = ""
        For Each Row As DocumentXItemKitchen In Items
            ' Joins the row IDs into one condition, e.g. IDs 4 and 9 give "id = 4 or id = 9".
            MySql_Address &= If(MySql_Address.Length = 0, "", " or ") & "id = " & Row.ID
        Next
        XX.RunQuery("update on_tables set table_number = " & Number & " where " & MySql_Address, "", "")
    End Sub
    Public Sub Change_Waiter_To_Active()
        ' The active waiter takes over every open row with this table's number.
        XX.RunQuery("update on_tables set waiter_id = " & XX.ActiveWaiter.ID & " where table_number = " & Number & "; ", "", "")
    End Sub
    Public Sub Set_New_Location(X As Integer, Y As Integer)
        ' Only the database row changes; Location_X and Location_Y on this object keep their old
        ' values.
        XX.RunQuery("update tables set location_x = " & X & ", location_y = " & Y & " where id = " & ID, "", "")
    End Sub
    ''' <summary>
    ''' Sums the quantities of loaded items with the same article ID, including Item itself if it is
    ''' in _Items.
    ''' </summary>
    Public Function Artcle_Total_Quantity(Item As DocumentXItemKitchen) As Decimal
        Dim Result As Decimal = 0
        For Each t As DocumentXItemKitchen In _Items
            If t.Article.ID = Item.Article.ID Then Result += t.Quantity
        Next
        Return Result
    End Function

End Class
