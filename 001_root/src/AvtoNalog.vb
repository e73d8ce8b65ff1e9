''' <summary>
''' AvtoNalog holds one order for a Relation on a given Date, with its Bus, drivers, ticket list,
''' seat counts and closed state. Each change method runs a query against tables named from Date:
''' avto_nalozi_ plus the four-digit year, and tickets_ plus the two-digit year and two-digit month.
''' Only after the query does it copy the new value into the matching property. Date must therefore
''' be set before any method runs, and Relation too for ticket deletion, reservation cancelling, bus
''' changes and seat changes. Changes that could strand tickets first look for tickets tied to this
''' ID and refuse if any exist.
''' </summary>
Public Class AvtoNalog

    Public XX As Company

    Sub New(Company As Company)
        XX = Company
    End Sub


    Public Property ID As Integer ' avtobuski nalog

    Public Property Number As Integer

    Public Property Relation_ID As Integer
    Public Property Relation_Name As String
    Public Property Relation As RelationX
    Public Property [Date] As DateTime
    Public Property Bus As Bus
    Public Property Ordinal_Number As Integer ' Redniot broj na zakazuvakje

    'Processed
    Public Property Tickets As BusTickets
    Public Property Direction As Nalog_Direction
    Public Property Free_Seats As Int16
    Public Property busy As Int16
    Public Property Amount As Decimal


    Public Property Sofer_1 As Integer ' User ID
    Public Property Sofer_2 As Integer
    Public Property Sofer_3 As Integer


    Public Property Closed As Boolean
    Public Property Closed_User_ID As Integer
    Public Property Closed_Time As DateTime
    Public Property Closed_PC_Name As String


    Public Function Delete_Ticket(TT As BusTicket, Note As String) As Boolean
        ' The ticket leaves Tickets only when the call returns exactly "deleted"; any other reply
        ' leaves the list alone and returns False.
        If Relation.XX.Delete_Ticket(TT, "tickets_" & [Date].ToString("yy") & "_" & [Date].Month.ToString("00"), Note) = "deleted" Then
            Tickets.List.Remove(Tickets.List.Find(Function(x) x.ID = TT.ID))
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Cancel_Reservation(ID As Integer) As Boolean
        Try
            ' Only unnumbered rows with ticket_type -1 or -2 are deleted, yet the local entry is
            ' removed whenever the query does not throw.
            Relation.XX.RunQuery("delete from tickets_" & [Date].ToString("yy") + "_" & [Date].Month.ToString("00") + " where number is null and (ticket_type = -1 or ticket_type = -2) and id = " & ID, "", "")
            Tickets.List.Remove(Tickets.List.Find(Function(x) x.ID = ID))
            Return True
        Catch ex As Exception

            Return False
        End Try

    End Function


    Public Function Change_Bus(New_Bus As Bus) As Boolean
        ' OrElse skips the seat check when no bus is set yet, and a larger or equal-size bus needs
        ' no check.
        If Me.Bus Is Nothing OrElse Me.Bus.Seats > New_Bus.Seats Then ' Ako e pomal avtobus da pogledna dali ima karti na sedista kje gi nema
            ' With 50 seats now and a new bus of 45, a ticket on seat 47 makes this return False
            ' and nothing changes.
            If XX.GetRecords("Select * from tickets_" & [Date].Year.ToString.Substring(2) & "_" & [Date].Month.ToString("00") & " where seat_number > " & New_Bus.Seats & " And nalog_id = " & ID).Rows.Count > 0 Then
                Return False
            End If
        End If

        ' bus_ident joins the relation ID, the bus ID and the date as ddMMyy with dashes, so
        ' relation 7 and bus 12 give 7-12- followed by six digits.
        XX.RunQuery("update avto_nalozi_" & [Date].Year & " Set bus_ident = '" & Relation.ID & "-" & New_Bus.ID & "-" & [Date].ToString("dd.MM.yy").Replace(".", "") & "' where id = " & ID, "", "")

        Bus = New_Bus

        Return True

    End Function

    Public Function Delete_Me() As Boolean
        Try
            If XX.GetRecords("select * from tickets_" & [Date].Year.ToString.Substring(2) & "_" & [Date].Month.ToString("00") & " where nalog_id = " & ID).Rows.Count > 0 Then
                Return False
            End If

            XX.RunQuery("delete from avto_nalozi_" & [Date].Year & " where id = " & ID, "", "")

            Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

    Public Function Change_Free_Seats(New_Value As Integer) As Boolean
        ' Rejects an unchanged value, a current value of 0, or any new value below 10.
        If Free_Seats = New_Value Or Free_Seats = 0 Or New_Value < 10 Then
            Return False
        End If

        ' A failing lookup is swallowed, so the update below still runs.
        Try
            If XX.GetRecords("select * from tickets_" & [Date].Year.ToString.Substring(2) & "_" & [Date].Month.ToString("00") & " where seat_number > " & New_Value & " and nalog_id = " & ID).Rows.Count > 0 Then
                Return False
            End If
        Catch ex As Exception

        End Try

        Try
            Relation.XX.RunQuery("update avto_nalozi_" & [Date].Year & " set free_seats = " & New_Value & " where id = " & ID, "", "")
            Free_Seats = New_Value
            Return True
        Catch ex As Exception

        End Try

        Return False
    End Function

    Public Sub Change_Sofer_1(NewID As Integer)
        XX.RunQuery("update avto_nalozi_" & [Date].Year & " set sofer_1 = " & NewID & " where id = " & ID, "", "")
        Sofer_1 = NewID
    End Sub

    Public Sub Change_Sofer_2(NewID As Integer)
        XX.RunQuery("update avto_nalozi_" & [Date].Year & " set sofer_2 = " & NewID & " where id = " & ID, "", "")
        Sofer_2 = NewID
    End Sub

    Public Sub Change_Sofer_3(NewID As Integer)
        XX.RunQuery("update avto_nalozi_" & [Date].Year & " set sofer_3 = " & NewID & " where id = " & ID, "", "")
        Sofer_3 = NewID
    End Sub

    Public Sub Close_Nalog()
        ' closed_time comes from the database clock while Closed_Time uses the local clock, so the
        ' two can differ slightly.
        XX.RunQuery("update avto_nalozi_" & [Date].Year & " set closed = 1, closed_user_id = " & XX.Parent_Connection.User.ID & ", closed_time = now(), closed_pc_name = '' where id = " & ID, "", "")
        Closed = True
        Closed_User_ID = XX.Parent_Connection.User.ID
        Closed_Time = DateTime.Now

    End Sub

End Class
