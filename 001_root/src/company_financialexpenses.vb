' Reads expense rows from financial_expenses for a date range into a DataTable and a list of
' expense objects, and inserts or deletes rows through the shared Company connection. The range is
' kept in fields, so inserts and deletes reload the list using the range from the last Read call
' or date-filtered Read_Clean call. The load is cached behind a flag that only the Reload argument
' bypasses.
Imports MySql.Data.MySqlClient

Public Class Financial_Expenses
    Private XX As Company
    Private FromDate, ToDate As Date
    Private Loaded As Boolean
    Public Property List As New List(Of Financial_Expense) 'these are all the items
    Public Property _DataTable As DataTable 'these are all the items in a datagrid
    Public Sub New(Company As Company)
        Me.XX = Company
    End Sub
    Function Read_Clean() As DataTable
        Return XX.GetRecords("select * from financial_expenses")
    End Function
    ''' <summary>
    ''' Adds one day to the end date so the whole last day is covered: 1 March to 31 March queries
    ''' systime between 1 March and 1 April. The extended end date is stored, so later reloads reuse
    ''' it as it is.
    ''' </summary>
    Function Read_Clean(_FromDate As Date, _ToDate As Date, Grouped As GroupedExpenses) As DataTable
        'read what is in the database
        _ToDate = _ToDate.AddDays(1)
        Me.FromDate = _FromDate
        Me.ToDate = _ToDate
        Dim FilterByGroup = ""
        ' Any other Grouped value adds no group condition. Rows with a null group_id match neither
        ' the > 0 test nor the = 0 test.
        Select Case Grouped
            Case GroupedExpenses.WithGroup
                FilterByGroup = " and group_id > 0"
            Case GroupedExpenses.WithoutGroup
                FilterByGroup = " and group_id = 0"
        End Select
        Dim qu2 = " where systime between '" & TimeToSql(Me.FromDate) & "' and '" & TimeToSql(Me.ToDate) & "'" & FilterByGroup
        Me._DataTable = XX.GetRecords("select * from financial_expenses" & qu2)
        ' Adds an empty group_dsp column for the caller to fill. This replaces _DataTable but
        ' leaves List and Loaded untouched.
        _DataTable.Columns.Add("group_dsp", GetType(String))
        Return Me._DataTable
    End Function
    Sub Read(Reload As Boolean, _FromDate As Date, _ToDate As Date)
        'read what is in the database
        Me.FromDate = _FromDate
        Me.ToDate = _ToDate
        If Not Loaded Or Reload Then
            ' Unlike the date-filtered Read_Clean, the end date is not extended here and is used
            ' exactly as given.
            Dim qu2 = " where systime between '" & TimeToSql(Me.FromDate) & "' and '" & TimeToSql(Me.ToDate) & "'"
            Me._DataTable = XX.GetRecords("select * from financial_expenses" & qu2)
            _List.Clear()
            For Each R As DataRow In _DataTable.Rows
                Dim X As Financial_Expense = New Financial_Expense(XX)
                With X
                    If R("id") IsNot DBNull.Value Then .ID = R("id")
                    If R("waiter_id") IsNot DBNull.Value Then .waiter_id = R("waiter_id")
                    If R("group_id") IsNot DBNull.Value Then .group_id = R("group_id")
                    If R("sub_type") IsNot DBNull.Value Then .Sub_Type = R("sub_type")
                    If R("sub_id") IsNot DBNull.Value Then .SubID = R("sub_id")
                    If R("incoming") IsNot DBNull.Value Then .Incoming = R("incoming")
                    If R("outgoing") IsNot DBNull.Value Then .Outgoing = R("outgoing")
                    If R("have_document") IsNot DBNull.Value Then .Have_Document = R("have_document")
                    If R("note") IsNot DBNull.Value Then .Note = R("note")
                End With
                _List.Add(X)
            Next
            Loaded = True
        End If
    End Sub
    Public Sub AddItem(Item As Financial_Expense)
        _List.Add(Item) 'this adds a new expense to the list of the expenses
    End Sub
    Function ItemsToDatatable() As DataTable 'this function returns the items in a datagrid
        Dim WARsDatatable As New DataTable 'this datatable has the same columns as the financial_expenses table
        WARsDatatable.Columns.Add("id", GetType(Integer))
        WARsDatatable.Columns.Add("waiter_id", GetType(Integer))
        WARsDatatable.Columns.Add("group_id", GetType(Integer))
        WARsDatatable.Columns.Add("sub_type", GetType(Int16))
        WARsDatatable.Columns.Add("sub_id", GetType(Integer))
        WARsDatatable.Columns.Add("incoming", GetType(Decimal))
        WARsDatatable.Columns.Add("outgoing", GetType(Decimal))
        WARsDatatable.Columns.Add("have_document", GetType(Boolean))
        WARsDatatable.Columns.Add("note", GetType(String))
        For Each Item In Me.List
            'fill in the datatable
            WARsDatatable.Rows.Add(Item.ID, Item.waiter_id, Item.group_id, Item.Sub_Type, Item.SubID, Item.Incoming, Item.Outgoing, Item.Have_Document, Item.Note)
        Next
        Return WARsDatatable
    End Function
    Public Sub RegisterItem(waiter_id As Integer, group_id As Integer, Sub_Type As Short, SubID As Integer, Incoming As Decimal, Outgoing As Decimal, Have_Document As Boolean, Note As String)
        ' Decimals use the invariant culture, so 12.5 is written as '12.5' on every locale. The
        ' flag becomes 1 or 0, only the note is escaped, and every value is quoted.
        Dim qu = "insert into financial_expenses (`waiter_id`, `group_id`, `sub_type`, `sub_id`, `incoming`, `outgoing`, `have_document`, `note`) values ('" & waiter_id & "', '" & group_id & "', '" & Sub_Type & "', '" & SubID & "', '" & Incoming.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', '" & Outgoing.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', '" & If(Have_Document, 1, 0) & "', '" & MySqlHelper.EscapeString(If(Note, "")) & "'); "
        XX.RunQuery(Text.RegularExpressions.Regex.Replace(qu, "(?<!\\)'(NULL|null)'", "NULL"), "", "")
        ' Reloads with the stored range, so the new row appears in List only if its systime falls
        ' inside that range.
        Me.Read(True, Me.FromDate, Me.ToDate)
    End Sub
    Public Sub DeleteItem(ID As Integer)
        Dim qu = "delete from financial_expenses where id = " & ID
        XX.RunQuery(qu, "", "")
        Me.Read(True, Me.FromDate, Me.ToDate)
    End Sub
    Public Function Filter(Data As String, Optional SpecificColumn As String = "") As String
        If Not SpecificColumn = "" Then
            Return SpecificColumn & " like '*" & If(Data, "").Replace("'", "''") & "*'"
        Else
            Return "id = " & Data & ""
        End If
    End Function
End Class
''' <summary>
''' Holds one expense row. Its properties mirror the table columns and keep their defaults when a
''' column is null.
''' </summary>
Public Class Financial_Expense
    Private XX As Company

    Public Sub New(Company As Company)
        Me.XX = Company
    End Sub
    Public Property ID As Integer
    Public Property waiter_id As Integer
    Public Property group_id As Integer
    Public Property Sub_Type As Int16
    Public Property SubID As Integer
    Public Property Incoming As Decimal
    Public Property Outgoing As Decimal
    Public Property Have_Document As Boolean
    Public Property Note As String
End Class
