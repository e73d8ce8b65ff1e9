''' <summary>
''' Holds one station on a relation: its default arrival and departure times, per-weekday override
''' times with their flags, and the calls that write station changes to the database. Every
''' persisting method reads RL, so RL must be set first. ChangePriceFrom and SetExtra pass SQL text
''' to RL.XX.RunQuery and then mirror the change in memory. Move_Up and Move_Down swap ordinal
''' numbers with a neighbour, save both through Zallavex_Module.Get_Data, and only then update the
''' objects and re-sort RL.Stations.List. Get_Going_Time and Get_Coming_Time choose a weekday
''' override when its flag is set and otherwise return the default time.
''' </summary>
Public Class StationX
    Public Property RL As RelationX
    Public Property ID As Integer
    Public Property Station_ID As Integer
    Public Property Name As String
    Public Property Address As String
    Public Property Phone As String
    Public Property Ident As String
    Public Property Ordinal_Number As Integer
    Public Property Stanicna As Integer?
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property Arival_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property Departure_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property Arival_Time_Return As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property Departure_Time_Return As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Start_Point As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_End_Point As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Foreign As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_MC As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D1_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D2_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D3_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D4_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D5_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D6_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D7_Extra As Boolean?
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D1_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D1_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D1_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D1_Departure_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D2_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D2_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D2_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D2_Departure_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D3_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D3_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D3_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D3_Departure_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D4_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D4_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D4_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D4_Departure_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D5_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D5_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D5_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D5_Departure_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D6_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D6_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D6_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D6_Departure_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D7_Arival_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D7_Arival_Going_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D7_Departure_Coming_Time As TimeSpan
    <Newtonsoft.Json.JsonConverter(GetType(TimeSpanConverter))>
    Public Property D7_Departure_Going_Time As TimeSpan
    Public Property Base_Station As AllStation
    Public Sub ChangePriceFrom(StationID As Integer, Price As Decimal, Column As String)
        Try
            ' Column is concatenated into the SQL as a column name, so anything other than
            ' letters, digits and underscores, or Nothing, makes the method return silently with
            ' no change.
            If Column Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(Column, "^[A-Za-z0-9_]+$") Then Exit Sub
            ' Invariant culture keeps the decimal point a dot whatever the user's locale, so 150.5
            ' becomes "150.5" rather than "150,5" in the SQL.
            Dim priceText As String = Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The row key joins relation ID, the other station's ID and this station's ID with
            ' dashes, e.g. relation 7, station 12, this 30 gives "7-12-30". "on duplicate key
            ' update" makes the statement insert a new row or overwrite the existing one.
            RL.XX.RunQuery("insert into prices set id = '" & RL.ID & "-" & StationID & "-" & ID & "', transporter = " & RL.XX.ID & ", " & Column & " = " & priceText & " on duplicate key update " & Column & " = " & priceText & ";", False, "")
            ' Only the "price" column is copied into RL.XX.Prices.List. Other columns change in
            ' the database only. If Find returns Nothing, the NullReferenceException is swallowed
            ' by the empty Catch below, like every other error here.
            Select Case Column
                Case "price"
                    RL.XX.Prices.List.Find(
                        Function(x)
                            Return x.ID = RL.ID & "-" & StationID & "-" & ID
                        End Function).Price = Price
            End Select
        Catch ex As Exception

        End Try
    End Sub
    Public Sub ChangePriceTo(StationID As Integer, Price As Decimal, Column As String)

    End Sub
    Public Sub SetArivalTime(NewTime As String)

    End Sub
    Public Sub SetDepartureTime(NewTime As String)

    End Sub
    Public Sub SetArivalTime_Returning(NewTime As String)

    End Sub
    Public Sub SetDepartureTime_Returning(NewTime As String)

    End Sub
    Public Sub SetExtra(Field As String, value As TimeSpan)
        Try
            If Field Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(Field, "^[A-Za-z0-9_]+$") Then Exit Sub
            ' TimeSpan.ToString writes the standard "c" format, e.g. 7 hours 30 minutes becomes
            ' '07:30:00'.
            RL.XX.RunQuery("update stations set " & Field & " = '" & value.ToString & "' where id = " & ID, "", "")
            ' These three steps turn the column name into the property name:
            ' "d1_departure_going_time" becomes "d1 departure going time", then "D1 Departure
            ' Going Time", then "D1_Departure_Going_Time".
            Field = Field.Replace("_", " ").ToLower
            Field = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Field)
            Field = Field.Replace(" ", "_")
            ' The database is already updated at this point. If no property matches, or the
            ' property is not a TimeSpan, the error is passed on to the caller and the object keeps
            ' its old value.
            Me.GetType.GetProperty(Field).SetValue(Me, value)

        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace, so the caller sees
            ' where reflection or the query failed.
            Throw
        End Try
    End Sub
    Public Sub DeleteMe()
        Try
            ' The delete runs before the in-memory removal. If RunQuery throws, the station stays
            ' in RL.Stations.List, and the caller is not told because the exception is swallowed.
            RL.XX.RunQuery("delete from stations where id = " & ID, "", "")
            RL.Stations.List.Remove(Me)

        Catch ex As Exception

        End Try
    End Sub
    Public Function Move_Up() As Boolean
        ' Offset -1 moves the station one place earlier in ordinal order, and 1 moves it one place
        ' later.
        Return Move_By_Offset(-1)
    End Function

    Public Function Move_Down() As Boolean
        Return Move_By_Offset(1)
    End Function

    ''' <summary>
    ''' Returns False with nothing changed when the list is missing, this station is not in it, or
    ''' the station is already at that end. Save failures are not caught and reach the caller.
    ''' </summary>
    Private Function Move_By_Offset(offset As Integer) As Boolean
        If RL Is Nothing OrElse
       RL.Stations Is Nothing OrElse
       RL.Stations.List Is Nothing Then
            Return False
        End If

        Dim stationsList = RL.Stations.List
        ' The ID tiebreak gives a fixed order even when two stations share an ordinal number.
        Dim orderedStations = stationsList.OrderBy(Function(x) x.Ordinal_Number).
                                           ThenBy(Function(x) x.ID).
                                           ToList

        ' The match is by ID rather than by reference, so an equal-ID copy of this station in the
        ' list is found too.
        Dim currentIndex = orderedStations.FindIndex(Function(x) x.ID = Me.ID)
        If currentIndex < 0 Then
            Return False
        End If

        Dim targetIndex = currentIndex + offset
        ' With four stations at indexes 0 to 3, Move_Down on the last gives target 4, which is not
        ' less than Count, so nothing moves.
        If targetIndex < 0 OrElse targetIndex >= orderedStations.Count Then
            Return False
        End If

        Dim target = orderedStations(targetIndex)

        Dim currentOrdinalNumber = Me.Ordinal_Number
        Dim targetOrdinalNumber = target.Ordinal_Number
        ' Both rows are saved before either object changes. If the first save throws, nothing has
        ' changed. If the second throws, only this station's row holds the new number, and the
        ' objects keep their old values.
        SaveOrdinalNumber(Me.ID, targetOrdinalNumber)
        SaveOrdinalNumber(target.ID, currentOrdinalNumber)

        ' When both ordinals are equal, e.g. both 3, the swap changes nothing. The ID tiebreak
        ' then restores the same order, yet the method still returns True.
        Me.Ordinal_Number = targetOrdinalNumber
        target.Ordinal_Number = currentOrdinalNumber

        ' The sorted result is a new list that replaces RL.Stations.List, so code still holding
        ' the old list object will not see the new order.
        RL.Stations.List = RL.Stations.List.OrderBy(Function(x) x.Ordinal_Number).ThenBy(Function(x) x.ID).ToList()
        Return True
    End Function

    Private Sub SaveOrdinalNumber(stationId As Integer, ordinalNumber As Integer)
        ' Builds a single-column update of ordinal_number, sent as text, for the row with this ID
        ' in the "stations" table of the parent connection's database.
        Dim transferData As New Update_Data With {
        .Database = RL.XX.Parent_Connection.Database,
        .Tables = New List(Of String) From {"stations"},
        .ID = stationId,
        .Columns = New List(Of Insert_Pair) From {New Insert_Pair("ordinal_number", ordinalNumber.ToString)}
    }

        Dim res = Zallavex_Module.Get_Data(New Data_In(RL.XX.Parent_Connection.User, Operation_Type.Update) With {.Update_Data = transferData}, RL.XX.Parent_Connection.Server_Address)

        ' A missing response, or one with Success false, becomes an exception. The server's
        ' Message is used when present, otherwise the fixed local text.
        If res Is Nothing OrElse Not res.Success Then
            Throw New Exception(If(res?.Message, "Редоследот на станиците не беше зачуван."))
        End If
    End Sub
    ''' <summary>
    ''' Only the weekday of the date is used, not its time of day. For example, a Saturday with
    ''' D6_Extra True returns D6_Departure_Going_Time, while a Saturday with D6_Extra False or
    ''' Nothing returns Departure_Time.
    ''' </summary>
    Public Function Get_Going_Time([Date] As Date) As TimeSpan
        Select Case [Date].DayOfWeek
            Case DayOfWeek.Monday
                If D1_Extra Then
                    Return D1_Departure_Going_Time
                End If
            Case DayOfWeek.Tuesday
                If D2_Extra Then
                    Return D2_Departure_Going_Time
                End If

            Case DayOfWeek.Wednesday
                If D3_Extra Then
                    Return D3_Departure_Going_Time
                End If
            Case DayOfWeek.Thursday
                If D4_Extra Then
                    Return D4_Departure_Going_Time
                End If
            Case DayOfWeek.Friday
                If D5_Extra Then
                    Return D5_Departure_Going_Time
                End If
            Case DayOfWeek.Saturday
                If D6_Extra Then
                    Return D6_Departure_Going_Time
                End If
            Case DayOfWeek.Sunday
                If D7_Extra Then
                    Return D7_Departure_Going_Time
                End If
        End Select
        Return Departure_Time
    End Function
    ''' <summary>
    ''' Same weekday mapping as Get_Going_Time, but returns Dn_Arival_Coming_Time for a flagged day
    ''' and Arival_Time otherwise.
    ''' </summary>
    Public Function Get_Coming_Time([Date] As Date) As TimeSpan
        Select Case [Date].DayOfWeek
            Case DayOfWeek.Monday
                If D1_Extra Then
                    Return D1_Arival_Coming_Time
                End If
            Case DayOfWeek.Tuesday
                If D2_Extra Then
                    Return D2_Arival_Coming_Time
                End If

            Case DayOfWeek.Wednesday
                If D3_Extra Then
                    Return D3_Arival_Coming_Time
                End If
            Case DayOfWeek.Thursday
                If D4_Extra Then
                    Return D4_Arival_Coming_Time
                End If
            Case DayOfWeek.Friday
                If D5_Extra Then
                    Return D5_Arival_Coming_Time
                End If
            Case DayOfWeek.Saturday
                If D6_Extra Then
                    Return D6_Arival_Coming_Time
                End If
            Case DayOfWeek.Sunday
                If D7_Extra Then
                    Return D7_Arival_Coming_Time
                End If
        End Select
        Return Arival_Time
    End Function
End Class
