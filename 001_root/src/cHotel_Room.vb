''' <summary>
''' Loads every row of hotel_rooms into a list of Hotel_Room objects and writes room rows back
''' through the Company passed to the constructor. Read queries once and caches under Loaded unless
''' Reload is True. RegisterItem and DeleteItem call Read(True) after their statement so List
''' reflects the change. ItemsToDatatable rebuilds a typed table from List, including unsaved items
''' from AddItem.
''' </summary>
Public Class Hotel_Rooms
    Private XX As Company
    Private Loaded As Boolean

    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Property List As New List(Of Hotel_Room)

    Public Property _DataTable As DataTable
    Public Function Read_Clean() As DataTable
        Return XX.GetRecords($"select * from hotel_rooms")
    End Function
    Public Sub Read(Reload As Boolean)
        If Loaded = False Or Reload = True Then
            Dim _Where As String = ""


            _DataTable = XX.GetRecords($"select * from hotel_rooms{_Where}")


            _List.Clear()
            For Each DRow As DataRow In _DataTable.Rows
                Dim TMP_Hotel_Room As New Hotel_Room(XX)
                With TMP_Hotel_Room
                    If DRow("id") IsNot DBNull.Value Then .ID = DRow("id")
                    If DRow("hotelID") IsNot DBNull.Value Then .HotelID = DRow("hotelID")
                    If DRow("number") IsNot DBNull.Value Then .Number = DRow("number")
                    If DRow("persons") IsNot DBNull.Value Then .Persons = DRow("persons")
                    If DRow("cost") IsNot DBNull.Value Then .Cost = DRow("cost")
                    ' A NULL note leaves Note as Nothing, and NULL numeric columns leave 0.
                    If DRow("note") IsNot DBNull.Value Then .Note = DRow("note")
                End With
                _List.Add(TMP_Hotel_Room)
            Next

            Loaded = True
        End If
    End Sub
    Public Sub AddItem(Item As Hotel_Room)
        _List.Add(Item)
    End Sub

    Public Function ItemsToDatatable() As DataTable
        Dim TMP As New DataTable
        TMP.Columns.Add("id", GetType(Int32))
        TMP.Columns.Add("hotelID", GetType(Int32))
        TMP.Columns.Add("number", GetType(Int32))
        TMP.Columns.Add("persons", GetType(Int16))
        TMP.Columns.Add("cost", GetType(Int32))
        TMP.Columns.Add("note", GetType(String))

        For Each ITM As Hotel_Room In List
            TMP.Rows.Add(ITM.ID, ITM.HotelID, ITM.Number, ITM.Persons, ITM.Cost, ITM.Note)
        Next
        Return TMP
    End Function

    ''' <summary>
    ''' Doubles backslashes and then single quotes; Nothing passes through and is later interpolated
    ''' as an empty literal ''.
    ''' </summary>
    Private Function SqlText(Value As String) As String
        If Value Is Nothing Then Return Value
        Return Value.Replace("\", "\\").Replace("'", "''")
    End Function

    Public Sub RegisterItem(HotelID As Int32, Number As Int32, Persons As Int16, Cost As Int32, Note As String)
        ' Only Note is escaped; the numeric arguments are written as quoted literals.
        Dim Query As String = $"insert into hotel_rooms (`hotelID`, `number`, `persons`, `cost`, `note`) values ('{HotelID}', '{Number}', '{Persons}', '{Cost}', '{SqlText(Note)}'); "

        ' Replaces a quoted NULL or null with a bare NULL, so a note of NULL is stored as SQL
        ' NULL. The lookarounds skip it when another quote is adjacent: a note of 'NULL' with its
        ' quotes is escaped to '''NULL''' and stays text.
        XX.RunQuery(Text.RegularExpressions.Regex.Replace(Query, "(?<!')'(NULL|null)'(?!')", "NULL"), "", "")
        Read(True)
    End Sub

    Public Sub DeleteItem(ID As Integer)
        XX.RunQuery($"delete from hotel_rooms where id = {ID}", "", "")
        Read(True)
    End Sub

End Class
Public Class Hotel_Room
    Private XX As Company
    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Property ID As Integer
    Public Property HotelID As Int32
    Public Property Number As Int32
    Public Property Persons As Int16
    Public Property Cost As Int32
    Public Property Note As String
End Class
