' Loads and edits residents. Read fetches the residents table once unless Reload is True and sets
' each resident's Parent_Object. RegisterItem and EditItem send an insert or update through
' Parent_Object's connection and throw InvalidOperationException when the server reports failure.
' Unlike the other collections, they do not reload List, so a caller must call Read(True) to see
' the change.
Imports Newtonsoft.Json

Public Class Residents
    Dim Parent_Connection As User_Connection
    ''' <summary>
    ''' May be Nothing, as when Managed_Object_Payment creates a connection-wide instance; then
    ''' RegisterItem and EditItem fail on Parent_Object.Parent_Connection, while Read still works.
    ''' </summary>
    Dim Parent_Object As Managed_Object
    Public List As New List(Of Resident)
    Public Sub New(Connection As User_Connection, Managed_Object As Managed_Object)
        Parent_Connection = Connection
        Parent_Object = Managed_Object
    End Sub

    Dim Loaded As Boolean
    Dim LastActive As ActiveStatus = ActiveStatus.All
    Public Sub Read(Reload As Boolean)


        ' Loaded = 0 holds when Loaded is False, since False compares equal to 0.
        If Loaded = 0 Or Reload = True Then
            'build data
            Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.ReadData)
            data_in.Tables_To_Read = New List(Of Table_To_Read)
            Dim table_To_Read As New Table_To_Read
            table_To_Read.Database_Name = Parent_Connection.Database
            ' No filter is set, so List holds every row of residents, not only those of
            ' Parent_Object.
            table_To_Read.Table_Name = "residents"
            data_in.Tables_To_Read.Add(table_To_Read)
            'get data
            Dim data_out As Data_Out = Get_Data(data_in, Parent_Connection.Server_Address)
            'check
            If data_out.Success Then
                List = JsonConvert.DeserializeObject(Of List(Of Resident))(data_out.Tables_Data(0).Data.ToString)
                For Each x In List
                    ' Only Parent_Object is assigned, so residents read with a Nothing parent get
                    ' no link to any object.
                    x.Parent_Object = Parent_Object
                Next
                ' Set only after success, so a failed read is retried on the next call.
                Loaded = True
            End If
        End If
    End Sub

    Public Sub RegisterItem(Name As String, Surname As String, PID As String, HouseNumber As String, Phone As String,
                            Object_ID As Integer, Archived As Boolean)

        Dim lit As New List(Of Insert_Pair)
        lit.Add(New Insert_Pair("name", Name))
        lit.Add(New Insert_Pair("surname", Surname))
        lit.Add(New Insert_Pair("pid", PID))
        lit.Add(New Insert_Pair("house_number", HouseNumber))
        lit.Add(New Insert_Pair("phone", Phone))
        lit.Add(New Insert_Pair("object_id", Object_ID))
        ' Stored as 1 or 0: True sends 1 and False sends 0.
        lit.Add(New Insert_Pair("archived", If(Archived, 1, 0)))

        ' Uses Parent_Object's connection rather than the Parent_Connection given to the
        ' constructor.
        Dim data_in As New Data_In(Parent_Object.Parent_Connection.User, Operation_Type.Insert)
        Dim insert_Data As New Insert_Data
        insert_Data.Database = Parent_Object.Parent_Connection.Database
        insert_Data.Table = "residents"
        insert_Data.List = lit
        data_in.Insert_Data = insert_Data

        If Not Get_Data(data_in, Parent_Object.Parent_Connection.Server_Address).Success Then
            ' A failed insert throws rather than returning silently, unlike the other collections'
            ' RegisterItem.
            Throw New InvalidOperationException("The resident could not be registered.")
        End If
    End Sub

    Public Sub EditItem(Name As String, Surname As String, PID As String, HouseNumber As String, Phone As String, ID As Integer)
        ' object_id and archived are not included, so an edit cannot move a resident to another
        ' object or change its archive state.
        Dim lit As New List(Of Insert_Pair)
        lit.Add(New Insert_Pair("name", Name))
        lit.Add(New Insert_Pair("surname", Surname))
        lit.Add(New Insert_Pair("pid", PID))
        lit.Add(New Insert_Pair("house_number", HouseNumber))
        lit.Add(New Insert_Pair("phone", Phone))
        'do update
        Dim data_in As New Data_In(Parent_Object.Parent_Connection.User, Operation_Type.Update)

        Dim update_Data As New Update_Data
        update_Data.Database = Parent_Object.Parent_Connection.Database
        update_Data.Tables = New List(Of String)
        update_Data.Tables.Add("residents")
        update_Data.Columns = lit
        ' ID selects the single residents row to update.
        update_Data.ID = ID
        data_in.Update_Data = update_Data

        If Not Get_Data(data_in, Parent_Object.Parent_Connection.Server_Address).Success Then
            Throw New InvalidOperationException("The resident could not be updated.")
        End If
    End Sub

    Public Sub DeleteItem(ID As Integer)
    End Sub

End Class
