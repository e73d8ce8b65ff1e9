''' <summary>
''' Keeps a company's fixed assets in memory, read as JSON from its prefixed fixed_assets table.
''' Register_New sends an insert through Get_Data, reloads and returns the server reply for the
''' caller to check. Delete removes a row through the company and reloads only when that succeeds.
''' </summary>
Public Class Fixed_Assets
    Dim XX As Company
    Sub New(Company As Company)
        XX = Company
    End Sub
    Public Property List As New List(Of Fixed_Asset)
    ''' <summary>
    ''' The setter replaces only the in-memory entry; nothing is sent to the server.
    ''' </summary>
    Public Property Item(index As Integer) As Fixed_Asset
        Get
            Return List(index)
        End Get
        Set(value As Fixed_Asset)
            List(index) = value

        End Set
    End Property
    Private LastCompanyID As Integer
    Public Sub Reload()
        ' Always fetches; unlike the other readers, there is no empty-list check.
        Dim str = XX.Parent_Connection.Get_Records(XX.Prefix & "fixed_assets", "", "", "")
        List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Fixed_Asset))(str)
    End Sub
    Public Function Register_New(Name As String, Price_In_With_Tax As Decimal, Tax_In_Percent As Decimal, In_Document_Number As Integer,
                                      From_Date As Date, From_Document_Number As String, Annual_Depreciation As Decimal, Description As String) As Data_Out
        Dim lst As New List(Of Insert_Pair)
        lst.Add(New Insert_Pair("name", Name))
        lst.Add(New Insert_Pair("price_in_with_tax", Price_In_With_Tax))
        lst.Add(New Insert_Pair("tax_in_percent", Tax_In_Percent))
        lst.Add(New Insert_Pair("in_document_number", In_Document_Number))
        ' The date is converted with DateToSql, while the numbers are passed unchanged.
        lst.Add(New Insert_Pair("from_date", DateToSql(From_Date)))
        lst.Add(New Insert_Pair("from_document_number", From_Document_Number))
        lst.Add(New Insert_Pair("annual_depreciation", Annual_Depreciation))
        lst.Add(New Insert_Pair("description", Description))
        ' Every newly registered asset starts with status "active".
        lst.Add(New Insert_Pair("status", "active"))

        Dim data = New Insert_Data With
            {
                .Database = XX.Database,
                .Table = XX.Prefix & "fixed_assets",
                .List = lst
            }

        Dim aa = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = data}, XX.Parent_Connection.Server_Address)
        ' Reloads even when the insert failed, then hands back the reply so the caller can read
        ' Success and Message.
        Reload()
        Return aa
    End Function
    Public Sub Delete(ID As Integer)
        ' Delete_Row's True result gates the reload, so a failed delete leaves List unchanged.
        If XX.Delete_Row(New List(Of String) From {XX.Prefix & "fixed_assets"}, ID, Nothing) Then
            Reload()
        End If
    End Sub
End Class
