''' <summary>
''' Keeps a company's clients in memory and writes changes to the company's "&lt;Prefix&gt;clients"
''' table through its connection. Read replaces List with freshly deserialized clients ordered by
''' descending ID and links each one back to the company. Registrer builds column/value pairs for an
''' insert and sends them to the server. It retries once if the company's Solved_Exception accepts
''' the failure. DeleteClient passes the table name and the ID to the company's Delete_Row.
''' </summary>
Public Class Clients

    Public Parent_Company As Company

    Sub New(Company As Company)
        Parent_Company = Company
    End Sub

    Public List As New List(Of Client)

    Sub Read(Optional Reload As Boolean = True)
        ' With Reload False, a non-empty List is kept as is. For example, prefix "a_" reads table
        ' "a_clients".
        If Reload Or List.Count = 0 Then
            Dim ID_Number = String.Format("{0}clients", Parent_Company.Prefix)
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Client))(Parent_Company.Parent_Connection.Get_Records(ID_Number))
            ' The highest ID comes first.
            List = (From x In List Order By x.ID Descending).ToList
            ' Each deserialized client is linked to this company here so its methods can reach
            ' Parent_Connection.
            For Each Client In List
                Client.Parent_Company = Parent_Company
            Next
        End If
    End Sub

    Function Registrer(C As Client) As Boolean
        Dim Tbl_Name As String = String.Format("{0}clients", C.Parent_Company.Prefix)
        Dim Item_List As New List(Of Insert_Pair)
        ' Only the name columns for the client's kind are sent, and is_company goes as "1" or "0".
        If C.Is_Company Then
            Item_List.Add(New Insert_Pair("short_name", C.Short_Name))
            Item_List.Add(New Insert_Pair("whole_name", C.Whole_Name))
        Else
            Item_List.Add(New Insert_Pair("person_name", C.Person_Name))
            Item_List.Add(New Insert_Pair("person_surname", C.Person_Surname))
        End If
        Item_List.Add(New Insert_Pair("is_company", CStr(If(C.Is_Company, 1, 0))))
        Item_List.Add(New Insert_Pair("address", C.Address))
        Item_List.Add(New Insert_Pair("number", C.Number))
        Item_List.Add(New Insert_Pair("city", C.City))
        Item_List.Add(New Insert_Pair("country", C.Country))
        Item_List.Add(New Insert_Pair("phone", C.Phone))
        Item_List.Add(New Insert_Pair("email", C.Email))
        Item_List.Add(New Insert_Pair("tax_number", C.Tax_Number))
        Dim Data = New Insert_Data With {
            .Table = Tbl_Name,
            .List = Item_List,
            .Database = C.Parent_Company.Parent_Connection.Database
        }
        Dim Data_I = New Data_In(C.Parent_Company.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Data}
        Dim Data_O As Data_Out
        Dim Exception_Solved As Boolean
        ' After a first failure, Solved_Exception gets the server message; if it returns True the
        ' insert is sent once more. A second failure, or a False result, throws with the server
        ' message.
        Do
            Data_O = Get_Data(Data_I, C.Parent_Company.Parent_Connection.Server_Address)
            If Data_O.Success Then
                Registrer = True
                Exit Function
            End If
            If Exception_Solved OrElse Not Parent_Company.Solved_Exception(New Exception(Data_O.Message)) Then
                Throw New Exception(Data_O.Message)
            End If
            Exception_Solved = True
        Loop
    End Function

    Sub DeleteClient(ID As Integer)
        ' Deletes row ID from a one-table list, passing Nothing as the third argument.
        Parent_Company.Delete_Row(New List(Of String) From {Parent_Company.Prefix & "clients"}, ID, Nothing)
    End Sub

End Class
