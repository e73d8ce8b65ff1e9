''' <summary>
''' Holds one shared invoice item (price, tax, account, archive flag) and can toggle its archive
''' state on the server. ChangeStatus sends an update for this ID to common_invoice_items and flips
''' the local Archived flag only when Get_Data reports success, so the object follows the stored
''' row.
''' </summary>
Public Class Common_Invoice_Item
    Public Property Parent_Connection As User_Connection
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Price As Decimal
    Public Property Tax As Decimal
    Public Property Account As String
    Public Property Archived As Boolean

    Public Sub ChangeStatus()
        Dim lit As New List(Of Insert_Pair)
        ' Writes the opposite of the current flag: Archived True sends 0 and Archived False sends
        ' 1, matching the flip done below.
        lit.Add(New Insert_Pair("archived", If(Archived, 0, 1)))
        Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.Update)
        Dim update_data As New Update_Data
        update_data.Database = Parent_Connection.Database
        update_data.Tables = New List(Of String)
        update_data.Tables.Add("common_invoice_items")
        update_data.Columns = lit
        update_data.ID = ID
        data_in.Update_Data = update_data
        ' On failure nothing changes locally, so Archived still equals the last value known to the
        ' server.
        If Get_Data(data_in, Parent_Connection.Server_Address).Success Then
            Archived = Not Archived
        End If
    End Sub

End Class
