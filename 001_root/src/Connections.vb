' Loads the open order items kept in the "on_tables" records and fills in any missing date, tax
' percent and time. It then links each item to its table and waiter from the lists the SyneNo
' instance holds, and the summary counts read that cached list. A bill with a table number is
' handed to Create_On_Tables. A bill without one is written as one batch of SQL statements into
' the current month's sale items table. Tables keeps a table list that loads once, attaches each
' table to the company when the company is a SyneNo, and runs its delete and add SQL through the
' company.
Imports MailKit.Net.Imap
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Common
Imports System.Globalization
Imports System.Net.Mail
Imports System.Windows

Public Class On_Tables
    ''' <summary>
    ''' The SyneNo instance that supplies the record connection, the article, table and waiter
    ''' lists, and SQL execution.
    ''' </summary>
    Friend XX As SyneNo

    ''' <summary>
    ''' Each GetOpened call replaces this cache, and the count and total methods read it, so they
    ''' return zero until GetOpened has run.
    ''' </summary>
    Private lst As New List(Of SyneNo.DocumentXItemKitchen)
    Public Sub New(SyneNo As SyneNo)
        XX = SyneNo
    End Sub

    Public Function GetOpened() As List(Of SyneNo.DocumentXItemKitchen)
        Dim st = XX.Parent_Connection.Get_Records("on_tables", "", "", "")
        ' An empty reply means there are no open items: the cache is reset and the articles are
        ' still reloaded, so both return paths leave them fresh.
        If String.IsNullOrWhiteSpace(st) Then
            lst = New List(Of SyneNo.DocumentXItemKitchen)
            XX.Articles.Reload(False)
            Return lst
        End If

        ' The JSON rows are patched in place before deserializing, so every item gets a date: the
        ' existing date is kept, otherwise systime, then created, then today as yyyy-MM-dd. For
        ' example, a row with an empty date and a null systime takes its created text unchanged.
        Dim array = JArray.Parse(st)
        For Each row In array.OfType(Of JObject)()
            Dim dateToken = row("date")

            ' only fill date when missing
            If dateToken Is Nothing OrElse dateToken.Type = JTokenType.Null OrElse String.IsNullOrWhiteSpace(dateToken.ToString()) Then
                Dim rawDate As String = Nothing

                Dim systimeToken = row("systime")
                If systimeToken IsNot Nothing AndAlso systimeToken.Type <> JTokenType.Null AndAlso Not String.IsNullOrWhiteSpace(systimeToken.ToString()) Then
                    rawDate = systimeToken.ToString()
                End If

                ' fallback to created
                If String.IsNullOrWhiteSpace(rawDate) Then
                    Dim createdToken = row("created")
                    If createdToken IsNot Nothing AndAlso createdToken.Type <> JTokenType.Null AndAlso Not String.IsNullOrWhiteSpace(createdToken.ToString()) Then
                        rawDate = createdToken.ToString()
                    End If
                End If

                ' fallback to today
                If String.IsNullOrWhiteSpace(rawDate) Then rawDate = DateTime.Now.ToString("yyyy-MM-dd")
                row("date") = rawDate
            End If
        Next

        ' The loop below reads array(i) beside lst(i), which relies on the list keeping the
        ' array's order and count.
        lst = array.ToObject(Of List(Of SyneNo.DocumentXItemKitchen))()

        For i = 0 To lst.Count - 1
            Dim row = TryCast(array(i), JObject)

            Dim Table As Table = Nothing
            Dim Article As Article = Nothing
            Dim Waiter As Waiter = Nothing

            ' Find returns Nothing when no table has that number, and Tables_Count then skips the
            ' item.
            Table = XX.Tables.List.Find(Function(x) x.Number = lst(i).Table_Number)
            Article = XX.Articles.List.Find(Function(x) x.ID = lst(i).Article_ID.Value)

            Dim Document As New DocumentXItem(Nothing, XX)
            Document.ID = lst(i).ID

            ' A failing lookup, such as Waiter_ID having no value, is swallowed, and the item
            ' keeps a Nothing waiter, which From_Waiters_Count ignores.
            Try
                Waiter = XX.Waiters.List.Find(Function(x) x.ID = lst(i).Waiter_ID.Value)
            Catch ex As Exception

            End Try

            lst(i).Table = Table
            lst(i).Waiter = Waiter

            If row IsNot Nothing Then

                ' TAX
                Dim taxPercentToken = row("tax_percent")
                If taxPercentToken IsNot Nothing AndAlso taxPercentToken.Type <> JTokenType.Null AndAlso Not String.IsNullOrWhiteSpace(taxPercentToken.ToString()) Then
                    Dim taxPercent As Decimal
                    ' The invariant culture is tried first, then the current culture, with
                    ' thousands separators disallowed. For example, "7,5" fails under the
                    ' invariant culture but gives 7.5 under a comma-decimal culture instead of 75.
                    ' If both parses fail, the deserialized tax values are kept.
                    If Decimal.TryParse(taxPercentToken.ToString(), NumberStyles.Any And Not NumberStyles.AllowThousands, CultureInfo.InvariantCulture, taxPercent) OrElse
                       Decimal.TryParse(taxPercentToken.ToString(), NumberStyles.Any And Not NumberStyles.AllowThousands, CultureInfo.CurrentCulture, taxPercent) Then
                        lst(i).Tax_Out = taxPercent
                        lst(i).Tax_Percent = taxPercent
                    End If
                End If

                ' SYSTIME
                Dim systimeToken = row("systime")
                If systimeToken IsNot Nothing AndAlso systimeToken.Type <> JTokenType.Null AndAlso Not String.IsNullOrWhiteSpace(systimeToken.ToString()) Then
                    Dim systime As DateTime
                    ' TryParse uses the current culture; Created is taken from systime only while
                    ' it still holds its default value.
                    If DateTime.TryParse(systimeToken.ToString(), systime) Then
                        lst(i).Systime = systime
                        If lst(i).Created = Nothing Then lst(i).Created = systime
                    End If
                End If

            End If
        Next

        XX.Articles.Reload(False)
        Return lst
    End Function

    ''' <summary>
    ''' Numb and UID are set by reference only on the Create_On_Tables path; a table number of zero
    ''' or below is treated as a counter sale.
    ''' </summary>
    Public Sub CreateBill(List As List(Of SyneNo.DocumentXItemKitchen), Waiter As Waiter, Table_Number As Integer, Client As Client, ByRef Numb As Integer, ByRef UID As Integer, Note As String)
        Dim Table As String = ""

        If Table_Number <= 0 Then
            Table = "sale_items_" & DateTime.Now.Year & "_" & DateTime.Now.Month.ToString("00")
        Else
            Table = "on_tables"
        End If

        If Table_Number > 0 Then

            XX.Create_On_Tables(Table, Waiter, Table_Number, Client, List, DateTime.Now, Note, "- / -", False, False, "", False, "", Numb, UID)
            Return
        End If

        ' The bill number is fetched once from the stored function getBillNumber, so every item in
        ' this bill shares it.
        Dim Number As Integer = XX.GetRecords("select getBillNumber();").Rows(0).Item(0)
        Dim Insert As String = ""
        For Each ITEM In List
            Dim _Art = XX.Articles.List.Find(Function(x) x.ID = ITEM.Article_ID)
            ' Each item inserts a row with table_number 0. price_in and price_base come from the
            ' catalogue article, while price_out and tax_percent come from the item. Numbers are
            ' formatted with the invariant culture so decimals use a dot. The client defaults to
            ' 0, the waiter defaults to ActiveWaiter, and the article's out_hits is then
            ' incremented.
            Insert += "insert into sale_items_coffee_" & DateTime.Now.Year & "_" & DateTime.Now.Month.ToString("00") & " (table_number, number, article_id, client_id, waiter_id, quantity, price_in, price_base, price_out, tax_percent, created, note, prepared) values (0, " & Number & ", " & ITEM.Article_ID & ", " & If(Client Is Nothing, 0, Client.ID) & ", " & If(Waiter Is Nothing, XX.ActiveWaiter.ID, Waiter.ID) & ", " & Convert.ToString(ITEM.Quantity, CultureInfo.InvariantCulture) & ", " & Convert.ToString(_Art.Price_In, CultureInfo.InvariantCulture) & ", " & Convert.ToString(_Art.Price_Out, CultureInfo.InvariantCulture) & ", " & Convert.ToString(ITEM.Price_Out, CultureInfo.InvariantCulture) & ", " & Convert.ToString(ITEM.Tax_Out, CultureInfo.InvariantCulture) & ", '" & NowTimeSql() & "', '" & MySqlHelper.EscapeString(If(ITEM.Note, "")) & "', '" & NowTimeSql() & "'); update articles set out_hits = out_hits + 1 where id = " & ITEM.Article_ID & "; "
            Insert += "CALL xnet_00_x.update_stat_article('"
        Next
        ' An empty item list sends no query.
        If Insert <> "" Then
            XX.RunQuery(Insert, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Counts distinct bill numbers, so items numbered 5, 5 and 7 give 2.
    ''' </summary>
    Public Function Bills_Count() As Integer
        Dim Bills As New List(Of Integer)
        For Each ITEM In lst
            If Not Bills.Contains(ITEM.Number) Then Bills.Add(ITEM.Number)
        Next
        Return Bills.Count
    End Function

    Public Function From_Waiters_Count() As Integer
        Dim Waiter_IDs As New List(Of Integer)
        For Each ITEM In lst
            If ITEM.Waiter IsNot Nothing AndAlso Not Waiter_IDs.Contains(ITEM.Waiter.ID) Then Waiter_IDs.Add(ITEM.Waiter.ID)
        Next
        Return Waiter_IDs.Count
    End Function

    Public Function Tables_Count() As Integer
        Dim Table_Numbers As New List(Of Integer)
        For Each ITEM In lst
            If ITEM.Table IsNot Nothing AndAlso Not Table_Numbers.Contains(ITEM.Table.Number) Then Table_Numbers.Add(ITEM.Table.Number)
        Next
        Return Table_Numbers.Count
    End Function

    ''' <summary>
    ''' Counts cached item rows, not summed quantities.
    ''' </summary>
    Public Function Total_Articles() As Integer
        Return lst.Count
    End Function

    ''' <summary>
    ''' Sums Amount_Out over the cached items.
    ''' </summary>
    Public Function Total_Amount() As Decimal
        Dim Total As Decimal = 0
        For Each ITEM In lst
            Total += ITEM.Amount_Out
        Next
        Return Total
    End Function
End Class


Public Class Tables
    Private XX As Company
    ''' <summary>
    ''' Set after the first Read, so later Read(False) calls skip the fetch.
    ''' </summary>
    Private Loaded As Boolean

    Private _List As List(Of Table)
    Public Property List As List(Of Table)

        Get
            Return _List

        End Get
        Set(ByVal value As List(Of Table))

            _List = value

        End Set
    End Property


    Public Sub New(Company As Company)
        Me.List = New List(Of Table)
        XX = Company
    End Sub


    Public Function Read_Clean() As DataTable
        Return XX.GetRecords("select * from tables")
    End Function


    Public Sub Read(Reload As Boolean)
        If Not Loaded Or Reload = True Then
            ' If the reply deserializes to Nothing, List becomes Nothing and the attach loop below
            ' is skipped.
            _List = JsonConvert.DeserializeObject(Of List(Of Table))(XX.Parent_Connection.Get_Records("tables", "", "", ""))

            ' Tables are attached only when the company is a SyneNo.
            Dim SyneNo = TryCast(XX, SyneNo)
            If SyneNo IsNot Nothing AndAlso List IsNot Nothing Then
                For Each t In List
                    t.Attach(SyneNo)
                Next
            End If

            Loaded = True
        End If

    End Sub

    Public Sub AddItem(Item As Table)
        _List.Add(Item)
    End Sub

    ''' <summary>
    ''' The column order must match the argument order of Rows.Add below.
    ''' </summary>
    Public Function ItemsToDatatable() As DataTable
        Dim Datatable As New DataTable
        Datatable.Columns.Add("id", GetType(Integer))
        Datatable.Columns.Add("area_ID", GetType(Integer))
        Datatable.Columns.Add("client_id", GetType(Integer))
        Datatable.Columns.Add("number", GetType(Integer))
        Datatable.Columns.Add("location_x", GetType(Short))
        Datatable.Columns.Add("location_y", GetType(Short))
        Datatable.Columns.Add("dimension_x", GetType(Short))
        Datatable.Columns.Add("dimensio_y", GetType(Short))
        Datatable.Columns.Add("color_r", GetType(Short))
        Datatable.Columns.Add("color_g", GetType(Short))
        Datatable.Columns.Add("color_b", GetType(Short))
        Datatable.Columns.Add("note", GetType(String))
        Datatable.Columns.Add("systime", GetType(DateTime))
        Datatable.Columns.Add("last_edit", GetType(DateTime))

        For Each Row In List
            Datatable.Rows.Add(Row.ID, Row.area_ID, Row.client_id, Row.Number, Row.Location_X, Row.Location_Y, Row.Dimension_X, Row.Dimension_Y, Row.Color_R, Row.Color_G, Row.Color_B, Row.Note, Row.Systime, Row.Last_Edit)
        Next
        Return Datatable
    End Function

    Public Sub DeleteTable(ID As Integer)
        XX.RunQuery("delete from tables where id = " & ID, "", "")
        ' A forced re-read so that List drops the deleted table.
        Me.Read(True)
    End Sub

    ''' <summary>
    ''' Returns a DataColumn expression for row filtering, with single quotes doubled. For example,
    ''' Data "O'K" with column "note" gives note like '*O''K*'.
    ''' </summary>
    Public Function Filter(Data As String, Optional SpecificColumn As String = "") As String
        ' Without a column name, the filter matches on id equal to Data, compared as text.
        If SpecificColumn <> "" Then Return SpecificColumn & " like '*" & If(Data, "").Replace("'", "''") & "*'" Else Return "convert(id, 'System.String') = '" & If(Data, "").Replace("'", "''") & "'"
    End Function

    Public Sub AddTable()
        Dim maxl = 0

        Try
            ' On an empty table, max(number) is null and the cast throws; the catch leaves maxl at
            ' 0, so the first table gets number 1.
            maxl = XX.GetRecords("SELECT max(number) as number FROM tables").Rows(0)("number")
        Catch ex As Exception

        End Try

        Dim k = "insert into tables set number = " & maxl + 1
        XX.RunQuery(k, "", "")

    End Sub

End Class
