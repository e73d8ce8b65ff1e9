' Models the bus tickets of one AvtoNalog and exports or edits them against a tickets table chosen
' by month. BusTickets keeps the tickets in a list. Its Datatable method sorts that list by seat
' with BusTicketComparer, then flattens each ticket into a row, resolving station names through
' the transporter's station list. The table name comes from the AvtoNalog's date, and
' BusTicket.Update builds it the same way, so both address the same monthly table. BusTicket
' stores the raw fields and adds read-only properties that turn coded values into display text.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class BusTickets

    ''' <summary>
    ''' This list is public and has no guard; the indexer and Datatable both work on it directly,
    ''' and Datatable reorders it in place.
    ''' </summary>
    Public List As New List(Of BusTicket)

    ''' <summary>
    ''' Datatable uses NL's Date to pick the monthly table name.
    ''' </summary>
    Friend NL As AvtoNalog
    Friend RL As RelationX

    Public Sub New(Relation As RelationX, Nalog As AvtoNalog)
        NL = Nalog
        RL = Relation
    End Sub

    ''' <summary>
    ''' The indexer passes straight through to List, so an index outside 0 to Count-1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(Index As Integer) As BusTicket
        Get
            Return List(Index)
        End Get
        Set(value As BusTicket)
            List(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' The catch block is empty and the function then falls off its end, so any exception makes it
    ''' return Nothing instead of a table.
    ''' </summary>
    Public Function Datatable(XX As Transporter) As DataTable
        Try
            ' Sorting here changes the shared List, so callers see the tickets in seat order
            ' afterwards.
            Me.List.Sort(New BusTicketComparer)
            ' The name follows tickets_yy_MM; for example, month 3 of a year ending in 24 gives
            ' tickets_24_03.
            Dim DT As New DataTable With {.TableName = "tickets_" & NL.Date.ToString("yy") & "_" & NL.Date.Month.ToString("00")}
            With DT
                .Columns.Add("id", GetType(Integer))
                .Columns.Add("number", GetType(Integer))
                .Columns.Add("gender", GetType(Integer))
                .Columns.Add("seat", GetType(Integer))
                .Columns.Add("type", GetType(Short))
                .Columns.Add("from_id", GetType(Integer))
                .Columns.Add("from_place_name", GetType(String))
                .Columns.Add("to_id", GetType(Integer))
                .Columns.Add("to_place_name", GetType(String))
                .Columns.Add("price", GetType(Decimal))
                .Columns.Add("passenger_name", GetType(String))
                .Columns.Add("passenger_passport", GetType(String))
                For Each ST In List
                    ' Station lookups are linear searches by ID. A missing or unknown ID leaves
                    ' the place name empty rather than failing.
                    Dim Station As StationX = XX.Stations.List.Find(Function(x) x.ID = ST.From_ID)
                    Dim SFROM As String = If(Station Is Nothing, "", Station.Name)
                    Dim Stationt As StationX = XX.Stations.List.Find(Function(x) x.ID = ST.To_ID)
                    Dim STTo As String = If(Stationt Is Nothing, "", Stationt.Name)
                    ' Price is the sum of Stanicna and Cena; the gender column is written as
                    ' DBNull when no gender is set.
                    .Rows.Add(ST.ID, ST.Number, If(ST.Gender.HasValue, CObj(ST.Gender.Value), DBNull.Value), ST.Seat_Number, ST.Ticket_Type, ST.From_ID, SFROM, ST.To_ID, STTo, ST.Stanicna + ST.Cena, ST.Passenger_Name, ST.Passenger_Passport)
                Next
            End With
            Return DT
        Catch ex As Exception
        End Try
    End Function

End Class

Public Class BusTicket

    Public XX As Company

    Public Property ID As Integer
    Property Number As Integer?
    Property Direction As Short?
    Public ReadOnly Property Direction_Name As String
        Get
            ' Direction is nullable, so Nothing or any value other than 1 or 2 gives the backslash
            ' placeholder.
            If Direction = 1 Then Return "одење"
            If Direction = 2 Then Return "враќање"
            Return "\"
        End Get
    End Property
    Property Seat_Number As Short
    Property Relation_ID As Integer?
    Property Relation_DSP As String
    Property Nalog_ID As Integer?
    Property From_ID As Integer?
    Property From_Station As StationX
    Public ReadOnly Property From_Name As String
        Get
            If From_Station IsNot Nothing Then Return From_Station.Name
            Return ""
        End Get
    End Property
    Property To_ID As Integer?
    Property To_Station As StationX
    Public ReadOnly Property To_Name As String
        Get
            If To_Station IsNot Nothing Then Return To_Station.Name
            Return ""
        End Get
    End Property
    ' Price
    Property Stanicna As Decimal?
    Property Service As Decimal?
    Property Cena As Decimal?
    Property Tax As Decimal?
    ' Passenger
    Property Passenger_Name As String
    Property Passenger_Passport As String
    Property Gender As Short?
    Public ReadOnly Property GenderX As GenderType
        Get
            ' When Gender is Nothing, each comparison yields Nothing, which If treats as false, so
            ' the result is None; codes outside the enum also map to None.
            If Gender = GenderType.None Then Return GenderType.None
            If Gender = GenderType.Male Then Return GenderType.Male
            If Gender = GenderType.Female Then Return GenderType.Female
            If Gender = GenderType.Kid Then Return GenderType.Kid
            Return GenderType.None
        End Get
    End Property
    ''' <summary>
    ''' This differs from Gender_Name only for None, which shows an empty string here. GenderX
    ''' returns only the four listed members, so every case is covered.
    ''' </summary>
    Public ReadOnly Property Gender_Title As String
        Get
            Select Case GenderX
                Case GenderType.None : Return ""
                Case GenderType.Male : Return "машко"
                Case GenderType.Female : Return "женско"
                Case GenderType.Kid : Return "дете"
            End Select
        End Get
    End Property
    Property Age As Short?
    Public ReadOnly Property Age_Name As String
        Get
            If Age = PatnikVozrast.Vozrasen Then Return "возрасен"
            If Age = PatnikVozrast.Dete Then Return "дете"
            If Age = PatnikVozrast.Student Then Return "студент"
            If Age = PatnikVozrast.Invalid Then Return "инвалид"
            Return "\"
        End Get
    End Property
    Property Ticket_Type As Ticket_Type
    Public ReadOnly Property Ticket_Type_Name As String
        Get
            ' Any Ticket_Type value outside the three known members shows the backslash
            ' placeholder.
            Select Case Ticket_Type
                Case root.Ticket_Type.EdenPravec : Return "Еднонасочен"
                Case root.Ticket_Type.Povratna : Return "Повратен"
                Case root.Ticket_Type.Rezervacija : Return "Резервација"
                Case Else : Return "\"
            End Select
        End Get
    End Property
    Property [Date] As Date
    Property Source_Table As String
    Property Prim_Number As Short?
    Property Prim_Table As String
    ' User
    Public ReadOnly Property User As Staff_Unit
        Get
        End Get
    End Property
    Property User_ID As Integer?
    Public ReadOnly Property User_Name As String
        Get
            If Me.User IsNot Nothing Then
                Return Me.User.Display_Name
            End If
            Return ""
        End Get
    End Property
    Property Agency_ID As Integer?
    <JsonConverter(GetType(BooleanConverter))> Property Deleted As Boolean?
    Property Deleted_By_ID As Integer?
    Public ReadOnly Property Deleted_By As Staff_Unit
        Get
        End Get
    End Property
    Public ReadOnly Property Deleted_By_Name As String
        Get
            If Deleted_By IsNot Nothing Then Return Deleted_By.Display_Name
            Return ""
        End Get
    End Property
    Property Deleted_Time As Date?
    Property Deleted_From_PC As String
    Property Note As String
    Public ReadOnly Property Gender_Name As String
        Get
            Select Case GenderX
                Case GenderType.Male : Return "машко"
                Case GenderType.Female : Return "женско"
                Case GenderType.Kid : Return "дете"
                Case GenderType.None : Return "недефиниран"
                Case Else : Return "\"
            End Select
        End Get
    End Property
    Property PC_Name As String
    Property Currency As Integer?
    Property Currency_Name As String
    Property Rate As Decimal?
    Public ReadOnly Property Amount As Decimal
        Get
            ' A missing Rate counts as 1. For example, Stanicna 50, Cena 200 and Rate 1.5 give (50
            ' + 200) × 1.5 = 375.
            Dim Rate As Decimal = 1
            If Me.Rate IsNot Nothing Then
                Rate = Me.Rate
            End If
            ' Any exception from the sum, conversion or multiplication, such as when Stanicna or
            ' Cena has no value, yields 0 instead of propagating.
            Try
                Return CDec(Stanicna + Cena) * Rate
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    Property Start_Station_Index As Integer?
    Property End_Station_Index As Integer?
    Property Systime As Date?
    Property Ident As String 'Ова  го допецува за билетии што не се печатат локално. Ова значи не се печати на локација

    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Sub ChangeSeat(Seat As Short)
    End Sub

    ''' <summary>
    ''' Writes the database row first, then copies the values into this object, using the same table
    ''' naming as Datatable. Name and Passport go through MySqlHelper.EscapeString, and Nothing
    ''' becomes an empty string in the SQL, while the properties keep Nothing.
    ''' </summary>
    Public Sub Update(XX As Transporter, N As AvtoNalog, Name As String, Passport As String, Gender As GenderType)
        XX.RunQuery("update tickets_" & N.Date.ToString("yy") & "_" & N.Date.Month.ToString("00") & " set passenger_name = '" & MySqlHelper.EscapeString(If(Name, "")) & "', passenger_passport = '" & MySqlHelper.EscapeString(If(Passport, "")) & "', gender = '" & Gender & "' where id = " & ID & ";", "", "")
        Passenger_Name = Name
        Passenger_Passport = Passport
        ' Me is needed because the Gender parameter shadows the property.
        Me.Gender = Gender
    End Sub

End Class
Public Class BusTicketComparer
    Implements IComparer(Of BusTicket)

    Public Function Compare(x As BusTicket, y As BusTicket) As Integer Implements IComparer(Of BusTicket).Compare
        ' Orders tickets by ascending seat number, and equal seats compare as 0. List.Sort is not
        ' stable, so tickets sharing a seat end up in unspecified relative order.
        Return x.Seat_Number.CompareTo(y.Seat_Number)
    End Function
End Class
