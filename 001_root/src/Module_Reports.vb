' Builds per-user sales reports for a date range by querying every tickets_ and markici_ table in
' the current database as one UNION ALL query each. Ticket rows become BusTicket objects through a
' JSON round-trip, get relation, station and tax data, and are grouped into User_Report entries. A
' ticket counts for the user who sold it (by systime) and for the user who deleted it (by
' deleted_time). Stamp rows are attached afterwards, adding reports for users who have only
' stamps.
Imports System.Data.SqlClient
Imports System.Diagnostics.Eventing.Reader
Imports System.Reflection.PortableExecutable
Imports System.Security.Policy
Imports MySql.Data.MySqlClient

Public Module Module_Reports
    ''' <summary>
    ''' SQL receives the assembled ticket query. If no tickets_ table exists, SQL keeps its incoming
    ''' value and dt stays Nothing.
    ''' </summary>
    Public Function GetUsersPromet(XX As Transporter, FromDate As Date, ToDate As Date, UserID As Integer, ByRef SQL As String) As List(Of User_Report)
        Dim OUT As New List(Of User_Report)
        Dim dt As DataTable = Nothing
        Dim S As String = ""
        Dim dtTables As DataTable = XX.GetRecords("SELECT table_name FROM information_schema.tables WHERE table_name LIKE 'tickets_%' AND table_schema = DATABASE();")
        If dtTables.Rows.Count > 0 Then
            For Each row As DataRow In dtTables.Rows
                Dim tableName As String = row("table_name").ToString()
                ' The upper bound is ToDate plus one day, so a ToDate of the 5th ends at midnight
                ' starting the 6th and covers the whole day. A UserID of 0 or less drops the user
                ' filter. Otherwise a row matches if that user sold or deleted it.
                S &= String.Format("SELECT * FROM {0} where user_id is not null and (systime between '{1}' and '{2}' or deleted_time between '{3}' and '{4}'){5} UNION ALL ", tableName, _
                                   DateToSql(FromDate), DateToSql(ToDate.AddDays(1)), _
                                   DateToSql(FromDate), DateToSql(ToDate.AddDays(1)), _
                                   If(UserID > 0, String.Format(" and (user_id = {0} or deleted_by_id = {1})", UserID, UserID), ""))
            Next
            ' Removing the trailing UNION ALL keeps the SQL valid. The ORDER BY then applies to
            ' the whole union.
            If S.EndsWith(" UNION ALL ") Then
                S = S.Substring(0, S.Length - " UNION ALL ".Length) & " ORDER BY systime"
            End If
            dt = XX.GetRecords(S)
            SQL = S
        End If
        ' Columns map to BusTicket properties by name. A Nothing table serializes to null and
        ' deserializes to Nothing, which the next line replaces with an empty list.
        Dim Tickets As List(Of BusTicket) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of BusTicket))(Newtonsoft.Json.JsonConvert.SerializeObject(dt))
        If Tickets Is Nothing Then Tickets = New List(Of BusTicket)
        ' This re-sort by Number replaces the systime order from the query.
        Tickets = (From x In Tickets Order By x.Number).ToList

        Dim user_added As Boolean = False
        Dim u_del As Boolean = False
        For Each t In Tickets
            t.XX = XX
            Dim R As RelationX = XX.Relations.List.Find(Function(x) x.ID = t.Relation_ID)
            t.Relation_DSP = R.Start_Point_Name & "-" & R.End_Point_Name & " " & R.Start_Time.Hours.ToString("00") & ":" & R.Start_Time.Minutes.ToString("00")
            If t.From_ID IsNot Nothing Then t.From_Station = XX.Stations.List.Find(Function(x) x.ID = t.From_ID)
            If t.To_ID IsNot Nothing Then t.To_Station = XX.Stations.List.Find(Function(x) x.ID = t.To_ID)
            ' Normal tickets get 18. Refund and D_Relation tickets get 5 only when the destination
            ' station is Is_MC, otherwise 0. Other types keep their deserialized Tax.
            Select Case t.Ticket_Type
                Case Ticket_Type.Normal
                    t.Tax = 18
                Case Ticket_Type.Refund, Ticket_Type.D_Relation
                    t.Tax = If(t.To_Station IsNot Nothing AndAlso t.To_Station.Is_MC, 5, 0)
            End Select
            'ime ovog korisnika u tickets_
            user_added = False
            ' The linear scan keeps at most one report per seller, and the deletion check below
            ' does the same for deleters.
            For Each us In OUT
                If t.User_ID = us.User_ID Then
                    user_added = True
                    Exit For
                End If
            Next
            If Not user_added Then
                ' Only a sale between FromDate and the end of the ToDate day creates a report entry.
                If t.Systime > FromDate AndAlso t.Systime < ToDate.AddDays(1) Then
                    Dim UR As New User_Report(XX)
                    UR.User_ID = t.User_ID
                    OUT.Add(UR)
                End If
            End If

            'Ime korisnika koji je vratio kartu
            u_del = False
            For Each us In OUT
                If If(t.Deleted, False) = True Then
                    If t.Deleted_By_ID = us.User_ID Then
                        u_del = True
                        Exit For
                    End If
                End If
            Next

            ' The deleter gets a report only when Deleted is true and deleted_time falls strictly
            ' inside the window.
            If t.Deleted_Time > FromDate AndAlso t.Deleted_Time < ToDate.AddDays(1) AndAlso t.Deleted.HasValue AndAlso t.Deleted Then
                If Not u_del Then
                    Dim UR As New User_Report(XX)
                    UR.User_ID = t.Deleted_By_ID
                    OUT.Add(UR)
                End If
            End If
        Next

        ' Each ticket is added to every report whose user sold it or deleted it within the window.
        ' A ticket sold and refunded by the same user is added only once, because both tests are
        ' joined by one Or.
        For Each t In Tickets
            For Each u In OUT
                Dim t_ok As Boolean = u.User_ID = t.User_ID AndAlso t.Systime > FromDate AndAlso t.Systime < ToDate.AddDays(1)
                Dim t_ok_del As Boolean = If(t.Deleted, False) AndAlso u.User_ID = t.Deleted_By_ID AndAlso t.Deleted_Time > FromDate AndAlso t.Deleted_Time < ToDate.AddDays(1)
                If t_ok Or t_ok_del Then u.Tickets.Add(t)
            Next
        Next

        'markice
        Dim S2 As String = ""
        Dim dtTables2 As DataTable = XX.GetRecords("SELECT table_name FROM information_schema.tables WHERE table_name LIKE 'markici_%' AND table_schema = DATABASE();")
        Dim M As New List(Of MarkicaX)
        If dtTables2.Rows.Count > 0 Then
            For Each row As DataRow In dtTables2.Rows
                Dim tableName As String = row("table_name").ToString()
                ' Stamps are filtered only by systime and optional user_id. No ORDER BY is added,
                ' so their order follows the union.
                S2 &= String.Format("SELECT * FROM {0} where systime between '{1}' and '{2}' {3} UNION ALL ", tableName, _
                                   DateToSql(FromDate), DateToSql(ToDate.AddDays(1)), _
                                   If(UserID > 0, String.Format(" and user_id = {0}", UserID), ""))
            Next
            If S2.EndsWith(" UNION ALL ") Then
                S2 = S2.Substring(0, S2.Length - " UNION ALL ".Length)
            End If
            ' M stays an empty list when no markici_ table exists, so the stamp loop does nothing.
            M = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of MarkicaX))(Newtonsoft.Json.JsonConvert.SerializeObject(XX.GetRecords(S2)))
        End If


        For Each m2 In M
            user_added = False
            ' The display name comes from the cached XX.Markici list, matched on Markica_ID.
            m2.Name = XX.Markici.List.Find(Function(x) x.ID = m2.Markica_ID).Name
            ' There is no Exit For, but user IDs in OUT are unique at this point. Each stamp
            ' therefore lands in exactly one report.
            For Each u In OUT
                If m2.User_ID = u.User_ID Then
                    u.Markici.Add(m2)
                    user_added = True
                End If
            Next
            ' A stamp with no matching report gets a new entry for its user.
            If Not user_added Then
                Dim us As New User_Report(XX)
                us.User_ID = m2.User_ID
                us.Markici.Add(m2)
                OUT.Add(us)
            End If
        Next

        Return OUT
    End Function
    Public Function GetLinesPromet(XX As Transporter, FromDate As Date, ToDate As Date) As List(Of Relation_Report)
    End Function
End Module
