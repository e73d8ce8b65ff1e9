' Keeps the list of managed objects for a connection. Read loads the managed_objects table once
' unless Reload is True. Unlike the other readers, it throws with the server's message on failure.
' RegisterItem inserts a row and reloads on success, and EditItem and DeleteItem reload the list.
Imports Newtonsoft.Json

Public Class Managed_Objects
    Private Parent_Connection As User_Connection
    Dim Loaded As Boolean
    Public Property List As New List(Of Managed_Object)
    Public Residents As List(Of Resident)
    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub

    Public Sub Read(Reload As Boolean)
        ' Loaded becomes True only after a successful load, so a thrown failure leaves it False
        ' and the next call tries again.
        If Reload = True Or Loaded = False Then
            Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.ReadData)
            data_in.Tables_To_Read = New List(Of Table_To_Read)
            Dim table_To_Read As New Table_To_Read
            table_To_Read.Database_Name = Parent_Connection.Database
            table_To_Read.Table_Name = "managed_objects"
            data_in.Tables_To_Read.Add(table_To_Read)
            Dim data_out As Data_Out = Get_Data(data_in, Parent_Connection.Server_Address)
            ' Success = 0 holds when Success is False.
            If data_out.Success = 0 Then
                Throw New Exception(data_out.Message)
            End If
            ' Newtonsoft.Json uses Managed_Object's parameterless constructor here, so Residents
            ' stays Nothing on these objects.
            List = JsonConvert.DeserializeObject(Of List(Of Managed_Object))(data_out.Tables_Data(0).Data.ToString)
            For Each x In List
                ' Only the connection is filled in; Payment lookups and the maps depend on it.
                x.Parent_Connection = Parent_Connection
            Next
            Loaded = True
        End If

    End Sub

    Public Sub RegisterItem(Name As String, Address As String, Number As String, City As String, Country As String)
        Dim lit As New List(Of Insert_Pair)
        lit.Add(New Insert_Pair("name", Name))
        lit.Add(New Insert_Pair("address", Address))
        lit.Add(New Insert_Pair("number", Number))
        lit.Add(New Insert_Pair("city", City))
        lit.Add(New Insert_Pair("country", Country))

        Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.Insert)
        Dim insert_Data As New Insert_Data
        insert_Data.Database = Parent_Connection.Database
        insert_Data.Table = "managed_objects"
        insert_Data.List = lit
        data_in.Insert_Data = insert_Data
        If Get_Data(data_in, Parent_Connection.Server_Address).Success Then
            ' Reload is forced so the new row shows in List despite Loaded being True.
            Read(True)
        End If
    End Sub

    Public Sub EditItem(Name As String, Address As String, Number As String, City As String, Country As String, ID As Integer)
        Dim SQL As String = "update managed_objects set `name` = '" & Name & "', `address` = '" & Address & "', `number` = '" & Number & "', `city` = '" & City & "', `country` = '" & Country & "' where id = " & ID & "; "

        ' Forces a fresh read so List reflects whatever the server now holds.
        Read(True)
    End Sub

    Public Sub DeleteItem(ID As Integer)
        ' Forces a fresh read so List reflects whatever the server now holds.
        Read(True)
    End Sub

End Class
