''' <summary>
''' Holds one row of the bank_accounts table, filled property by property from JSON. Each Save
''' overload writes the given columns for this ID through Update_Tables on the prefixed table. It
''' then copies Bank, Account and Note into the object. The five-argument overload also writes the
''' iban and swift columns. Bank_Accounts.Reload assigns XX on every item after deserializing, so
''' Save can only be called on accounts that passed through Reload or had XX set by hand.
''' </summary>
Public Class Bank_Account
    Public Property XX As Company
    Public Property ID As Integer
    Public Property Account As String
    Public Property Bank As String
    Public Property Bank_En As String
    Public Property Last_State As Integer
    Public Property Last_State_Date As Date
    Public Property Last_State_Statement As String
    Public Property Note As String
    Public Property Status As String
    Public Property Systime As DateTime
    Public Property Swift As String
    Public Property Is_Foreign As Boolean?
    Public Property IBAN As String

    Public Sub Save(Bank As String, Account As String, Note As String)
        XX.Update_Tables(New List(Of String) From {$"{XX.Prefix}bank_accounts"},
                         ID,
                         Nothing,
                         New List(Of Insert_Pair) From {
                                                     New Insert_Pair("bank", Bank),
                                                     New Insert_Pair("account", Account),
                                                     New Insert_Pair("note", Note)})
        Me.Bank = Bank
        Me.Account = Account
        Me.Note = Note
    End Sub
    Public Sub Save(Bank As String, Account As String, Iban As String, Swift As String, Note As String)
        XX.Update_Tables(New List(Of String) From {$"{XX.Prefix}bank_accounts"},
                         ID,
                         Nothing,
                         New List(Of Insert_Pair) From {
                                                     New Insert_Pair("bank", Bank),
                                                     New Insert_Pair("account", Account),
                                                     New Insert_Pair("iban", Iban),
                                                     New Insert_Pair("swift", Swift),
                                                     New Insert_Pair("note", Note)})
        Me.Bank = Bank
        Me.Account = Account
        Me.Note = Note
    End Sub
End Class
