' Loads the financial_expense_groups table into a raw DataTable and a list of group objects. It
' also writes inserts, deletes, renames and sub-type changes straight to the database through the
' shared Company connection. The load is cached behind a flag, and each insert or delete through
' the collection forces a reload so the list matches the database again. Edits made through a
' single group object do not refresh the collection, so callers must call Read(True) to see them.
Imports MySql.Data.MySqlClient

Public Class Financial_Expense_Groups
    Dim XX As Company
    Dim Loaded As Boolean
    Public Property List As New List(Of Financial_Expense_Group) 'these are all the items
    Public Property _DataTable As DataTable 'these are all the items in a datagrid
    Public Sub New(Company As Company)
        Me.XX = Company
    End Sub

    ''' <summary>
    ''' Returns a fresh table with an extra sub_type_dsp column. Sub_type 1 and 2 get fixed labels,
    ''' and other values leave the column empty. A null sub_type cannot pass the CInt conversion, so
    ''' every row needs one.
    ''' </summary>
    Function Read_Clean() As DataTable
        Dim dt = XX.GetRecords("select * from financial_expense_groups")
        dt.Columns.Add("sub_type_dsp")
        For Each R As DataRow In dt.Rows
            Select Case CInt(R("sub_type"))
                Case 1
                    R("sub_type_dsp") = "Вработени"
                Case 2
                    R("sub_type_dsp") = "Клиенти"
            End Select
        Next

        Return dt
    End Function
    Sub Read(Reload As Boolean)
        'read what is in the database
        If Not Loaded Or Reload Then
            Dim qu2 = ""
            Me._DataTable = XX.GetRecords("select * from financial_expense_groups" & qu2)
            _List.Clear()
            For Each R As DataRow In _DataTable.Rows
                Dim X As Financial_Expense_Group = New Financial_Expense_Group(XX)
                With X
                    If R("id") IsNot DBNull.Value Then .ID = R("id")
                    If R("name") IsNot DBNull.Value Then .Name = R("name")
                    If R("sub_type") IsNot DBNull.Value Then .Sub_Type = R("sub_type")
                End With
                _List.Add(X)
            Next
            Loaded = True
        End If
    End Sub
    Public Sub AddItem(Item As Financial_Expense_Group)
        _List.Add(Item) 'this adds a new expense group to the list of the groups
    End Sub
    ''' <summary>
    ''' Built from List rather than _DataTable, so it also shows groups that were added only in
    ''' memory through AddItem.
    ''' </summary>
    Function ItemsToDatatable() As DataTable 'this function returns the items in a datagrid
        Dim ItemsDatatable As New DataTable 'this datatable has the same columns as the financial_expense_groups table
        ItemsDatatable.Columns.Add("id", GetType(Integer))
        ItemsDatatable.Columns.Add("name", GetType(String))
        ItemsDatatable.Columns.Add("sub_type", GetType(Integer))
        For Each Item In Me.List
            'fill in the datatable
            ItemsDatatable.Rows.Add(Item.ID, Item.Name, Item.Sub_Type)
        Next
        Return ItemsDatatable
    End Function
    Public Sub RegisterItem(Name As String, Sub_Type As Integer)
        ' The regex turns a quoted 'NULL' or 'null' with no backslash before it into a bare NULL.
        ' So a name of null is stored as SQL NULL: values ('null', '2') becomes values (NULL,
        ' '2').
        Dim qu = "insert into financial_expense_groups (`name`, `sub_type`) values ('" & MySqlHelper.EscapeString(If(Name, "")) & "', '" & Sub_Type & "'); "
        XX.RunQuery(Text.RegularExpressions.Regex.Replace(qu, "(?<!\\)'(NULL|null)'", "NULL"), "", "")
        Me.Read(True)
    End Sub
    Public Sub DeleteItem(ID As Integer)
        Dim qu = "delete from financial_expense_groups where id = " & ID
        XX.RunQuery(qu, "", "")
        Me.Read(True)
    End Sub
    ''' <summary>
    ''' Builds a DataColumn-style filter expression. With a column, Filter("O'Neil", "name") gives
    ''' name like '*O''Neil*'. Without one, Data is used as an id, as in "id = 5".
    ''' </summary>
    Public Function Filter(Data As String, Optional SpecificColumn As String = "") As String
        If Not SpecificColumn = "" Then
            Return SpecificColumn & " like '*" & If(Data, "").Replace("'", "''") & "*'"
        Else
            Return "id = " & Data & ""
        End If
    End Function
End Class
Public Class Financial_Expense_Group
    Private XX As Company
    Public Property ID As Integer
    Public Property Name As String
    Public Property Sub_Type As Integer
    Public Sub New(Company As Company)
        Me.XX = Company
    End Sub
    ''' <summary>
    ''' Writes only to the database, so Name on this object and the parent collection's list keep
    ''' the old value until the next reload.
    ''' </summary>
    Sub ChangeName(NewName As String)
        XX.RunQuery("update financial_expense_groups set name = '" & MySqlHelper.EscapeString(If(NewName, "")) & "' where id = " & Me.ID, "", "")
    End Sub
    Sub ChangeSubType(NewGroup As Financial_Expense_Group_Type)
        ' The enum is concatenated into the SQL as its numeric value.
        XX.RunQuery("update financial_expense_groups set sub_type = " & NewGroup & " where id = " & Me.ID, "", "")
    End Sub
End Class
