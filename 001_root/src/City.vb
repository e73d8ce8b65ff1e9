' Provides geography lookups: a country's cities, each with its own villages, and a country list
' loaded on demand from the 01_tranet countries table through Zallavex_Module.Get_Data.
Imports Newtonsoft.Json

Public Class Cities

    Dim CN As Country
    Public Datatable As DataTable
    Dim List As New List(Of City)

    Public Sub New(Country As Country)
        CN = Country
    End Sub

    ''' <summary>
    ''' Scans the list linearly and returns Nothing when no city has the ID.
    ''' </summary>
    Public Function FromID(ID As Integer) As City
        For Each Row As City In List
            If Row.ID = ID Then Return Row
        Next
        Return Nothing
    End Function

End Class
Public Class City

    Public CN As Country
    Public Vilages As Vilages
    Public Property ID As String
    Public Property Name As String

    ''' <summary>
    ''' The row must have id and name columns. Each city builds its own Vilages collection that
    ''' points back to it.
    ''' </summary>
    Public Sub New(Country As Country, FromRow As DataRow)
        CN = Country
        ID = FromRow("id")
        Name = FromRow("name")
        Me.Vilages = New Vilages(Me)
    End Sub

End Class
Public Class Countries

    Friend XX As Transporter
    Public List As New List(Of Country)

    Public Sub New(Company As Transporter)
        XX = Company
    End Sub

    Public Sub Read(Reload As Boolean)
        ' Loads only when forced or when the list is Nothing or empty, so repeated calls reuse the
        ' cached list.
        If Reload = True Or List Is Nothing OrElse (List IsNot Nothing AndAlso List.Count = 0) Then
            Dim DTI As New Table_To_Read With {.Database_Name = "01_tranet", .Table_Name = "countries"}
            Dim DIN As New Data_In(XX.Parent_Connection.User, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {DTI}}
            Dim [DO] As Data_Out = Zallavex_Module.Get_Data(DIN, "")
            ' On failure the previous list stays as it was. On success, the JSON of the first
            ' returned table replaces it.
            If [DO].Success = True Then
                List = JsonConvert.DeserializeObject(Of List(Of Country))([DO].Tables_Data(0).Data.ToString())
            End If
        End If
    End Sub

End Class
