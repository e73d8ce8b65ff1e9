' Loads documents and their line items from the server, and records document changes in a history
' table. DocumentXs.Read sends one ReadDocuments request and turns each returned header and item
' table from JSON into objects. It then attaches items to documents by shared UID, sets each
' document's back link to the collection and rebuilds the summary. DocumentHistoryLog reaches the
' connection only through that back link. Logging reports problems as a failed Data_Out, while
' Read throws on a failed response.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module DocumentHistoryLog
    ''' <summary>
    ''' Guards run in the order document, collection, connection, company, and the first one that
    ''' fails returns a failed result with no server call. Otherwise one row goes into
    ''' log_documents. A missing user is logged as 0, and Nothing texts are logged as empty strings.
    ''' </summary>
    Public Function Write(Document As DocumentX, Operation As String, Optional OldValue As String = "", Optional NewValue As String = "", Optional Value As String = "") As Data_Out
        If Document Is Nothing Then
            Return Failed("нема документ за историја.")
        End If

        If Document.Parent_Documents Is Nothing OrElse Document.Parent_Documents.Parent_Connection Is Nothing Then
            Return Failed("документот нема конекција за историја.")
        End If

        Dim Connection As User_Connection = Document.Parent_Documents.Parent_Connection
        If Connection.Company Is Nothing Then
            Return Failed("конекцијата нема фирма за историја.")
        End If

        Dim User_ID As Integer = If(Connection.User Is Nothing, 0, Connection.User.ID)
        Dim Insert As New Insert_Data With {
            .Database = Connection.Database,
            .Table = "log_documents",
            .List = New List(Of Insert_Pair) From {
                New Insert_Pair("document_id", NumberText(Document.ID)),
                New Insert_Pair("document_uid", NumberText(Document.UID)),
                New Insert_Pair("document_number", NumberText(Document.Number)),
                New Insert_Pair("source_table", SourceTable(Document)),
                New Insert_Pair("user_id", User_ID.ToString(Globalization.CultureInfo.InvariantCulture)),
                New Insert_Pair("operation", SafeText(Operation)),
                New Insert_Pair("old_value", SafeText(OldValue)),
                New Insert_Pair("new_value", SafeText(NewValue)),
                New Insert_Pair("value", SafeText(Value)),
                New Insert_Pair("pc_name", Environment.MachineName)
            }
        }

        Return Get_Data(New Data_In(Connection.User, Operation_Type.Insert) With {
            .Insert_Data = Insert
        }, Connection.Server_Address)
    End Function

    Public Function ChangeColumn(Document As DocumentX, ColumnName As String, OldValue As Object, NewValue As Object, Optional Value As Object = Nothing) As Data_Out
        ' A change of column price from 10 to 12.5 logs operation "cc: price" with old "10" and
        ' new "12.5", written the same way under any culture.
        Return Write(Document, "cc: " & SafeText(ColumnName), ToLogText(OldValue), ToLogText(NewValue), ToLogText(Value))
    End Function

    Public Function ChangeClient(Document As DocumentX, OldClientId As Object, NewClientId As Object) As Data_Out
        Return Write(Document, "change client", ToLogText(OldClientId), ToLogText(NewClientId))
    End Function

    Public Function DeleteItem(Document As DocumentX, Item As DocumentXItem) As Data_Out
        If Item Is Nothing Then
            Return Failed("нема ставка за историја.")
        End If

        ' Packs the item as ID;Article_ID;Name;Quantity;Price_Out, with semicolons stripped from
        ' the name so it cannot add fields. For example, ID 7, article 12, name "A;B", quantity
        ' 2.5 and price 100 give "7;12;AB;2.5;100".
        Dim Value As String = String.Join(";", {ToLogText(Item.ID), ToLogText(Item.Article_ID), SafeText(Item.Name).Replace(";", ""), ToLogText(Item.Quantity), ToLogText(Item.Price_Out)})
        Return Write(Document, "di", , , Value)
    End Function

    Public Function AddItem(Document As DocumentX, Item As DocumentXItem) As Data_Out
        If Item Is Nothing Then
            Return Failed("нема ставка за историја.")
        End If

        Dim Value As String = String.Join(";", {ToLogText(Item.ID), ToLogText(Item.Article_ID), SafeText(Item.Name).Replace(";", ""), ToLogText(Item.Quantity), ToLogText(Item.Price_Out)})
        Return Write(Document, "ai", , , Value)
    End Function

    Public Function AddToSale(Document As DocumentX, SaleDocument As DocumentX) As Data_Out
        If SaleDocument Is Nothing Then
            Return Failed("нема продажба за историја.")
        End If

        ' The sale's number becomes the new value and its UID the extra value, each "0" when
        ' unset.
        Return Write(Document, "add to sale", "", NumberText(SaleDocument.Number), NumberText(SaleDocument.UID))
    End Function

    Public Function Archive(Document As DocumentX, OldValue As Object, NewValue As Object) As Data_Out
        Return ChangeColumn(Document, "archived", OldValue, NewValue)
    End Function

    ''' <summary>
    ''' Builds the logged table name as prefix, base name and year suffix, adding the prefix only
    ''' when the name does not already start with it (case-insensitive). For example, "docs" with
    ''' prefix "abc_" and suffix "_s" gives "abc_docs_s", while "abc_docs" is not prefixed twice.
    ''' With no base name the result is empty.
    ''' </summary>
    Private Function SourceTable(Document As DocumentX) As String
        Dim Table As String = If(Document.Parent_Documents?.Items_Table_Name, "")
        Dim Prefix As String = If(Document.Parent_Documents?.Parent_Connection?.Company?.Prefix, "")
        Dim Suffix As String = Document.Year_Sufix

        If String.IsNullOrWhiteSpace(Table) Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(Prefix) AndAlso Not Table.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then
            Table = Prefix & Table
        End If

        Return Table & Suffix
    End Function

    Private Function NumberText(value As Integer?) As String
        Return value.GetValueOrDefault().ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Nothing gives empty text, dates become yyyy-MM-dd HH:mm:ss and booleans become 1 or 0. Other
    ''' IFormattable values use the invariant culture, so a decimal 1234.5 is "1234.5" on any
    ''' machine.
    ''' </summary>
    Private Function ToLogText(value As Object) As String
        If value Is Nothing Then Return ""

        If TypeOf value Is Date Then
            Return DirectCast(value, Date).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If

        If TypeOf value Is DateTime Then
            Return DirectCast(value, DateTime).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End If

        If TypeOf value Is Boolean Then
            Return If(DirectCast(value, Boolean), "1", "0")
        End If

        If TypeOf value Is Boolean? Then
            Dim Value_Boolean As Boolean? = DirectCast(value, Boolean?)
            Return If(Value_Boolean.HasValue, If(Value_Boolean.Value, "1", "0"), "")
        End If

        If TypeOf value Is IFormattable Then
            Return DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
        End If

        Return value.ToString()
    End Function

    Private Function SafeText(value As String) As String
        Return If(value, "")
    End Function

    Private Function Failed(message As String) As Data_Out
        Return New Data_Out With {
            .Success = False,
            .Message = message
        }
    End Function
End Module

''' <summary>
''' Holds the documents read from one header and item table pair, a flat list of all their items,
''' and a summary built from them.
''' </summary>
Public Class DocumentXs
    Public Property Parent_Connection As User_Connection
    ''' <summary>
    ''' Header table name, set from the constructor's Base_Table_Name; the parameter named
    ''' Items_Table_Name fills Stavki_Table_Name instead.
    ''' </summary>
    Public Items_Table_Name As String
    Public Stavki_Table_Name As String
    Public Items As New List(Of DocumentX)
    Public Stavki As New List(Of DocumentXItem)
    Public Property Rekapitular_Active_Archived As Rekapitular_Active_Archived

    Public Sub New(Connection As User_Connection, Base_Table_Name As String, Items_Table_Name As String)
        Parent_Connection = Connection
        Me.Items_Table_Name = Base_Table_Name
        Stavki_Table_Name = Items_Table_Name
    End Sub

    ''' <summary>
    ''' Both lists are cleared before the request, so a failed read throws with the server's message
    ''' and leaves them empty. Zero IDs, the None type, and an empty date column or filter are sent
    ''' to the server as given.
    ''' </summary>
    Public Sub Read(From_Date As Date, To_Date As Date, Optional Client_ID As Integer = 0, Optional User_ID As Integer = 0, Optional Type As DocumentType = DocumentType.None, Optional Warehouse_ID As Integer = 0, Optional Date_Column As String = "", Optional Have_Suffix As Boolean = True, Optional Filter As String = "")
        Items.Clear()
        Stavki.Clear()

        Dim Document_Data_In As New Document_Data_In With {
            .Base_Name = Items_Table_Name,
            .Items_Name = Stavki_Table_Name,
            .Client_ID = Client_ID,
            .Database = Parent_Connection.Database,
            .From_Date = From_Date,
            .To_Date = To_Date,
            .Year_Sufix = Have_Suffix,
            .Internal_ID = Parent_Connection.Internal_ID,
            .User_ID = User_ID,
            .Warehouse_ID = Warehouse_ID,
            .Date_Column = Date_Column,
            .Filter = Filter
        }

        Dim Data As Data_Out = Get_Data(New Data_In(Parent_Connection.User, Operation_Type.ReadDocuments) With {
            .Documents_Data = New List(Of Document_Data_In) From {Document_Data_In}
        }, Parent_Connection.Server_Address)

        If Not Data.Success Then
            Throw New Exception(Data.Message)
        End If

        Dim Item_Tables As List(Of TableInfo) = If(Data.Documents_Result?.Base_Tables, New List(Of TableInfo))
        For Each Item_Table In Item_Tables
            Dim Docs As List(Of DocumentX) = ReadDocumentPayload(Item_Table.data)
            ' Sorting puts the newest UID first within each returned table only, and later tables
            ' are appended after, so with several tables Items is not sorted overall.
            Docs = Docs.OrderByDescending(Function(x) x.UID).ToList

            For Each Doc In Docs
                ' The back link supplies the history log's connection and table name, and every
                ' document gets the Type argument passed to Read.
                Doc.Parent_Documents = Me
                Doc.Type = Type
            Next

            Items.AddRange(Docs)
        Next

        Dim Stavki_Tables As List(Of TableInfo) = If(Data.Documents_Result?.Items_Tables, New List(Of TableInfo))
        For Each Stavka_Table In Stavki_Tables
            Dim Items_New As List(Of DocumentXItem) = ReadTablePayload(Of DocumentXItem)(Stavka_Table.data)
            Stavki.AddRange(Items_New)
        Next

        ' Items without a UID stay in Stavki but are attached to no document.
        Dim Grouped_Stavki As Dictionary(Of Integer, List(Of DocumentXItem)) = Stavki _
            .Where(Function(x) x IsNot Nothing AndAlso x.UID.HasValue) _
            .GroupBy(Function(x) x.UID.Value) _
            .ToDictionary(Function(group) group.Key, Function(group) group.ToList)

        For Each Document In Items
            Dim Child_Items As List(Of DocumentXItem) = Nothing
            If Document IsNot Nothing Then
                ' Documents that share a UID each receive the same item objects, and the loop
                ' below leaves those items pointing at the last such document.
                If Document.UID.HasValue AndAlso Grouped_Stavki.TryGetValue(Document.UID.Value, Child_Items) Then
                    Document.Items.AddRange(Child_Items)
                End If
            End If

            For Each Item In Document.Items
                Item.Parent_Document = Document
            Next
        Next

        Rekapitulacja()
    End Sub

    ''' <summary>
    ''' A missing, null or non-array payload yields an empty list, so one empty table does not stop
    ''' the read.
    ''' </summary>
    Private Shared Function ReadTablePayload(Of T)(payload As Object) As List(Of T)
        Dim Data As JToken = ReadPayloadToken(payload)
        If Data Is Nothing OrElse Data.Type = JTokenType.Null OrElse Data.Type = JTokenType.Undefined Then Return New List(Of T)
        If Data.Type <> JTokenType.Array Then Return New List(Of T)
        Return If(Data.ToObject(Of List(Of T))(), New List(Of T))
    End Function

    Private Shared Function ReadDocumentPayload(payload As Object) As List(Of DocumentX)
        Dim Data As JToken = ReadPayloadToken(payload)
        If Data Is Nothing OrElse Data.Type = JTokenType.Null OrElse Data.Type = JTokenType.Undefined Then Return New List(Of DocumentX)
        If Data.Type <> JTokenType.Array Then Return New List(Of DocumentX)

        Dim Docs As List(Of DocumentX) = If(Data.ToObject(Of List(Of DocumentX))(), New List(Of DocumentX))
        For I As Integer = 0 To Docs.Count - 1
            ' The raw "type" field of each JSON element is parsed into Type_ID, matched by index
            ' with the deserialized list. A value of "3" or 3 gives 3, while a missing or
            ' non-numeric value leaves Type_ID unchanged.
            Dim Type_Token As JToken = Data(I)?("type")
            Dim Type_ID As Integer
            If Type_Token IsNot Nothing AndAlso Integer.TryParse(Type_Token.ToString(), Type_ID) Then
                Docs(I).Type_ID = Type_ID
            End If
        Next

        Return Docs
    End Function

    ''' <summary>
    ''' Nothing becomes an empty array, other objects are serialised and reparsed, and a JSON string
    ''' is parsed again, with blank or "null" giving an empty array. An object with a "data"
    ''' property is unwrapped once, so the string "{\"data\":[...]}" ends up as the inner array.
    ''' </summary>
    Private Shared Function ReadPayloadToken(payload As Object) As JToken
        If payload Is Nothing Then Return New JArray
        Dim Data As JToken = If(TypeOf payload Is JToken, DirectCast(payload, JToken), JToken.Parse(JsonConvert.SerializeObject(payload)))

        If Data.Type = JTokenType.String Then
            Dim TextPayload As String = Data.Value(Of String)()
            If String.IsNullOrWhiteSpace(TextPayload) OrElse String.Equals(TextPayload.Trim(), "null", StringComparison.OrdinalIgnoreCase) Then
                Return New JArray
            End If

            Data = JToken.Parse(TextPayload)
        End If

        If Data.Type = JTokenType.Object AndAlso Data("data") IsNot Nothing Then
            Data = Data("data")
        End If

        Return Data
    End Function

    ''' <summary>
    ''' Replaces the summary with one built from this collection; code that changes Items outside
    ''' Read must call this again to keep the summary current.
    ''' </summary>
    Public Sub Rekapitulacja()
        Rekapitular_Active_Archived = New Rekapitular_Active_Archived(Me)
    End Sub
End Class
