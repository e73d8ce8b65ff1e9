' Loads and changes the invoice item mappings of one managed object. Read asks the server for
' common_invoice_items_map rows filtered by the object's ID and deserializes the JSON with
' Newtonsoft.Json. It then gives each map the object's connection so that Item lookups work.
' RegisterItem and DeleteItem send an insert or delete and, on success, call Read to refresh List.
' On failure List is left as it was.
Imports Newtonsoft.Json
Public Class Common_Invoice_Items_Maps
    ''' <summary>
    ''' The owning object supplies the connection, database, server address and the ID used as the
    ''' filter, so its Parent_Connection must be set before any call.
    ''' </summary>
    Dim OO As Managed_Object

    Sub New(Managed_Object As Managed_Object)
        OO = Managed_Object
    End Sub

    Dim Loaded As Boolean
    Public Property List As New List(Of Common_Invoice_Items_Map)
    ''' <summary>
    ''' Each call queries the server; neither Reload nor Loaded is consulted.
    ''' </summary>
    Public Sub Read(Reload As Boolean)
        Dim data_in As New Data_In(OO.Parent_Connection.User, Operation_Type.ReadData)
        data_in.Tables_To_Read = New List(Of Table_To_Read)
        Dim table_To_Read As New Table_To_Read
        table_To_Read.Database_Name = OO.Parent_Connection.Database
        table_To_Read.Table_Name = "common_invoice_items_map"
        ' The filter is plain text, e.g. an object with ID 7 gives object_id=7.
        table_To_Read.Filter = "object_id=" & OO.ID
        data_in.Tables_To_Read.Add(table_To_Read)
        Dim data_out As Data_Out = Get_Data(data_in, OO.Parent_Connection.Server_Address)
        If data_out.Success Then
            ' Only the first result table is read, matching the single table requested; List is
            ' replaced by a new instance.
            List = JsonConvert.DeserializeObject(Of List(Of Common_Invoice_Items_Map))(data_out.Tables_Data(0).Data.ToString)
            For Each x In List
                ' The maps need the connection because Item and Item_Name dereference
                ' Parent_Connection.
                x.Parent_Connection = OO.Parent_Connection
            Next
        End If
    End Sub

    ''' <summary>
    ''' object_id is taken from the argument, but the reload filters by OO.ID, so the new row
    ''' appears in List only when the two match.
    ''' </summary>
    Public Sub RegisterItem(object_id As Integer, Item_ID As Integer, Price As Decimal, Account As String)
        Dim lit As New List(Of Insert_Pair)
        'fill list
        lit.Add(New Insert_Pair("object_id", object_id))
        lit.Add(New Insert_Pair("item_id", Item_ID))
        lit.Add(New Insert_Pair("price", Price))
        lit.Add(New Insert_Pair("account", Account))
        'do insert
        Dim insert_Data As New Insert_Data
        insert_Data.Database = OO.Parent_Connection.Database
        insert_Data.Table = "common_invoice_items_map"
        insert_Data.List = lit
        Dim data_in As New Data_In(OO.Parent_Connection.User, Operation_Type.Insert)
        data_in.Insert_Data = insert_Data
        If Get_Data(data_in, OO.Parent_Connection.Server_Address).Success Then
            'reload 
            Read(True)
        End If
    End Sub
    ''' <summary>
    ''' ID is the map row's own ID, not the Item_ID it points to.
    ''' </summary>
    Public Sub DeleteItem(ID As Integer)
        Dim delete_data As New Delete_Data
        delete_data.Database = OO.Parent_Connection.Database
        delete_data.Tables = New List(Of String)
        delete_data.Tables.Add("common_invoice_items_map")
        delete_data.ID = ID
        Dim data_in As New Data_In(OO.Parent_Connection.User, Operation_Type.Delete)
        data_in.Delete_Data = delete_data
        If Get_Data(data_in, OO.Parent_Connection.Server_Address).Success Then
            Read(True)
        End If
    End Sub

End Class
