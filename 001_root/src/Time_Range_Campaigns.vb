' Keeps a cached list of time-range campaigns read from the campaign_time_range table. Read fills
' List once and refills it only when asked to reload. RegisterItem and DeleteItem change the
' database and then force that reload so List matches it. ItemsToDatatable and Filter support
' table-based views of the list.
Imports MySql.Data.MySqlClient

Public Class Time_Range_Campaigns
    Dim XX As Company
    Private Loaded As Boolean
    Public Property List As New List(Of Time_Range_Campaign)
    Public Sub New(Company As Company)
        XX = Company
    End Sub
    Public Property _DataTable As DataTable
    ''' <summary>
    ''' Fetches a fresh table without touching List, _DataTable or Loaded.
    ''' </summary>
    Public Function Read_Clean() As DataTable
        Return XX.GetRecords("select * from campaign_time_range")
    End Function
    ''' <summary>
    ''' Once Loaded is set, Read(False) does nothing. NULL columns map to the property's default: a
    ''' NULL id gives 0, a NULL name gives Nothing and a NULL end_date gives Date.MinValue.
    ''' </summary>
    Public Sub Read(Reload As Boolean)
        If Not Loaded Or Reload Then
            Dim _Filter As String = ""
            _DataTable = XX.GetRecords("select * from campaign_time_range" & _Filter)
            _List.Clear()
            For Each dr As DataRow In _DataTable.Rows
                Dim G As Time_Range_Campaign = New Time_Range_Campaign(XX) With {
                        .ID = If(dr("id") IsNot DBNull.Value, dr("id"), Nothing),
                        .Name = If(dr("name") IsNot DBNull.Value, dr("name"), Nothing),
                        .Start_Date = If(dr("start_date") IsNot DBNull.Value, dr("start_date"), Nothing),
                        .End_Date = If(dr("end_date") IsNot DBNull.Value, dr("end_date"), Nothing)
                    }
                _List.Add(G)
            Next
            Loaded = True
        End If
    End Sub
    Public Sub AddItem(Item As Time_Range_Campaign)
        _List.Add(Item)
    End Sub
    ''' <summary>
    ''' Column names mirror the database table. Items added with AddItem appear here even though
    ''' AddItem writes nothing to the database.
    ''' </summary>
    Public Function ItemsToDatatable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("name", GetType(String))
        dt.Columns.Add("start_date", GetType(Date))
        dt.Columns.Add("end_date", GetType(Date))

        For Each L As Time_Range_Campaign In List
            dt.Rows.Add(L.ID, L.Name, L.Start_Date, L.End_Date)
        Next

        Return dt
    End Function

    Public Sub RegisterItem(Name As String, Start_Date As Date, End_Date As Date)
        Dim SQLComm As String = "insert into campaign_time_range (`name`, `start_date`, `end_date`) values (" _
            & "'" & MySqlHelper.EscapeString(If(Name, "")) & "', " _
            & "'" & TimeToSql(Start_Date) & "', " _
            & "'" & TimeToSql(End_Date) & "'); "
        ' Any quoted NULL text in the statement becomes a bare SQL NULL, so when TimeToSql yields
        ' NULL that date column is stored as NULL.
        SQLComm = SQLComm.Replace("'NULL'", "NULL").Replace("'null'", "NULL")
        XX.RunQuery(SQLComm, "", "")
        Read(True)
    End Sub
    Public Sub DeleteItem(ID As Integer)
        Dim SQLComm As String = "delete from campaign_time_range where id = " & ID
        XX.RunQuery(SQLComm, "", "")
        Read(True)
    End Sub

    ''' <summary>
    ''' Builds an expression with * wildcards and doubled quotes, as DataView row filters expect.
    ''' For example, Filter("12") gives name like '*12*' or id = 12, and Filter(Nothing) gives name
    ''' like '**'.
    ''' </summary>
    Public Function Filter(Data As String, Optional SpecificColumn As String = "") As String
        If SpecificColumn <> "" Then
            Return SpecificColumn & " like '*" & If(Data, "").Replace("'", "''") & "*'"
        Else
            ' Data sits unquoted after "id =", so the id comparison is added only for numeric text.
            Dim NumericData As Integer
            If Integer.TryParse(Data, NumericData) Then
                Return "name like '*" & Data & "*' or " _
                    & "id = " & Data & "" _
                    & ""
            End If
            Return "name like '*" & If(Data, "").Replace("'", "''") & "*'"
        End If
    End Function
End Class

Public Class Time_Range_Campaign
    Dim XX As Company
    Public Sub New(Company As Company)
        XX = Company
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Start_Date As Date
    Public Property End_Date As Date
End Class
