' Loads all client bank accounts into a cached list, and lets each account resolve its client's
' short name through the Company in XX. Read attaches XX to every account after deserializing, and
' Client_Name depends on this.
Imports Newtonsoft.Json

Public Class Client_Bank_Accounts

    Public XX As Company

    Public Property List As List(Of Client_Bank_Account)

    Public Sub New(Company As Company)
        List = New List(Of Client_Bank_Account)
        XX = Company
    End Sub

    Public Sub Read(Reload As Boolean)
        ' List starts empty, so the first Read always queries. After that it reloads only when
        ' asked or when the list is still empty.
        If Reload OrElse List.Count <= 0 Then
            List = JsonConvert.DeserializeObject(Of List(Of Client_Bank_Account))(XX.Parent_Connection.Get_Records("client_bank_accounts", "", "", ""))
            For Each bank_account In List
                bank_account.XX = XX
            Next
        End If
    End Sub

End Class
Public Class Client_Bank_Account

    Public XX As Company

    Public Property ID As Integer
    Public Property Account As String
    Public Property Client_ID As Integer
    Public ReadOnly Property Client_Name As String
        Get
            ' Unlike Cash_Item, this does not create XX.Clients, so the collection must already
            ' exist.
            Dim XV = XX.Clients
            XV.Read(False)

            Dim Client As Client = XV.List.Find(Function(x) x.ID = Client_ID)
            If Client IsNot Nothing Then
                Return Client.Short_Name
            Else
                ' An unknown Client_ID gives an empty string rather than Nothing.
                Return String.Empty
            End If
        End Get
    End Property
    Public Property Incoming As Decimal
    Public Property Outgoing As Decimal
    Public Property Code As String
    Public Property Cel As String
    Public Property Povikuvanje As String
    Public Property Reklamacija As String

End Class
