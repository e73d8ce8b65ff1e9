' Models one relation (route) of a transporter with its daily schedule flags, its ordered station
' list and ticket report totals, and writes changes straight to the database. The constructor
' stores the transporter and builds the station list from it, and every later update goes through
' that transporter's RunQuery. Station edits and day-flag edits each run an update first and then
' change the in-memory object, so the database and this object stay in step. The ticket totals
' read Report.Tickets each time they are accessed and return DBNull.Value for zero, which the
' active totals rely on when they convert those results.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Class RelationX
    Public Property XX As Transporter
    Public Property ID As Integer
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Active As Boolean
    Public ReadOnly Property Name As String
        Get
            ' For a time under one day, TimeSpan.ToString gives hh:mm:ss, so the first five
            ' characters are hh:mm. For example, start 07:30:00 from A to B gives "A-B 07:30".
            Return Start_Point_Name + "-" + End_Point_Name + " " + Start_Time.ToString().Substring(0, 5)
        End Get
    End Property
    Public Property Client_ID As Integer
    Public Property Start_Point As Integer
    Public Property Start_Point_Name As String
    Public Property Start_Time As TimeSpan
    Public ReadOnly Property Start_Time_View As String
        Get
            Return Start_Time.ToString().Substring(0, 5)
        End Get
    End Property
    Public Property Start_Time_Return As TimeSpan
    Public Property End_Point As Integer
    Public Property End_Point_Name As String
    Public Property End_Time As TimeSpan
    Public ReadOnly Property End_Time_View As String
        Get
            Return End_Time.ToString().Substring(0, 5)
        End Get
    End Property
    Public Property End_Time_Return As TimeSpan
    <JsonProperty("peronizacija")>
    Public Property Peronizacija As Decimal?
    Public Property Stations As StationsX

    ' Polja
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D1_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D1_Returning As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D2_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D2_Returning As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D3_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D3_Returning As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D4_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D4_Returning As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D5_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D5_Returning As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D6_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D6_Returning As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D7_Going As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property D7_Returning As Boolean

    Public Property Report As New Relation_Report
    ''' <summary>
    ''' Building Stations from the same transporter here means Stations is never Nothing after
    ''' construction.
    ''' </summary>
    Public Sub New(Company As Transporter)
        XX = Company
        Stations = New StationsX(XX)
    End Sub
    ''' <summary>
    ''' If no station has this ID, ST is Nothing and the access throws. The catch swallows that, so
    ''' the method returns False and nothing is written. The update runs before the in-memory flip,
    ''' so a failed query leaves Is_MC as it was. A Nothing Is_MC writes 1 and becomes True, because
    ''' Is_MC = True is then not true.
    ''' </summary>
    Public Function Change_MC(Station_ID As Integer) As Boolean
        Try
            Dim ST As StationX = Stations.List.Find(Function(x) x.ID = Station_ID)
            XX.RunQuery("update stations set is_mc = " & If(ST.Is_MC = True, 0, 1) & " where id = " & Station_ID, False, "")
            ST.Is_MC = Not ST.Is_MC.GetValueOrDefault()
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The first scan walks the list in order up to and including the target, so an end point
    ''' anywhere before the target, or on the target itself, blocks the change. The second pass
    ''' marks the target and clears the flag on any other station. The net effect is that at most
    ''' one start point remains.
    ''' </summary>
    Public Function ChangeStartPoint(StationID As Integer) As Boolean
        Dim havestart As Boolean = False

        For Each Stat As StationX In Stations.List
            If If(Stat.Is_End_Point, False) = True Then
                havestart = True
            End If

            If Stat.ID = StationID Then
                Exit For
            End If
        Next

        If havestart = True Then
            Throw New Exception("Start point must be before end point")
        End If

        For Each Stat As StationX In Stations.List
            If Stat.ID = StationID Then

                If If(Stat.Is_Start_Point, False) = True Then
                    Throw New Exception("Station " & Stat.Name & " is already a start point")
                End If

                XX.RunQuery("update stations set is_start_point = 1 where id = " & StationID, False, "")
                Stat.Is_Start_Point = True
            Else
                If If(Stat.Is_Start_Point, False) = True Then
                    XX.RunQuery("update stations set is_start_point = 0 where id = " & Stat.ID, False, "")
                    Stat.Is_Start_Point = False
                End If
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Here the exit comes before the check, so only stations strictly before the target count. At
    ''' least one of them must already be a start point. For stations [A(start), B, C], choosing C
    ''' passes, while choosing A throws. Other end-point flags are then cleared as in
    ''' ChangeStartPoint.
    ''' </summary>
    Public Function ChangeEndPoint(StationID As Integer) As Boolean
        Dim havestart As Boolean = False

        For Each Stat As StationX In Stations.List
            If Stat.ID = StationID Then
                Exit For
            End If
            If If(Stat.Is_Start_Point, False) = True Then
                havestart = True
            End If
        Next

        If havestart = False Then
            Throw New Exception("No start point before this station")
        End If

        For Each Stat As StationX In Stations.List
            If Stat.ID = StationID Then

                If If(Stat.Is_End_Point, False) = True Then
                    Throw New Exception("Station " & Stat.Name & " is already a end point")
                End If

                XX.RunQuery("update stations set is_end_point = 1 where id = " & StationID, False, "")
                Stat.Is_End_Point = True
            Else
                If If(Stat.Is_End_Point, False) = True Then
                    XX.RunQuery("update stations set is_end_point = 0 where id = " & Stat.ID, False, "")
                    Stat.Is_End_Point = False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the existing records for the given date into a new collection tied to this relation.
    ''' </summary>
    Public Function Get_Nalozi(Datum As Date) As AvtoNalozi
        Dim T As New AvtoNalozi(XX, Me, Datum)
        T.Read()
        Return T
    End Function
    ''' <summary>
    ''' Builds a new collection for the date without reading it first, and registers one record with
    ''' the bus, direction and free seat count.
    ''' </summary>
    Public Sub Register_Nalog(Nalog_Date As Date, Bus As Bus, Pravec As Short, Free_Seats As Short)
        Dim T As New AvtoNalozi(XX, Me, Nalog_Date)
        T.RegisterNalog(Bus, Pravec, Free_Seats)
    End Sub
    ''' <summary>
    ''' Col must name a Boolean property, such as the D1_Going to D7_Returning flags. It doubles as
    ''' the relations column name, so each property and its column share one name. Any failure,
    ''' whether a bad name or a query error, is swallowed silently. The property is only set after
    ''' the update runs.
    ''' </summary>
    Public Sub Change_Day(Col As String, Value As Boolean)
        Try
            Dim propInfo As PropertyInfo = Me.GetType().GetProperty(Col)
            If propInfo Is Nothing OrElse propInfo.PropertyType <> GetType(Boolean) Then
                Throw New Exception("Invalid property name or type: " & Col)
            End If
            XX.RunQuery("update relations set " & Col & " = " & If(Value = True, 1, 0) & " where id = " & ID, "", "")
            propInfo.SetValue(Me, Value)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Zero is reported as DBNull.Value, not 0, which is why this returns Object.
    ''' </summary>
    Public ReadOnly Property Total_Tickets_Sold As Object
        Get
            Dim Len = Report.Tickets.Count
            If Len = 0 Then
                Return DBNull.Value
            Else
                Return Len
            End If
        End Get
    End Property
    Public ReadOnly Property Total_Tickets_Sold_Amount As Object
        Get
            Dim Total = Report.Tickets.Sum(Function(x) x.Amount)
            If Total = 0 Then
                Return DBNull.Value
            Else
                Return Total
            End If
        End Get
    End Property

    Public ReadOnly Property Total_Tickets_Canceled As Object
        Get
            ' A ticket counts as canceled only when Deleted is True; Nothing counts as not
            ' canceled.
            Dim Len = Report.Tickets.FindAll(Function(x) If(x.Deleted, False)).Count
            If Len = 0 Then
                Return DBNull.Value
            Else
                Return Len
            End If
        End Get
    End Property

    Public ReadOnly Property Total_Tickets_Canceled_Amount As Object
        Get
            Dim Total = Report.Tickets.FindAll(Function(x) If(x.Deleted, False)).Sum(Function(x) x.Amount)
            If Total = 0 Then
                Return DBNull.Value
            Else
                Return Total
            End If
        End Get
    End Property

    ''' <summary>
    ''' A DBNull result cannot convert to Integer, so the cast throws, the catch swallows it and the
    ''' value stays 0. For example, 10 sold with none canceled gives 10 - 0 = 10.
    ''' </summary>
    Public ReadOnly Property Total_Tickets_Active As Object
        Get
            Dim totalsold As Integer = 0
            Dim totalcanceled As Integer = 0
            Try
                totalsold = Total_Tickets_Sold
            Catch ex As Exception

            End Try

            Try
                totalcanceled = Total_Tickets_Canceled
            Catch ex As Exception

            End Try

            Return totalsold - totalcanceled
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as the count above: a DBNull sold or canceled amount fails to convert to
    ''' Decimal and is treated as 0.
    ''' </summary>
    Public ReadOnly Property Total_Tickets_Active_Amount As Object
        Get
            Dim totalsold As Decimal = 0
            Dim totalcanceled As Decimal = 0
            Try
                totalsold = Total_Tickets_Sold_Amount
            Catch ex As Exception

            End Try

            Try
                totalcanceled = Total_Tickets_Canceled_Amount
            Catch ex As Exception

            End Try
            Return totalsold - totalcanceled
        End Get
    End Property
    ''' <summary>
    ''' The percentage and average values are plain holders; nothing in this class computes them.
    ''' </summary>
    Public Property Sold_Percent As Object
    Public Property Sold_Amount_Percent As Object
    Public Property Canceled_Percent As Object
    Public Property Canceled_Amount_Percent As Object
    Public Property Total_Tickets_Active_Percent As Object
    Public Property Total_Tickets_Active_Amount_Percent As Object
    Public Property Average_Tickets As Object
    Public Property Average_Amount As Object
End Class
