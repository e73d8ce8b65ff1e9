' Loads the payments whose date falls within a range. Read builds a date filter on
' managed_object_payments, deserializes the first result table and attaches the connection to each
' payment. When the server reports failure, List keeps its previous contents.
Imports Newtonsoft.Json
Public Class Managed_Object_Payments

    Public Parent_Connection As User_Connection
    Public List As New List(Of Managed_Object_Payment)
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub

    Public Sub Read(From_Date As Date, To_Date As Date)
        Dim tables_To_Read As New List(Of Table_To_Read)
        Dim table_To_Read As New Table_To_Read
        table_To_Read.Database_Name = Parent_Connection.Database
        table_To_Read.Table_Name = "managed_object_payments"
        ' Both dates are cut to their day as yyyy-MM-dd, so any time part is dropped; SQL between
        ' includes both ends.
        table_To_Read.Filter = $"date between '{From_Date.ToString("yyyy-MM-dd")}' and '{To_Date.ToString("yyyy-MM-dd")}'"
        tables_To_Read.Add(table_To_Read)
        Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.ReadData)
        data_in.Tables_To_Read = tables_To_Read
        'get data
        Dim data_out As Data_Out = Get_Data(data_in, Parent_Connection.Server_Address)
        'check
        If data_out.Success Then
            List = JsonConvert.DeserializeObject(Of List(Of Managed_Object_Payment))(data_out.Tables_Data(0).Data.ToString)
            For Each x In List
                ' Each payment needs the connection for its Managed_Object and Resident lookups.
                x.Parent_Connection = Parent_Connection
            Next
        End If
    End Sub


End Class
