' Loads the census headers for one warehouse from its prefixed table through the company's
' connection and keeps them ordered newest ID first.
Imports Newtonsoft.Json

Public Class Censuses

    Public XX As Company
    Public Property List As New List(Of Census)

    Sub New(Company As Company)
        Me.XX = Company
    End Sub

    Public Sub Reload(Warehouse_ID As Integer)
        List.Clear()
        ' Warehouse_ID 7 gives the table "zz_007_census", while 0 gives plain "census".
        Dim PP As String = If(Warehouse_ID = 0, "", "zz_" & Warehouse_ID.ToString("000") & "_")
        Dim table_name = PP & "census"
        Dim response As String = XX.Parent_Connection.Get_Records(table_name, "", "", "")
        List = JsonConvert.DeserializeObject(Of List(Of Census))(response)
        ' A JSON "null" response leaves List as Nothing, so it is replaced with an empty list
        ' before sorting.
        If List Is Nothing Then List = New List(Of Census)
        List = List.OrderByDescending(Function(x) x.ID).ToList
    End Sub

End Class
