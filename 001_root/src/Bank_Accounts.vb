' Loads and caches a company's bank accounts and registers new ones. It also checks whether a bank
' statement already exists. Inserts go through Get_Data as insert operations, and a successful
' registration forces a reload so the new account shows in List.
Imports Newtonsoft.Json
Public Class Bank_Accounts
    Private XX As Company
    Public Property List As New List(Of Bank_Account)

    Sub New(Company As Company)
        XX = Company
    End Sub

    ''' <summary>
    ''' The default property lets callers index the collection directly, so accounts(0) is the same
    ''' as List(0).
    ''' </summary>
    Default Public Property Item(index As Integer) As Bank_Account
        Get
            Return List.Item(index)
        End Get
        Set(ByVal value As Bank_Account)
            List(index) = value
        End Set
    End Property

    Public Sub Reload(Reload As Boolean)
        ' Records are fetched only when forced or when List is empty, so an empty result is
        ' fetched again on every call.
        If Reload Or List.Count = 0 Then
            List = JsonConvert.DeserializeObject(Of List(Of Bank_Account))(XX.Parent_Connection.Get_Records($"{XX.Prefix}bank_accounts"))
        End If
        ' XX is re-attached to every item even when nothing was fetched. Accounts placed in List
        ' by other code get it too.
        For Each item As Bank_Account In List
            item.XX = XX
        Next
    End Sub
    Public Sub Register_New(Bank As String, Account As String, Note As String)
        Dim Result = Register_New_Result(Bank, Account, Note)
        ' A failed insert is retried for as long as Solved_Exception reports the problem as
        ' handled. Otherwise the reply's message is thrown. Reload(True) is reached only after a
        ' successful insert.
        Do Until Result.Success = True
            If XX.Solved_Exception(New Exception(Result.Message)) Then
                Result = Register_New_Result(Bank, Account, Note)
            Else
                Throw New Exception(Result.Message)
            End If
        Loop
        Reload(True)
    End Sub

    Public Function Register_New_Result(Bank As String, Account As String, Note As String) As Data_Out
        Dim List As New List(Of Insert_Pair)
        List.Add(New Insert_Pair("bank", Bank))
        List.Add(New Insert_Pair("account", Account))
        List.Add(New Insert_Pair("note", Note))
        ' The table name carries the company prefix, matching the table that Reload reads.
        Dim Data_In As New Insert_Data With {.Database = XX.Database, .Table = $"{XX.Prefix}bank_accounts", .List = List}
        Return Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Data_In})
    End Function

    Public Sub Register_New(Bank As String, Account As String, Iban As String, Swift As String, Note As String)
        Dim Result = Register_New_Result(Bank, Account, Iban, Swift, Note)
        Do Until Result.Success = True
            If XX.Solved_Exception(New Exception(Result.Message)) Then
                Result = Register_New_Result(Bank, Account, Iban, Swift, Note)
            Else
                Throw New Exception(Result.Message)
            End If
        Loop
        Reload(True)
    End Sub

    Public Function Register_New_Result(Bank As String, Account As String, Iban As String, Swift As String, Note As String) As Data_Out
        Dim List As New List(Of Insert_Pair)
        List.Add(New Insert_Pair("bank", Bank))
        List.Add(New Insert_Pair("account", Account))
        List.Add(New Insert_Pair("iban", Iban))
        List.Add(New Insert_Pair("swift", Swift))
        ' This overload always marks the new account as foreign with is_foreign = 1. The
        ' three-argument overload does not set that column.
        List.Add(New Insert_Pair("is_foreign", 1))
        List.Add(New Insert_Pair("note", Note))
        Dim Data_In As New Insert_Data With {.Database = XX.Database, .Table = $"{XX.Prefix}bank_accounts", .List = List}
        Return Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Data_In})
    End Function

    Public Function Statement_Exist(AccountNumber As String, Year As Integer, Number As Short) As Boolean
        ' Statements are kept in one table per year. For example, Year 2023 queries the prefixed
        ' bank_statements_2023 table. Single quotes in the account number are doubled, and the
        ' result is True when at least one row matches.
        Return JsonConvert.DeserializeObject(Of DataTable)(XX.Parent_Connection.Get_Records($"{XX.Prefix}bank_statements_{Year}", $"account_number = '{Replace(AccountNumber, "'", "''")}' and year = {Year} and number = {Number}")).Rows.Count > 0
    End Function
End Class
