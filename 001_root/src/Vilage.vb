' Vilages holds Vilage entries for one City and finds them by ID with a linear scan. Each Vilage
' copies its id and name from a DataRow.
Imports MySql.Data.MySqlClient
Public Class Vilages
    Private CT As City
    Public Datatable As DataTable
    Private List As New List(Of Vilage)
    Public Sub New(City As City)
        CT = City
    End Sub
    Public Function FromID(ID As Integer) As Vilage
        For Each V In List
            ' The first match wins, and no match returns Nothing. The String ID is compared with
            ' the Integer argument through implicit conversion.
            If V.ID = ID Then Return V
        Next
        Return Nothing
    End Function
End Class
Public Class Vilage
    Public CT As City
    Public Property ID As String
    Public Property Name As String
    Public Sub New(City As City, FromRow As DataRow)
        CT = City
        ID = FromRow.Item("id")
        Name = FromRow.Item("name")
    End Sub
End Class
