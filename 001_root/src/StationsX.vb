''' <summary>
''' Loads every row of the stations table into List and deletes stations by id. Read queries only
''' when Reload is true or List is Nothing or empty.
''' </summary>
Public Class StationsX

    Dim XX As Transporter

    Public Property List As List(Of StationX)

    Sub New(Company As Transporter)
        XX = Company
        List = New List(Of StationX)
    End Sub

    Sub Read(Reload As Boolean)
        If Reload Or List Is Nothing OrElse (List IsNot Nothing AndAlso List.Count = 0) Then
            ' Clearing empties the old instance as well, so a caller still holding it sees an
            ' empty list.
            List?.Clear()
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of StationX))(XX.Parent_Connection.Get_Records("stations", "", "", ""))
            ' A Nothing result is replaced, so List is never Nothing after Read.
            If List Is Nothing Then
                List = New List(Of StationX)
            End If
        End If
    End Sub

    Public Sub RegisterStation(Relation_ID As Integer, Station_ID As Integer, Arival_Time As TimeSpan, Departure_Time As TimeSpan, Arival_Time_Return As TimeSpan, Departure_Time_Return As TimeSpan, Is_Starting As Boolean, Is_Eneding As Boolean, Is_Mc As Boolean)

    End Sub

    Sub DeleteItem(ID As Integer)
        XX.RunQuery($"delete from stations where id = {ID}", "", "")
    End Sub

End Class
