' Loads route relations as JSON and links each station record to its relation, setting the
' relation's start and end points, names and times from the stations flagged as endpoints. Read
' loads only when asked to reload or when the list is empty, and makes sure the transporter's
' station and all-station collections exist and are read before binding. RegisterNew runs a stored
' procedure for a client, rebuilds the transporter's relations, clients and stations from fresh
' JSON, attaches relations to clients and repeats the same binding. RegisterNew reads
' XX.AllStations without creating it, so that list must already be loaded.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class RelationsX
    ''' <summary>
    ''' Shared transporter holding the connection and the sibling collections; every loaded relation
    ''' gets this same reference.
    ''' </summary>
    Friend XX As Transporter
    Public List As List(Of RelationX) = New List(Of RelationX)

    Public Sub New(Transporter As Transporter)
        XX = Transporter
    End Sub

    Public Sub Read(Reload As Boolean)
        ' A second Read(False) on a filled list does nothing, so no rebinding happens and cached
        ' data is reused.
        If Reload OrElse List.Count <= 0 Then
            List.Clear()
            ' Deserializing replaces the List object, so an outside reference to the old list
            ' keeps the old items.
            List = JsonConvert.DeserializeObject(Of List(Of RelationX))(XX.Parent_Connection.Get_Records("relations", "", "", ""))
            For Each Item In List
                Item.XX = XX
            Next

            'Stations
            If XX.Stations Is Nothing Then
                XX.Stations = New StationsX(XX)
            End If
            ' Stations follow the same Reload flag, while AllStations below is read with False so
            ' an already loaded master list is kept.
            XX.Stations.Read(Reload)

            'All Stations
            If XX.AllStations Is Nothing Then
                XX.AllStations = New AllStations(XX)
            End If
            XX.AllStations.Read(False)

            'Bind Stations
            For Each St In XX.Stations.List
                ' Ident joins relation ID and station ID with a hyphen: "12-7" gives station ID
                ' "7" and relation ID 12; later parts are ignored.
                Dim Params = St.Ident.Split("-").ToList
                St.Station_ID = Params(1)
                St.Base_Station = XX.AllStations.List.Find(Function(x) x.ID = Params(1))
                Dim Relation_ID As Integer = Params(0)
                ' A station whose relation ID matches no loaded relation stays unbound, with no RL
                ' and no Name.
                Dim RLX As RelationX = Me.List.Find(Function(x) x.ID = Relation_ID)
                If RLX IsNot Nothing Then
                    St.RL = RLX
                    RLX.Stations.List.Add(St)
                    ' A station flagged as both start and end counts only as the start point
                    ' because of the ElseIf.
                    If St.Is_Start_Point Then
                        RLX.Start_Point = Params(1)
                        RLX.Start_Point_Name = XX.AllStations.List.Find(Function(x) x.ID = Params(1)).Name
                        RLX.Start_Time = St.Departure_Time
                        RLX.Start_Time_Return = St.Departure_Time_Return
                    ElseIf St.Is_End_Point Then
                        RLX.End_Point = Params(1)
                        RLX.End_Point_Name = XX.AllStations.List.Find(Function(x) x.ID = Params(1)).Name
                        RLX.End_Time = St.Arival_Time
                        RLX.End_Time_Return = St.Arival_Time_Return
                    End If
                    St.Name = XX.AllStations.List.Find(Function(x) x.ID = St.Station_ID).Name
                End If
            Next
        End If
    End Sub

    Public Sub RegisterNew(Client_ID As Integer)
        If XX IsNot Nothing AndAlso XX.Parent_Connection IsNot Nothing Then
            ' The value Parent_Connection returns for True is used as the connection string for
            ' this call.
            Using Connection As New MySqlConnection(XX.Parent_Connection(True))
                Connection.Open()
                Using command As New MySqlCommand("register_relation", Connection)
                    command.CommandType = Data.CommandType.StoredProcedure
                    command.Parameters.AddWithValue("client_id", Client_ID)
                    ' The stored procedure hands back the client's relations as JSON through this
                    ' output parameter, read after execution.
                    Dim jsonParam As New MySqlParameter("relations", MySqlDbType.JSON)
                    jsonParam.Direction = ParameterDirection.Output
                    command.Parameters.Add(jsonParam)
                    ' Any exception in this block is caught by the outer Catch, which puts back the
                    ' previous relations and stations and passes the exception on to the caller.
                    Dim Previous_Relations As RelationsX = XX.Relations
                    Dim Previous_Stations As StationsX = XX.Stations
                    Try
                        command.ExecuteNonQuery
                        ' A new instance is built rather than changing the current one, so the
                        ' saved previous collections stay intact for the rollback.
                        XX.Relations = New RelationsX(XX)
                        XX.Relations.List = JsonConvert.DeserializeObject(Of List(Of RelationX))(Convert.ToString(jsonParam.Value))

                        ' A null JSON value deserializes to Nothing, so an empty list keeps the
                        ' loops below from failing.
                        If XX.Relations.List Is Nothing Then
                            XX.Relations.List = New list(Of RelationX)
                        End If

                        If XX.Clients Is Nothing Then
                            XX.Clients = New Clients(XX)
                        End If
                        XX.Clients.List = JsonConvert.DeserializeObject(Of List(Of Client))(XX.Parent_Connection.Get_Single_JSON("clients", "", "", "", "", ""))

                        For Each Item In XX.Relations.List
                            Item.XX = XX
                            ' Relations with a Client_ID of zero or less are attached to no
                            ' client.
                            If Item.Client_ID > 0 Then
                                Dim Client As Client = Nothing
                                Try
                                    Client = XX.Clients.List.Find(Function(x) x.ID = Item.Client_ID)
                                Catch ex As Exception

                                End Try
                                ' With no matching client, the relation goes to a new Client that
                                ' is not added to XX.Clients.List.
                                If Client Is Nothing Then
                                    Client = New Client(XX)
                                End If
                                If Client.Relations Is Nothing Then
                                    Client.Relations = New RelationsX(XX)
                                End If
                                Client.Relations.List.Add(Item)
                            End If
                        Next

                        'Stations
                        XX.Stations = New StationsX(XX)
                        XX.Stations.List = JsonConvert.DeserializeObject(Of List(Of StationX))(XX.Parent_Connection.Get_Single_JSON("stations", "", "", "", "", ""))
                        ' Sorting before binding means each relation's station list is filled in
                        ' comparer order.
                        XX.Stations.List.Sort(New StationComparer)
                        For Each St In XX.Stations.List
                            Dim Params = St.Ident.Split("-").ToList
                            St.Station_ID = Params(1)
                            St.Base_Station = XX.AllStations.List.Find(Function(x) x.ID = Params(1))
                            Dim Relation_ID As Integer = Params(0)
                            ' Binds against the freshly built XX.Relations, not Me.List, since
                            ' this instance may no longer be the transporter's current one.
                            Dim RLX As RelationX = Me.XX.Relations.List.Find(Function(x) x.ID = Relation_ID)
                            If RLX IsNot Nothing Then
                                St.RL = RLX
                                RLX.Stations.List.Add(St)
                                If St.Is_Start_Point Then
                                    RLX.Start_Point = Params(1)
                                    RLX.Start_Point_Name = XX.AllStations.List.Find(Function(x) x.ID = Params(1)).Name
                                    RLX.Start_Time = St.Departure_Time
                                    RLX.Start_Time_Return = St.Departure_Time_Return
                                ElseIf St.Is_End_Point Then
                                    RLX.End_Point = Params(1)
                                    RLX.End_Point_Name = XX.AllStations.List.Find(Function(x) x.ID = Params(1)).Name
                                    RLX.End_Time = St.Arival_Time
                                    RLX.End_Time_Return = St.Arival_Time_Return
                                End If
                                St.Name = XX.AllStations.List.Find(Function(x) x.ID = St.Base_Station.ID).Name
                            End If
                        Next
                        ' Relations are sorted only after all stations are bound, so sorting does
                        ' not affect the binding lookups.
                        XX.Relations.List.Sort(new RelationComparer)

                    Catch ex As Exception
                        XX.Relations = Previous_Relations
                        XX.Stations = Previous_Stations
                        Throw
                    End Try

                End Using
            End Using
        End If
    End Sub

End Class
