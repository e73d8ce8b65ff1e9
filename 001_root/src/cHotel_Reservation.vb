''' <summary>
''' Loads the hotel reservations that overlap a date range fixed at construction and writes
''' reservation rows back through the Company passed in. Read builds its where clause from FromDate
''' and ToDate on every query, caches the result under Loaded, and maps each row onto a
''' Hotel_Reservation. RegisterItem and DeleteItem run their statement and then call Read(True) so
''' List matches the table. Read_Clean ignores the range and returns every row.
''' </summary>
Public Class Hotel_Reservations
    Private XX As Company
    Private FromDate As Date
    Private ToDate As Date
    Private Loaded As Boolean

    Public Sub New(Company As Company, _FromDate As Date, _ToDate As Date)
        XX = Company
        FromDate = _FromDate
        ToDate = _ToDate
    End Sub

    Public Property List As New List(Of Hotel_Reservation)

    Public Property _DataTable As DataTable
    Public Function Read_Clean() As DataTable
        Return XX.GetRecords($"select * from hotel_reservations")
    End Function
    Public Sub Read(Reload As Boolean)
        ' With Reload False only the first call queries; the range cannot change later because
        ' only the constructor sets it.
        If Loaded = False Or Reload = True Then
            Dim _Where As String
            ' AND binds tighter than OR, giving three cases: start in [FromDate, ToDate), end in
            ' that range, or a stay covering all of it. With 1 to 10 June, 28 May to 3 June
            ' matches the second case and 25 May to 15 June the third.
            _Where = $" where start_date >= '{DateToSql(FromDate)}' and start_date < '{DateToSql(ToDate)}' or end_date >= '{DateToSql(FromDate)}' and end_date < '{DateToSql(ToDate)}' or start_date <= '{DateToSql(FromDate)}' and end_date >= '{DateToSql(ToDate)}'"

            _DataTable = XX.GetRecords($"select * from hotel_reservations{_Where}")


            _List.Clear()
            For Each DRow As DataRow In _DataTable.Rows
                Dim TMP_Hotel_Reservation As New Hotel_Reservation(XX)
                With TMP_Hotel_Reservation
                    If DRow("id") IsNot DBNull.Value Then .ID = DRow("id")
                    If DRow("passengerID") IsNot DBNull.Value Then .PassengerID = DRow("passengerID")
                    If DRow("roomID") IsNot DBNull.Value Then .RoomID = DRow("roomID")
                    ' NULL columns leave defaults, so a missing date stays at Date's minimum
                    ' value.
                    If DRow("start_date") IsNot DBNull.Value Then .Start_Date = DRow("start_date")
                    If DRow("end_date") IsNot DBNull.Value Then .End_Date = DRow("end_date")
                    If DRow("persons") IsNot DBNull.Value Then .Persons = DRow("persons")
                    If DRow("cost") IsNot DBNull.Value Then .Cost = DRow("cost")
                    If DRow("sale_point") IsNot DBNull.Value Then .Sale_Point = DRow("sale_point")
                End With
                _List.Add(TMP_Hotel_Reservation)
            Next

            Loaded = True
        End If
    End Sub
    Public Sub AddItem(Item As Hotel_Reservation)
        _List.Add(Item)
    End Sub

    ''' <summary>
    ''' Builds a typed table from List, so it also shows items added through AddItem that the table
    ''' lacks.
    ''' </summary>
    Public Function ItemsToDatatable() As DataTable
        Dim TMP As New DataTable
        TMP.Columns.Add("id", GetType(Int32))
        TMP.Columns.Add("passengerID", GetType(Int32))
        TMP.Columns.Add("roomID", GetType(Int32))
        TMP.Columns.Add("start_date", GetType(Date))
        TMP.Columns.Add("end_date", GetType(Date))
        TMP.Columns.Add("persons", GetType(Int16))
        TMP.Columns.Add("cost", GetType(Int32))
        TMP.Columns.Add("sale_point", GetType(Int32))

        For Each ITM As Hotel_Reservation In List
            TMP.Rows.Add(ITM.ID, ITM.PassengerID, ITM.RoomID, ITM.Start_Date, ITM.End_Date, ITM.Persons, ITM.Cost, ITM.Sale_Point)
        Next
        Return TMP
    End Function

    Public Sub RegisterItem(PassengerID As Int32, RoomID As Int32, Start_Date As Date, End_Date As Date, Persons As Int16, Cost As Int32, Sale_Point As Int32)
        ' A date with year 1900 or earlier, such as an unset Date, is written as NULL; the numeric
        ' arguments are written as quoted literals.
        Dim Query As String = $"insert into hotel_reservations (`passengerID`, `roomID`, `start_date`, `end_date`, `persons`, `cost`, `sale_point`) values ('{PassengerID}', '{RoomID}', {If(Start_Date.Year > 1900, $"'{DateToSql(Start_Date)}'", "NULL")}, {If(End_Date.Year > 1900, $"'{DateToSql(End_Date)}'", "NULL")}, '{Persons}', '{Cost}', '{Sale_Point}'); "

        ' Turns any quoted NULL or null into a bare NULL before the statement runs.
        XX.RunQuery(Query.Replace("'NULL'", "NULL").Replace("'null'", "NULL"), "", "")
        Read(True)
    End Sub

    Public Sub DeleteItem(ID As Integer)
        XX.RunQuery($"delete from hotel_reservations where id = {ID}", "", "")
        Read(True)
    End Sub

End Class
Public Class Hotel_Reservation
    Private XX As Company
    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Property ID As Integer
    Public Property PassengerID As Int32
    Public Property RoomID As Int32
    Public Property Start_Date As Date
    Public Property End_Date As Date
    Public Property Persons As Int16
    Public Property Cost As Int32
    Public Property Sale_Point As Int32
End Class
