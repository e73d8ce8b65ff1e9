' Caches the catalogue of common invoice items for one connection. Read fetches the whole
' common_invoice_items table once and keeps it until called with Reload True. RegisterItem inserts
' a row and forces that reload on success. Each loaded item gets the connection so its
' ChangeStatus can reach the server.
Imports Newtonsoft.Json
Public Class Common_invoice_Items
    Public Property Parent_Connection As User_Connection
    Public Property List As New List(Of Common_Invoice_Item)

    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub

    ''' <summary>
    ''' Set only after a successful read, so a failed read is retried on the next call.
    ''' </summary>
    Dim Loaded As Boolean
    Public Sub Read(Reload As Boolean)
        ' Loaded = 0 holds when Loaded is False, since False compares equal to 0.
        If Loaded = 0 Or Reload = True Then
            Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.ReadData)
            data_in.Tables_To_Read = New List(Of Table_To_Read)
            Dim table_To_Read As New Table_To_Read
            table_To_Read.Database_Name = Parent_Connection.Database
            table_To_Read.Table_Name = "common_invoice_items"
            data_in.Tables_To_Read.Add(table_To_Read)
            Dim data_out As Data_Out = Get_Data(data_in, Parent_Connection.Server_Address)
            If data_out.Success Then
                ' Only the first result table is used, and List is replaced rather than merged.
                List = JsonConvert.DeserializeObject(Of List(Of Common_Invoice_Item))(data_out.Tables_Data(0).Data.ToString)
                For Each x In List
                    x.Parent_Connection = Parent_Connection
                Next
                Loaded = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only name, price and tax are sent; account and archived are not part of the insert.
    ''' </summary>
    Public Sub RegisterItem(Name As String, Price As Decimal, Tax As Decimal)
        Dim lit As New List(Of Insert_Pair)
        lit.Add(New Insert_Pair("name", Name))
        lit.Add(New Insert_Pair("price", Price))
        lit.Add(New Insert_Pair("tax", Tax))
        Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.Insert)
        Dim insert_Data As New Insert_Data
        insert_Data.Database = Parent_Connection.Database
        insert_Data.Table = "common_invoice_items"
        insert_Data.List = lit
        data_in.Insert_Data = insert_Data
        If Get_Data(data_in, Parent_Connection.Server_Address).Success Then
            ' Reload is forced because the Loaded flag would otherwise keep the stale list.
            Read(True)
        End If
    End Sub

End Class
