' Keeps an in-memory list of one company's articles and writes changes back to the store. The list
' is loaded as JSON through the company's parent connection and kept newest first. Changes go out
' either as Data_In requests sent with Get_Data or as SQL text run through the company, and every
' table name is the company prefix followed by articles. Deletes and renames call the store first
' and update List only after that call returns, while the flag, supplier and barcode setters
' change only the stored row.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class Articles
    ''' <summary>
    ''' Reload assigns a new list instead of clearing this one, so references taken before a reload
    ''' keep the old contents.
    ''' </summary>
    Public List As New List(Of Article)

    Public Property Variations As Variations
    ''' <summary>
    ''' Copied from the company's Prefix once in the constructor; ChangeName and the SQL setters use
    ''' this copy, while Reload and DeleteArticle read XX.Prefix on each call.
    ''' </summary>
    Dim pref As String = ""

    Private XX As Company


    ''' <summary>
    ''' Cache for Top25; the flag starts False, so the first call queries and later calls return
    ''' this same table until a reload is asked for.
    ''' </summary>
    Private dtTopHits As DataTable
    Private TopHitsLoaded As Boolean

    Public Sub New(ByVal Company As Company)
        XX = Company
        pref = XX.Prefix
        Variations = New Variations(XX)
    End Sub

    Public Sub Reload(ByVal Reload As Boolean)

        Dim response As String

        ' Fetches only when forced or when the list is empty, so a company with no articles
        ' queries again on every call.
        If Reload OrElse List.Count <= 0 Then
            response = XX.Parent_Connection.Get_Records(String.Format("{0}articles", XX.Prefix), "", "", "")
            ' A blank response and a JSON null both end as an empty list rather than Nothing, so
            ' callers can always enumerate List.
            If (String.IsNullOrWhiteSpace(response)) Then
                List = New List(Of Article)()
            Else
                List = JsonConvert.DeserializeObject(Of List(Of Article))(response)
                If List Is Nothing Then
                    List = New List(Of Article)()
                End If
                ' Sorted by ID descending, so IDs 3, 9, 5 become 9, 5, 3.
                List = List.OrderByDescending(Function(a) a.ID).ToList
            End If
        End If
    End Sub

    Public Function Get_Next_Code() As Integer
        ' Articles without a code are skipped: codes 4 and 7 give 8, and with no codes Max yields
        ' Nothing, which becomes 0, giving 1.
        Return List.Where(Function(article) article.Code.HasValue).Max(Function(article) article.Code).GetValueOrDefault() + 1
    End Function
    Public Sub DeleteArticle(ByVal Company As Company, ByVal Connection As User_Connection, ByVal ID As Integer)
        Dim dtOut As Data_Out

        dtOut = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Delete) With {
            .Delete_Data = New Delete_Data With {
                .Database = XX.Parent_Connection.Database,
                .Tables = New List(Of String) From {String.Format("{0}articles", XX.Prefix)},
                .ID = ID
            }
        }, XX.Parent_Connection.Server_Address)

        ' On failure the server message is thrown and the list is left as it was.
        If Not dtOut.Success Then
            Throw New InvalidOperationException(dtOut.Message)
        End If

        ' If no article has this ID, Find returns Nothing and Remove leaves the list unchanged.
        List.Remove(List.Find(Function(x) x.ID = ID))
    End Sub

    Public Sub Delete_Census(ByVal Company As Company, ByVal ID As Integer)
        Company.RunQuery("call delete_census(" & ID & ");", "", "")

        For Each C As Article In List
            If C.ID = ID Then
                ' Exit For right after Remove is needed, since continuing a For Each over a
                ' changed list throws.
                List.Remove(C)
                Exit For
            End If
        Next
    End Sub

    Public Sub ChangeName(ByVal ID As Integer, ByVal Value As String)
        Dim up As New Update_Data With {
            .Tables = New List(Of String) From {pref & "articles"},
            .ID = ID,
            .Database = XX.Parent_Connection.Database,
            .Columns = New List(Of Insert_Pair) From {
                New Insert_Pair("name", Value.Trim)
            }
        }

        Dim dtOut As Data_Out = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Update) With {.Update_Data = up}, XX.Parent_Connection.Server_Address)

        ' A failed update throws before the cached name changes, keeping List and the store in
        ' step.
        If Not dtOut.Success Then
            Throw New Exception("Failed to update article name. Reason: " & vbCrLf & dtOut.Message)
        End If

        List.Find(Function(x) x.ID = ID).Name = Value.Trim()
    End Sub

    Public Sub Set_Is_Repro(ByVal ID As Integer, ByVal Value As Boolean)
        Dim y As Integer = 0

        If Value Then
            y = 1
        End If

        ' The Boolean is stored as 1 or 0; the article in List keeps its old value.
        XX.RunQuery("update " & pref & "articles set is_repro = " & y & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_Is_Service(ByVal ID As Integer, ByVal Value As Boolean)
        Dim y As Integer = 0

        If Value Then
            y = 1
        End If

        XX.RunQuery("update " & pref & "articles set is_service = " & y & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_Is_Home_Made(ByVal ID As Integer, ByVal Value As Boolean)
        Dim y As Integer = 0

        If Value Then
            y = 1
        End If

        XX.RunQuery("update " & pref & "articles set is_home_made = " & y & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_Is_Kitchen(ByVal ID As Integer, ByVal Value As Boolean)
        Dim y As Integer = 0

        If Value Then
            y = 1
        End If

        XX.RunQuery("update " & pref & "articles set is_kitchen = " & y & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_Is_Decimal_Quantity(ByVal ID As Integer, ByVal Value As Boolean)
        Dim y As Integer = 0

        If Value Then
            y = 1
        End If

        XX.RunQuery("update " & pref & "articles set is_decimal_quantity = " & y & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_Is_Public(ByVal ID As Integer, ByVal Value As Boolean)
        Dim y As Integer = 0

        If Value Then
            y = 1
        End If

        XX.RunQuery("update " & pref & "articles set is_public = " & y & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_supplier_id(ByVal ID As Integer, ByVal Value As Integer)
        XX.RunQuery("update " & pref & "articles set supplier_id = " & Value & " where id = " & ID, "", "")
    End Sub

    Public Sub Set_Barcode(ByVal ID As Integer, ByVal Barcode As String)
        ' A Nothing barcode is written as an empty string, and the text is escaped for MySQL
        ' before being placed in quotes.
        XX.RunQuery("update " & pref & "articles set barcode = '" & MySqlHelper.EscapeString(If(Barcode, "")) & "' where id = " & ID, "", "")
    End Sub

    Public Sub Apply_Ignorred_Chars(ByVal Chars As String)

    End Sub

    Public Function Load_Census_Items(ByVal ID As Integer) As DataTable

    End Function

    Public Function Top25(Optional ByVal Reload As Boolean = False) As DataTable
        ' The query runs on first use or when Reload is True; otherwise the cached table is
        ' returned.
        If Not TopHitsLoaded Or Reload Then
            ' Skips repro articles and takes the 32 rows with the most out_hits, highest first.
            dtTopHits = XX.GetRecords("select * from " & pref & "articles where is_repro = 0 order by out_hits desc limit 0, 32")
            TopHitsLoaded = True
        End If

        Return dtTopHits
    End Function

    Public Function Get_Uncensused_Quantities(ByVal From_Date As Date) As List(Of Uncensused_Quantities_Out)

        Dim q_in As New Uncensused_Quantities_In With {
            .Database = XX.Parent_Connection.Database,
            .From_Date = From_Date
        }


    End Function
End Class
