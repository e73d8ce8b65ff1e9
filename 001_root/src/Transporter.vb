' Represents one carrier together with its loaded reference data (stations, prices, clients,
' buses, drivers and more) and wraps the database calls that sell, reserve, cancel and look up
' tickets. The ticket and stamp methods each open a fresh MySQL connection from
' Parent_Connection's server and database, call a stored procedure with named parameters, and copy
' output parameters back into ByRef arguments or the return value. The user maintenance methods
' instead build SQL text, escaped through Esc, and pass it to RunQuery. Get_Price uses no database
' and reads only the in-memory Prices list. Parent_Connection must be set, as the User_Connection
' constructor does, before any database method runs.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq
Public Class Transporter
    Inherits Company
    Public Property ID As Integer
    Public Property From_File As String
    Public Property From_Title As String
    Public Property AllStations As AllStations
    Public Property Prices As RelationPrices
    Public Property Countries As Countries
    Public Property Clients As Clients
    Public Property Stations As StationsX
    Public Property Markici As Markici
    Public Property Relations As RelationsX
    Public Property Buses As Buses
    Public Property Brands As Brands
    Public Property Models As Models
    Public Property Soferi As Soferi

    ''' <summary>
    ''' Log table of SQL text with a timestamp. Only the two constructors that take arguments add
    ''' its time and sql columns, so an instance built with the parameterless constructor has a
    ''' table with no columns.
    ''' </summary>
    Friend AllSQLs As New DataTable
    Public Sub New() : End Sub
    ''' <summary>
    ''' Builds a file-backed instance. It prepares the AllSQLs columns, creates Soferi with this
    ''' instance as its owner, and records the source file and title. Parent_Connection is not set
    ''' here, so the stored-procedure methods cannot use this instance until something else sets it.
    ''' </summary>
    Public Sub New(ByVal FromFile As String, FromTitle As String)
        AllSQLs.Columns.Add("time", GetType(Date))
        AllSQLs.Columns.Add("sql", GetType(String))
        Soferi = New Soferi(Me)
        From_File = FromFile
        From_Title = FromTitle
    End Sub
    ''' <summary>
    ''' Builds a database-backed instance. Every stored-procedure method below reads Server_Address,
    ''' Database and often User from this Parent_Connection. Soferi is not created on this path.
    ''' </summary>
    Public Sub New(Connection As User_Connection)
        AllSQLs.Columns.Add("time", GetType(Date))
        AllSQLs.Columns.Add("sql", GetType(String))
        Parent_Connection = Connection

    End Sub
    ''' <summary>
    ''' Procedure failures are passed on to the caller, so Ticket_ID and Notes are only set on success.
    ''' Prim_Number is ByRef but only sent, never written back. user_id comes from
    ''' Parent_Connection, not the User argument.
    ''' </summary>
    Public Sub Register_Ticket(Relation_ID As Integer, Nalog_ID As Integer, Seat_Number As Integer, Start_Station_Index As Integer, End_Station_Index As Integer, Ticket_Type As Short, Direction As Integer, Age As Integer, From_ID As Integer, To_ID As Integer, Note As String, Datum As DateTime, Stanicna As Decimal, Cena As Decimal, Currency As Currency, Tax As Decimal, ByRef Ticket_ID As Integer, Relation As String, Destination As String, Passenger_Name As String, Passenger_Passport As String, Gender As Short, ByRef Prim_Number As Integer, ByRef Notes As String, User As User)
        ' Each call opens its own connection, built from Parent_Connection's server address and
        ' database name, and the Using blocks dispose the connection and the command when the
        ' method leaves, including when it throws.
        Dim Connection_String As String = String.Format("server='{0}';user id='YOUR_DB_USER';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", Parent_Connection.Server_Address, Parent_Connection.Database)
        Using Connection As New MySqlConnection(Connection_String)
            Connection.Open()
            Using Command As New MySqlCommand("register_ticket", Connection)
                Command.CommandType = System.Data.CommandType.StoredProcedure
                Command.Parameters.AddWithValue("relation_id", Relation_ID)
                Command.Parameters.AddWithValue("nalog_id", Nalog_ID)
                Command.Parameters.AddWithValue("seat_number", Seat_Number)
                Command.Parameters.AddWithValue("ticket_type", Ticket_Type)
                Command.Parameters.AddWithValue("direction", Direction)
                Command.Parameters.AddWithValue("age", Age)
                Command.Parameters.AddWithValue("from_id", From_ID)
                Command.Parameters.AddWithValue("to_id", To_ID)
                Command.Parameters.AddWithValue("date", Datum)
                Command.Parameters.AddWithValue("stanicna", Stanicna)
                Command.Parameters.AddWithValue("cena", Cena)
                ' Currency supplies both its ID and its Rate, so a Nothing Currency throws here,
                ' before the connection sends anything.
                Command.Parameters.AddWithValue("currency", Currency.ID)
                Command.Parameters.AddWithValue("tax", Tax)
                Command.Parameters.AddWithValue("rate", Currency.Rate)
                Command.Parameters.AddWithValue("passenger_name", Passenger_Name)
                Command.Parameters.AddWithValue("passenger_passport", Passenger_Passport)
                Command.Parameters.AddWithValue("gender", Gender)
                Command.Parameters.AddWithValue("prim_number", Prim_Number)
                Command.Parameters.AddWithValue("user_id", Parent_Connection.User.ID)
                ' agency_id and pc_name are always sent as constants, not taken from the arguments
                ' or the User object.
                Command.Parameters.AddWithValue("agency_id", 0)
                Command.Parameters.AddWithValue("relation", Relation)
                Command.Parameters.AddWithValue("destination", Destination)
                Command.Parameters.AddWithValue("pc_name", "")
                Command.Parameters.AddWithValue("note", Note)
                Command.Parameters.AddWithValue("start_station_index", Start_Station_Index)
                Command.Parameters.AddWithValue("end_station_index", End_Station_Index)
                ' The procedure returns the new ticket's ID through a JSON-typed output parameter.
                ' Assigning that value to the Integer Ticket_ID relies on implicit conversion,
                ' which throws if the value is not numeric.
                Dim IDPar = New MySqlParameter("id", MySqlDbType.JSON) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(IDPar)
                Dim notesPar = New MySqlParameter("notes", MySqlDbType.String) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(notesPar)
                Try
                    Command.ExecuteNonQuery()
                    Ticket_ID = IDPar.Value
                    ' When the procedure returns SQL NULL for notes, Notes keeps whatever value
                    ' the caller passed in.
                    If Not notesPar.Value Is DBNull.Value Then Notes = notesPar.Value
                Catch ex As Exception
                    Throw

                End Try

            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Marks a seat as taken on a relation and date with no passenger, price or station data.
    ''' Unlike Register_Ticket, user_id comes from the User argument. With no Try block, any failure
    ''' in Open or ExecuteNonQuery reaches the caller, and then Ticket_ID and Note are left
    ''' unchanged.
    ''' </summary>
    Public Sub Register_Empty(Relation_ID As Integer,
                              Nalog_ID As Integer,
                              Direction As Integer,
                              Seat_Number As Integer,
                              Datum As DateTime,
                              User As User,
                              ByRef Ticket_ID As Integer,
                              ByRef Note As String)
        Dim Connection_String As String = String.Format("server='{0}';user id='YOUR_DB_USER';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", Parent_Connection.Server_Address, Parent_Connection.Database)
        Using Connection As New MySqlConnection(Connection_String)
            Connection.Open()
            Using Command As New MySqlCommand("register_ticket_empty", Connection)
                Command.CommandType = System.Data.CommandType.StoredProcedure
                Command.Parameters.AddWithValue("relation_id", Relation_ID)
                Command.Parameters.AddWithValue("nalog_id", Nalog_ID)
                Command.Parameters.AddWithValue("seat_number", Seat_Number)
                Command.Parameters.AddWithValue("direction", Direction)
                Command.Parameters.AddWithValue("date", Datum)
                Command.Parameters.AddWithValue("user_id", User.ID)
                Command.Parameters.AddWithValue("agency_id", 0)
                Dim IDPar = New MySqlParameter("id", MySqlDbType.JSON) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(IDPar)
                Dim notesPar = New MySqlParameter("notes", MySqlDbType.String) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(notesPar)
                Command.ExecuteNonQuery()
                Ticket_ID = IDPar.Value
                If Not notesPar.Value Is DBNull.Value Then Note = notesPar.Value
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Reserves a seat for a named passenger between two stations, sending station IDs and indexes
    ''' but no price, age or currency. user_id comes from the User argument. Ticket_ID and Notes are
    ''' read back the same way as in Register_Empty, and exceptions propagate to the caller.
    ''' </summary>
    Public Sub Register_Specified(Relation_ID As Integer, Nalog_ID As Integer, Direction As Integer, From_ID As Integer, To_ID As Integer, Seat_Number As Integer, Start_Station_Index As Integer, End_Station_Index As Integer, Passenger_Name As String, Passenger_Passport As String, Note As String, Datum As DateTime, User As User, ByRef Ticket_ID As Integer, ByRef Notes As String)
        Dim Connection_String As String = String.Format("server='{0}';user id='YOUR_DB_USER';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", Parent_Connection.Server_Address, Parent_Connection.Database)
        Using Connection As New MySqlConnection(Connection_String)
            Connection.Open()
            Using Command As New MySqlCommand("register_ticket_specified", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddWithValue("relation_id", Relation_ID)
                Command.Parameters.AddWithValue("nalog_id", Nalog_ID)
                Command.Parameters.AddWithValue("seat_number", Seat_Number)
                Command.Parameters.AddWithValue("from_id", From_ID)
                Command.Parameters.AddWithValue("to_id", To_ID)
                Command.Parameters.AddWithValue("date", Datum)
                Command.Parameters.AddWithValue("user_id", User.ID)
                Command.Parameters.AddWithValue("agency_id", 0)
                Command.Parameters.AddWithValue("passenger_name", Passenger_Name)
                Command.Parameters.AddWithValue("passenger_passport", Passenger_Passport)
                Command.Parameters.AddWithValue("note", Note)
                Command.Parameters.AddWithValue("start_station_index", Start_Station_Index)
                Command.Parameters.AddWithValue("end_station_index", End_Station_Index)
                Dim IDPar = New MySqlParameter("id", MySqlDbType.JSON) With {.Direction = System.Data.ParameterDirection.Output}
                Command.Parameters.Add(IDPar)
                Dim notesPar = New MySqlParameter("notes", MySqlDbType.String) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(notesPar)
                Command.ExecuteNonQuery()
                Ticket_ID = IDPar.Value
                If notesPar.Value IsNot DBNull.Value Then Notes = notesPar.Value
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Cancels a ticket through delete_ticket, logging it against the named table and the
    ''' connection's user. The price and station fee are sent negated while Tax is sent unchanged:
    ''' Cena 500 and Stanicna 50 go out as Amount -500 and Service -50.
    ''' </summary>
    Public Function Delete_Ticket(TT As BusTicket, Table As String, Note As String) As String
        Dim Connection_String As String = String.Format("server='{0}';user id='YOUR_DB_USER';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", Parent_Connection.Server_Address, Parent_Connection.Database)
        Using Connection As New MySqlConnection(Connection_String)
            Connection.Open()
            Using Command As New MySqlCommand("delete_ticket", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddWithValue("ID", TT.ID)
                Command.Parameters.AddWithValue("Table_Name", Table)
                Command.Parameters.AddWithValue("User_ID", Parent_Connection.User.ID)
                Command.Parameters.AddWithValue("PC_Name", "")
                Command.Parameters.AddWithValue("Note", Note)
                Command.Parameters.AddWithValue("Amount", -TT.Cena)
                Command.Parameters.AddWithValue("Tax", TT.Tax)
                Command.Parameters.AddWithValue("Service", -TT.Stanicna)
                Command.Parameters.AddWithValue("Agency_ID", 0)
                Command.Parameters.AddWithValue("Relation_ID", TT.Relation_ID)
                Command.Parameters.AddWithValue("Relation", TT.Relation_DSP)
                ' Destination is rebuilt from the ticket's station names joined by a hyphen, so
                ' From_Name A and To_Name B give "A-B".
                Command.Parameters.AddWithValue("Destination", TT.From_Name & "-" & TT.To_Name)
                Command.Parameters.AddWithValue("Passenger", TT.Passenger_Name)
                Command.Parameters.AddWithValue("Ticket", TT.Number)
                Dim R As New MySqlParameter("Result", MySqlDbType.String) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(R)
                ' Errors raised while executing come back as the exception's message instead of
                ' being thrown. The returned string is therefore either the procedure's Result or
                ' an error text, and callers cannot tell the two apart by type. A failure in Open,
                ' which sits outside the Try, still throws.
                Try
                    Command.ExecuteNonQuery()
                    Return R.Value.ToString()
                Catch ex As Exception
                    Return ex.Message
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Books a stamp amount through register_markica for the connection's user with a zero agency.
    ''' Nothing is read back, and any database error propagates.
    ''' </summary>
    Public Sub Register_Markica(ID As Integer, Amount As Decimal)
        Dim Connection_String As String = String.Format("server='{0}';user id='YOUR_DB_USER';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", Parent_Connection.Server_Address, Parent_Connection.Database)
        Using Connection As New MySqlConnection(Connection_String)
            Connection.Open()
            Using Command As New MySqlCommand("register_markica", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddWithValue("ID", ID)
                Command.Parameters.AddWithValue("Amount", Amount)
                Command.Parameters.AddWithValue("User_ID", Parent_Connection.User.ID)
                Command.Parameters.AddWithValue("Agency_ID", 0)
                Command.Parameters.AddWithValue("PC_Name", "")
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Works only on the in-memory Prices list, so Prices must be loaded before the call. The first
    ''' row that matches the relation and both station IDs wins.
    ''' </summary>
    Public Function Get_Price(Relation_ID As Integer, From_ID As Integer, To_Id As Integer, Pravec As Ticket_Type, Vozrast As PatnikVozrast, ByRef Bilet As Decimal, ByRef Stanicna As Decimal) As Decimal
        ' If no row matches, the loop ends and the function returns the Decimal default of 0,
        ' leaving Bilet and Stanicna as the caller passed them.
        For Each P In Prices.List
            If P.Relation_ID = Relation_ID AndAlso P.From_ID = From_ID AndAlso P.To_ID = To_Id Then
                ' The fare is chosen first by ticket direction (one-way or return) and then by
                ' passenger age group, and Invalid always gives 0. A Pravec or Vozrast outside
                ' these cases leaves Bilet at the caller's value, but the station fee is still
                ' applied.
                Select Case Pravec
                    Case root.Ticket_Type.EdenPravec
                        Select Case Vozrast
                            Case PatnikVozrast.Dete : Bilet = P.Price_Child
                            Case PatnikVozrast.Vozrasen : Bilet = P.Price
                            Case PatnikVozrast.Student : Bilet = P.Price_Student
                            Case PatnikVozrast.Invalid : Bilet = 0
                        End Select
                    Case root.Ticket_Type.Povratna
                        Select Case Vozrast
                            Case PatnikVozrast.Dete : Bilet = P.Returning_Child
                            Case PatnikVozrast.Vozrasen : Bilet = P.Returning
                            Case PatnikVozrast.Student : Bilet = P.Returning_Student
                            Case PatnikVozrast.Invalid : Bilet = 0
                        End Select
                End Select
                ' The station fee is added once, whatever the fare. For example, an adult one-way
                ' ticket on a row with Price 300 and Service 50 sets Bilet to 300 and Stanicna to
                ' 50 and returns 350.
                Stanicna = P.Service
                Return Bilet + P.Service
            End If
        Next

    End Function
    ''' <summary>
    ''' Looks up a ticket by its prim number. get_ticket_info returns the ticket as JSON in an
    ''' output parameter, and that JSON is deserialized into a BusTicket.
    ''' </summary>
    Public Function Find_Ticket(Number As Integer) As BusTicket
        Dim Connection_String As String = String.Format("server='{0}';user id='YOUR_DB_USER';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", Parent_Connection.Server_Address, Parent_Connection.Database)
        Using Connection As New MySqlConnection(Connection_String)
            Connection.Open()
            Using Command As New MySqlCommand("get_ticket_info", Connection)
                Command.CommandType = System.Data.CommandType.StoredProcedure
                Command.Parameters.AddWithValue("prim_number", Number)
                Dim notesPower = New MySqlParameter("notes", MySqlDbType.JSON) With {.Direction = ParameterDirection.Output}
                Command.Parameters.Add(notesPower)
                Try
                    Command.ExecuteNonQuery()
                    ' Quoted "NULL" strings are turned into JSON null before deserializing, so
                    ' {"Note":"NULL"} becomes {"Note":null}, and that field ends up Nothing or its
                    ' type's default instead of the text NULL.
                    Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BusTicket)(notesPower.Value.ToString.Replace("""NULL""", "null"))
                Catch ex As Exception

                End Try
            End Using
        End Using
        ' Reached when executing or deserializing fails, because the Catch swallows the exception.
        ' A failure in Open still throws.
        Return Nothing
    End Function
    ''' <summary>
    ''' Escapes a value before it is spliced between single quotes in SQL text, treating Nothing as
    ''' an empty string.
    ''' </summary>
    Private Shared Function Esc(Value As String) As String
        Return MySqlHelper.EscapeString(If(Value, ""))
    End Function
    Public Sub Register_Biletar(ByVal tip As String)
        ' Inserts a user of the given type whose passw column the database fills by applying sha2
        ' with 256 bits to a constant.
        RunQuery("insert into users set type = '" & Esc(tip) & "', passw = sha2(1234, 256)", "", "")
    End Sub
    Public Sub Delete_Biletar(ByVal ID As Integer)
        ' Zero and negative IDs are ignored without touching the database.
        If ID > 0 Then RunQuery("delete from users where id = " & ID, "", "")
    End Sub
    ''' <summary>
    ''' Inserts a driver into the users table named with Prefix. A blank or whitespace-only Username
    ''' or Password is stored as SQL NULL. A given password is hashed by the database's sha2 with
    ''' 256 bits, not in .NET.
    ''' </summary>
    Public Sub Register_Sofer(U As Sofer)
        RunQuery("insert into " & Prefix & "users set type = 'driver', name = '" & Esc(U.Name) & "', surname = '" & Esc(U.Surname) &
                 "', pid = '" & Esc(U.PID) & "', address = '" & Esc(U.Address) & "', city = '" & Esc(U.City) &
                 "', phone = '" & Esc(U.Phone) & "', email = '" & Esc(U.Email) & "', user = " & If(U.Username.Trim <> "", "'" & Esc(U.Username) & "'", "NULL") &
                 ", passw = " & If(U.Password.Trim <> "", "sha2('" & Esc(U.Password) & "', 256)", "NULL"), "", "")
    End Sub
    Public Function Register_Prevoznik(Name As String, City As String, Email As String, Phone As String) As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Any exception from RunQuery becomes False. True means the statement ran, not that a row was
    ''' actually removed.
    ''' </summary>
    Public Function DeleteClient(cL As Client) As Boolean
        Try
            RunQuery("delete from clients where id = " & cL.ID, "", "")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function Get_Tickets_In_Range(Act_Date As Date, Days As Short) As List(Of BusTicket)

    End Function
End Class
