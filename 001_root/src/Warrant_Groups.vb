''' <summary>
''' Keeps the warrant groups as a list deserialized from the JSON of the connection's warrant_groups
''' records; Read fetches them only when asked to reload or while the list is still empty.
''' </summary>
Public Class Warrant_Groups

    Private FX As Accountant

    Public Property List As New List(Of Warrant_Group)

    Public Sub New(Accountant As Accountant)
        FX = Accountant
    End Sub

    Public Sub Read(Reload As Boolean)
        If Reload Or List.Count = 0 Then
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Group))(FX.Parent_Connection.Get_Records("warrant_groups", "", "id", ""))
        End If
    End Sub


End Class

Public Class Warrant_Group
    Private XX As Accountant
    Public Property ID As Integer
    Public Property Group As String
    Public Property Description As String
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Systematic As Boolean?

    Public Sub New(Company As Accountant)
        XX = Company
    End Sub

End Class
