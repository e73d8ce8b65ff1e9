' Keeps a client's buyer contracts, read as JSON from the buyer_contracts table with the highest
' id first, and adds new ones through an Insert request. Read queries only when asked to reload or
' when the list is empty, so FromNumber's Read(False) reuses loaded data. Register validates the
' contract and its client, inserts it and copies the returned id back, but does not add it to
' List, so a later Read is needed to see it. Contract.Display_Name joins the number with whatever
' dates are set.
Imports MailKit
Imports Newtonsoft.Json

Public Class Contracts
    ''' <summary>
    ''' A missing company, connection or client makes Read produce an empty list and Register throw.
    ''' </summary>
    Private ReadOnly ParentCompany As Company
    Private ReadOnly ParentClient As Client

    Public Property List As New List(Of Contract)

    Sub Read(Optional reload As Boolean = True)
        ' An empty list always triggers a query, so a client with no contracts is queried again on
        ' every FromNumber call.
        If reload Or List.Count <= 0 Then
            If ParentCompany Is Nothing OrElse ParentCompany.Parent_Connection Is Nothing OrElse ParentClient Is Nothing Then
                List = New List(Of Contract)()
                Exit Sub
            End If

            Dim ReadString = ParentCompany.Parent_Connection.Get_Records("buyer_contracts", $"client_id = {ParentClient.ID}", "id desc", "")
            List = JsonConvert.DeserializeObject(Of List(Of Contract))(ReadString)
            ' Deserializing JSON null gives Nothing, so this keeps List enumerable.
            If List Is Nothing Then
                List = New List(Of Contract)()
            End If

            ' Parent_Company is ignored in JSON, so it has to be set after each load.
            For Each contract In List
                contract.Parent_Company = ParentCompany
            Next
        End If
    End Sub

    Function FromNumber(number As String) As Contract
        If String.IsNullOrWhiteSpace(number) Then
            Return Nothing
        End If

        Read(False)
        ' Case is ignored, but whitespace is not: a stored "A-1" does not match " A-1". Because
        ' rows are ordered by id descending, duplicates resolve to the highest id.
        Return List.FirstOrDefault(Function(contract) String.Equals(contract.Number, number, StringComparison.OrdinalIgnoreCase))
    End Function

    Function Register(contract As Contract) As Contract
        If ParentCompany Is Nothing OrElse ParentCompany.Parent_Connection Is Nothing Then
            ' The checks run in this order, so the exception names the first missing item.
            Throw New Exception("Недостасува конекција за фирмата.")
        End If

        If ParentClient Is Nothing OrElse ParentClient.ID <= 0 Then
            Throw New Exception("Недостасува клиент за договорот.")
        End If

        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If

        If String.IsNullOrWhiteSpace(contract.Number) Then
            Throw New Exception("Внесете број на договор.")
        End If

        If Not contract.From_Date.HasValue Then
            Throw New Exception("Внесете почетен датум.")
        End If

        If Not contract.To_Date.HasValue Then
            Throw New Exception("Внесете краен датум.")
        End If

        ' These are set before the insert, so the object is changed even if the insert fails.
        contract.Client_ID = ParentClient.ID
        contract.Parent_Company = ParentCompany

        ' The number is trimmed only in the stored value, while contract.Number keeps any
        ' surrounding spaces.
        Dim list As New List(Of Insert_Pair) From {
            New Insert_Pair("client_id", ParentClient.ID.ToString()),
            New Insert_Pair("number", contract.Number.Trim()),
            New Insert_Pair("from_date", DateToSql(contract.From_Date.Value)),
            New Insert_Pair("to_date", DateToSql(contract.To_Date.Value))
        }

        Dim InsertData As New Insert_Data With {.Database = ParentCompany.Parent_Connection.Database, .Table = "buyer_contracts", .List = list}
        Dim DO1 = Get_Data(New Data_In(ParentCompany.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = InsertData}, ParentCompany.Parent_Connection.Server_Address)
        If DO1 Is Nothing OrElse Not DO1.Success Then
            ' Uses the server's message when there is one, otherwise a default text.
            Throw New Exception(If(DO1?.Message, "Договорот не е зачуван."))
        End If

        ' Without a returned id, contract.ID keeps whatever value it had.
        If DO1.Last_Insert_ID.HasValue Then
            contract.ID = DO1.Last_Insert_ID.Value
        End If

        Return contract
    End Function

    Sub New(company As Company, client As Client)
        ParentCompany = company
        ParentClient = client
    End Sub
End Class

Public Class Contract

    Public Property ID As Integer
    Public Property Client_ID As Integer
    Public Property Number As String
    Public Property From_Date As Date?
    Public Property To_Date As Date?

    <JsonIgnore>
    Public Property Parent_Company As Company

    Public ReadOnly Property Display_Name As String
        Get
            Dim from As String = If(From_Date.HasValue, From_Date.Value.ToString("dd.MM.yyyy"), "")
            Dim to_d As String = If(To_Date.HasValue, To_Date.Value.ToString("dd.MM.yyyy"), "")
            ' Missing dates become empty strings and are dropped, so a contract with only
            ' From_Date shows one date with no dash.
            Dim range = String.Join(" - ", {from, to_d}.Where(Function(value) Not String.IsNullOrWhiteSpace(value)))


            If String.IsNullOrWhiteSpace(range) Then
                ' With no dates set, only the number is shown, or "" when Number is Nothing.
                Return If(Number, "")
            End If

            Return $"{Number} ({range})"
        End Get
    End Property

End Class
