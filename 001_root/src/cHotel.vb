''' <summary>
''' Keeps a list of Hotel objects loaded from the hotels table and writes rows back through the
''' Company passed to the constructor. Read queries once and caches the result, guarded by Loaded,
''' unless Reload is True. RegisterItem and DeleteItem run their statement and then call Read(True),
''' so List and _DataTable match the table afterwards. ItemsToDatatable and Filter work only on data
''' already in memory.
''' </summary>
Public Class Hotels
    Private XX As Company
    Private Loaded As Boolean

    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Property List As New List(Of Hotel)

    Public Property _DataTable As DataTable
    Public Function Read_Clean() As DataTable
        Return XX.GetRecords($"select * from hotels")
    End Function
    Public Sub Read(Reload As Boolean)
        ' With Reload False only the first call queries; later calls keep List as it is, including
        ' items added through AddItem.
        If Loaded = False Or Reload = True Then
            Dim _Where As String = ""


            _DataTable = XX.GetRecords($"select * from hotels{_Where}")


            _List.Clear()
            For Each DRow As DataRow In _DataTable.Rows
                Dim TMP_Hotel As New Hotel(XX)
                With TMP_Hotel
                    ' A NULL column leaves the property at its default, such as 0 or Nothing.
                    If DRow("id") IsNot DBNull.Value Then .ID = DRow("id")
                    If DRow("name") IsNot DBNull.Value Then .Name = DRow("name")
                    If DRow("address") IsNot DBNull.Value Then .Address = DRow("address")
                    If DRow("number") IsNot DBNull.Value Then .Number = DRow("number")
                    If DRow("city") IsNot DBNull.Value Then .City = DRow("city")
                End With
                _List.Add(TMP_Hotel)
            Next

            Loaded = True
        End If
    End Sub
    ''' <summary>
    ''' Adds to memory only; the next reload drops the item because nothing is written to the table.
    ''' </summary>
    Public Sub AddItem(Item As Hotel)
        _List.Add(Item)
    End Sub

    Public Function ItemsToDatatable() As DataTable
        Dim TMP As New DataTable
        TMP.Columns.Add("id", GetType(Int32))
        TMP.Columns.Add("name", GetType(String))
        TMP.Columns.Add("address", GetType(String))
        TMP.Columns.Add("number", GetType(String))
        TMP.Columns.Add("city", GetType(String))

        For Each ITM As Hotel In List
            TMP.Rows.Add(ITM.ID, ITM.Name, ITM.Address, ITM.Number, ITM.City)
        Next
        Return TMP
    End Function

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value stays inside one literal: a\b'c becomes
    ''' a\\b''c.
    ''' </summary>
    Private Function SqlText(Value As String) As String
        If Value Is Nothing Then Return Value
        Return Value.Replace("\", "\\").Replace("'", "''")
    End Function

    Private Function SqlValue(Value As String) As String
        ' Only the exact spellings NULL and null become a bare NULL; Nothing passes through
        ' SqlText and ends up as ''.
        If Value = "NULL" OrElse Value = "null" Then Return "NULL"
        Return $"'{SqlText(Value)}'"
    End Function

    Public Sub RegisterItem(Name As String, Address As String, Number As String, City As String)
        Dim Query As String = $"insert into hotels (`name`, `address`, `number`, `city`) values ({SqlValue(Name)}, {SqlValue(Address)}, {SqlValue(Number)}, {SqlValue(City)}); "

        XX.RunQuery(Query, "", "")
        Read(True)
    End Sub

    Public Sub DeleteItem(ID As Integer)
        XX.RunQuery($"delete from hotels where id = {ID}", "", "")
        Read(True)
    End Sub

    Public Function Filter(Data As String, Optional SpecificColumn As String = "") As String
        If Not SpecificColumn = "" Then
            Return SpecificColumn & " like '*" & If(Data, "").Replace("'", "''") & "*'"
        Else
            ' Non-numeric text matches names only, while 42 gives name like '*42*' or id = 42,
            ' with * as the row-filter wildcard.
            If Not Integer.TryParse(Data, Nothing) Then Return "name like '*" & If(Data, "").Replace("'", "''") & "*'"
            Return "name like '*" & Data & "*' or id = " & Data & ""
        End If
    End Function
End Class
Public Class Hotel
    Private XX As Company
    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Property ID As Integer
    Public Property Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
End Class
