''' <summary>
''' Loads the AvtoNalog records for one date from a per-year avto_nalozi table, optionally only
''' those of one relation, and RegisterNalog inserts a new record. When a relation is given, Read
''' also fills each record's tickets from a per-month tickets table. Both methods create the year
''' table when the database reports it missing, then retry the statement. Each Read replaces List.
''' </summary>
Public Class AvtoNalozi
    ''' <summary>
    ''' XX runs the queries and supplies the bus, relation and station lists used while building
    ''' records.
    ''' </summary>
    Dim XX As Transporter
    ''' <summary>
    ''' Nothing means every relation for the date; RegisterNalog dereferences it, so it needs a
    ''' relation.
    ''' </summary>
    Dim RL As RelationX
    ''' <summary>
    ''' The year of DTM picks the avto_nalozi table, and its year and month pick the tickets table.
    ''' </summary>
    Dim DTM As Date
    Public List As List(Of AvtoNalog)
    Sub New(Agency As Transporter, Relation As RelationX, _Date As Date)
        List = New List(Of AvtoNalog)
        XX = Agency
        RL = Relation
        DTM = _Date
    End Sub

    Sub Read()
        ' A fresh list keeps repeated reads from piling up duplicates.
        List = New List(Of AvtoNalog)
        Dim DTT As DataTable
' After the missing table is created, control returns here and the select runs against the new,
' empty table.
Reread:
        Try
            DTT = XX.GetRecords("select * from avto_nalozi_" & DTM.Year & " where date = '" & DateToSql(DTM) & "' " & If(RL Is Nothing, "", " and relation_id = " & RL.ID) & ";")
        Catch ex As Exception
            ' Only a missing-table error leads to creation; any other error is rethrown unchanged.
            If ex.Message.Contains("doesn't exist") Then
                ' This schema has no sofer_* or closed* columns, so for tables made here the
                ' guarded reads below fail and those properties keep their defaults.
                XX.RunQuery("CREATE TABLE `avto_nalozi_" & DTM.Year & "` ( " & vbCrLf & "  `id` int NOT NULL AUTO_INCREMENT," & vbCrLf & "  `number` int DEFAULT NULL," & vbCrLf & "  `date` date DEFAULT NULL," & vbCrLf & "  `relation_id` int DEFAULT NULL," & vbCrLf & "  `ordinal_number` tinyint DEFAULT NULL," & vbCrLf & "  `bus_ident` varchar(16) CHARACTER SET utf8mb3 COLLATE utf8mb3_unicode_ci DEFAULT NULL," & vbCrLf & "  `direction` tinyint DEFAULT NULL," & vbCrLf & "  `free_seats` int DEFAULT '0'," & vbCrLf & "  `systime` datetime DEFAULT CURRENT_TIMESTAMP," & vbCrLf & "  PRIMARY KEY (`id`)," & vbCrLf & "  UNIQUE KEY `id_UNIQUE` (`id`)," & vbCrLf & "  UNIQUE KEY `bus_ident_UNIQUE` (`bus_ident`)" & vbCrLf & ") ENGINE=InnoDB;" & vbCrLf, "", "")
                GoTo Reread
            Else
                Throw
            End If
        End Try
        If DTT IsNot Nothing Then
            Dim WR As String = ""
            For Each DR As DataRow In DTT.Rows
                Dim NN As AvtoNalog
                ' Rows without a bus take a shorter path: no Bus, position-based ordinal and
                ' free_seats. They then jump to NextV for the shared closing fields.
                If DR("bus_ident") Is DBNull.Value Then
                    ' The ordinal is the count of records loaded so far plus one, so the third row
                    ' gets 3.
                    NN = New AvtoNalog(XX) With {.ID = DR("id"), .Date = DR("date"), .Ordinal_Number = List.Count + 1, .Direction = DR("direction"), .Free_Seats = DR("free_seats"), .Relation_ID = DR("relation_id"), .Number = DR("number")}

                    ' Each driver column is read on its own. A missing column, or a value that
                    ' can't be assigned, leaves just that property unset.
                    Try
                        NN.Sofer_1 = DR("sofer_1")
                    Catch ex As Exception

                    End Try
                    Try
                        NN.Sofer_2 = DR("sofer_2")
                    Catch ex As Exception

                    End Try
                    Try
                        NN.Sofer_3 = DR("sofer_3")
                    Catch ex As Exception

                    End Try

                    GoTo NextV
                End If
                Dim BS_L As New List(Of String)
                ' RegisterNalog writes bus_ident as relation-bus-ddMMyy, so part 1 is the bus ID:
                ' "12-7-ddMMyy" gives "7". When no bus matches, Bus stays Nothing.
                BS_L.AddRange(DR("bus_ident").ToString.Split("-"))
                ' A stored ordinal_number wins. A null falls back to the record's position in the
                ' list.
                NN = New AvtoNalog(XX) With {.ID = DR("id"), .Date = DR("date"), .Bus = XX.Buses.List.Find(Function(x) x.ID = BS_L(1)), .Ordinal_Number = If(DR("ordinal_number") Is DBNull.Value, List.Count + 1, DR("ordinal_number")), .Direction = DR("direction"), .Relation_ID = DR("relation_id"), .Number = DR("number")}
                Try
                    NN.Sofer_1 = DR("sofer_1")
                Catch ex As Exception

                End Try
                Try
                    NN.Sofer_2 = DR("sofer_2")
                Catch ex As Exception

                End Try
                Try
                    NN.Sofer_3 = DR("sofer_3")
                Catch ex As Exception

                End Try

' Both paths meet here to read the closing fields. Each field is guarded the same way as the
' driver columns.
NextV:
                Try
                    NN.Closed = DR("closed")
                Catch ex As Exception

                End Try
                Try
                    NN.Closed_User_ID = DR("closed_user_id")
                Catch ex As Exception

                End Try
                Try
                    NN.Closed_Time = DR("closed_time")
                Catch ex As Exception

                End Try
                Try
                    NN.Closed_PC_Name = DR("closed_pc_name")
                Catch ex As Exception

                End Try

                ' The Relation and a ticket container are attached only when a relation filter was
                ' given. This is why tickets are loaded only in that case below.
                If RL IsNot Nothing Then
                    NN.Relation = RL
                    NN.Tickets = New BusTickets(RL, NN)

                End If
                ' WR collects an OR filter over all loaded IDs. For example, IDs 5 and 9 give
                ' "nalog_id = 5 or nalog_id = 9".
                WR &= If(WR = "", "", " or ") & "nalog_id = " & NN.ID
                List.Add(NN)
            Next
            If RL IsNot Nothing Then
                ' An empty WR means no records were read, so the ticket query is skipped.
                If WR <> "" Then
                    ' The month is zero-padded, giving names of the form tickets_YY_MM, such as
                    ' month 3 as "03".
                    Dim DTT_Name = "tickets_" & DTM.ToString("yy") & "_" & DTM.Month.ToString("00")
                    Try
                        ' Deleted tickets are left out, and the rest come ordered by seat number
                        ' and then ident.
                        Dim DTT2 = XX.GetRecords("select * from " & DTT_Name & " where deleted is null and (" & WR & ") order by seat_number, ident; ")
                        For Each DR As DataRow In DTT2.Rows
                            Dim FROM_ID As Integer = 0
                            Dim TO_ID As Integer = 0
                            Dim bus_price As Integer = 0
                            Dim price As Integer = 0
                            Dim Tax_1 As Double = 0
                            Dim gender As Integer = 0
                            Dim direct As Integer = 0
                            Dim num As Integer = 0
                            ' The display text joins the relation's end points and start time, so
                            ' "A", "B" and 7:05 give "A-B 07:05".
                            Dim rel As RelationX = XX.Relations.List.Find(Function(x) x.ID = CInt(DR("relation_id")))
                            Dim DSP = rel.Start_Point_Name & "-" & rel.End_Point_Name & " " & rel.Start_Time.Hours.ToString("00") & ":" & rel.Start_Time.Minutes.ToString("00")
                            Dim bs_ident As New List(Of String)
                            bs_ident.AddRange(DR("ident").ToString.Split("-"))
                            ' A two-part ident gets -1 for both station indexes. Longer idents
                            ' carry those indexes in parts 2 and 3.
                            If bs_ident.Count = 2 Then
                                bs_ident.AddRange({"-1", "-1"})
                            End If
                            Dim DateTicket As Date
                            ' Optional columns keep 0, or the default Date, when they are missing
                            ' or null.
                            Try
                                num = DR("number")
                            Catch ex As Exception

                            End Try

                            Try
                                DateTicket = DR("date")
                            Catch ex As Exception

                            End Try
                            Try
                                direct = DR("direction")
                            Catch ex As Exception

                            End Try
                            Try
                                FROM_ID = DR("from_id")
                            Catch ex As Exception

                            End Try
                            Try
                                TO_ID = DR("to_id")
                            Catch ex As Exception

                            End Try

                            Try
                                bus_price = DR("stanicna")
                            Catch ex As Exception

                            End Try
                            Try
                                price = DR("cena")
                            Catch ex As Exception

                            End Try
                            Try
                                Tax_1 = DR("tax")
                            Catch ex As Exception

                            End Try
                            Try
                                gender = DR("gender")
                            Catch ex As Exception

                            End Try
                            Dim Sta_Station_Name As String = ""
                            Dim End_Station_Name As String = ""
                            ' A station ID that is not among the relation's stations leaves the
                            ' name empty, because reading Name from Nothing throws here and is
                            ' caught.
                            Try
                                Sta_Station_Name = rel.Stations.List.Find(Function(x) x.ID = FROM_ID).Name
                            Catch
                            End Try
                            Try
                                End_Station_Name = rel.Stations.List.Find(Function(x) x.ID = TO_ID).Name
                            Catch
                            End Try

                            Dim pas_name As String = ""
                            Dim pas_pass As String = ""
                            Try
                                pas_name = DR("passenger_name")
                            Catch
                            End Try
                            Try
                                pas_pass = DR("passenger_passport")
                            Catch
                            End Try
                            ' From_Station and To_Station come from the transporter's full station
                            ' list, not from the relation's own stations.
                            Dim NOV As New BusTicket(XX) With {
                            .ID = DR("id"),
                            .Direction = direct,
                            .Seat_Number = DR("seat_number"),
                            .Nalog_ID = DR("nalog_id"),
                            .From_ID = FROM_ID,
                            .To_ID = TO_ID,
                            .Stanicna = bus_price,
                            .Cena = price,
                            .Passenger_Name = pas_name,
                            .Passenger_Passport = pas_pass,
                            .Gender = gender,
                            .Number = num,
                            .Ticket_Type = DR("ticket_type"),
                            .Start_Station_Index = bs_ident(2),
                            .End_Station_Index = bs_ident(3),
                            .Date = DateTicket,
                            .Relation_DSP = DSP,
                            .Relation_ID = DR("relation_id"),
                            .From_Station = XX.Stations.List.Find(Function(x) x.ID = FROM_ID),
                            .To_Station = XX.Stations.List.Find(Function(x) x.ID = TO_ID),
                            .Tax = Tax_1
                        }

                            ' Each ticket goes to the loaded record whose ID matches its nalog_id.
                            ' That record's Tickets container exists because this block runs only
                            ' with a relation.
                            List.Find(Function(x) x.ID = NOV.Nalog_ID).Tickets.List.Add(NOV)
                        Next
                    Catch ex As Exception
                        ' Any exception from the ticket query or loop ends here and is not
                        ' rethrown. Records keep whatever tickets were added before it, or none if
                        ' the month table is missing.
                        ex.Message.Contains(DTT_Name & "' doesn't exist")
                    End Try
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pravec is stored in the direction column. A Nothing Bus stores a NULL bus_ident, which Read
    ''' then handles through its no-bus path.
    ''' </summary>
    Sub RegisterNalog(Bus As Bus, Pravec As Short, Free_Seats As Short)
        Dim DTT = RL.XX.GetRecords("SELECT get_nalog_number() AS nalog_number")
        ' The number is taken once before the retry loop, so a retried insert reuses it.
        Dim NUMBER As Integer = CInt(DTT.Rows(0)(0))
        ' RL.ID 12 and Bus.ID 7 give '12-7-ddMMyy'. Under the unique bus_ident key, a second
        ' insert for the same relation, bus and day fails.
        Dim BS_IDENT As String = If(Bus Is Nothing, "NULL", "'" & RL.ID & "-" & Bus.ID & "-" & DTM.ToString("dd.MM.yy").Replace(".", "") & "'")
        Dim TBL_NAME = "avto_nalozi_" & DTM.Year
Again:
        Try
            RL.XX.RunQuery("INSERT INTO avto_nalozi_" & DTM.Year & " (date, relation_id, bus_ident, direction, free_seats, number) VALUES ('" & DateToSql(DTM) & "', " & RL.ID & ", " & BS_IDENT & ", " & Pravec & ", " & Free_Seats & ", " & NUMBER & ")", "", "")
        Catch ex As Exception
            ' Unlike Read, this needs the exact missing-table message, including the database
            ' name. Any other error reaches the caller.
            If ex.Message = "Table '" & XX.Parent_Connection.Database & "." & TBL_NAME & "' doesn't exist" Then
                ' The columns match the table Read creates, but here bus_ident has no explicit
                ' character set.
                RL.XX.RunQuery("CREATE TABLE `" & TBL_NAME & "` (`id` int NOT NULL AUTO_INCREMENT, `number` int DEFAULT NULL, `date` date DEFAULT NULL, `relation_id` int DEFAULT NULL, `ordinal_number` tinyint DEFAULT NULL, `bus_ident` varchar(16), `direction` tinyint DEFAULT NULL, `free_seats` int DEFAULT '0', `systime` datetime DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (`id`), UNIQUE KEY `id_UNIQUE` (`id`), UNIQUE KEY `bus_ident_UNIQUE` (`bus_ident`)) ENGINE=InnoDB;", "", "")
                GoTo Again
            Else

                ' Failures other than a missing table, such as a duplicate bus_ident, go back to
                ' the caller.
                Throw ex
            End If

        End Try
    End Sub
End Class
