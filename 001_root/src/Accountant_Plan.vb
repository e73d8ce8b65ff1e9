''' <summary>
''' Keeps one company's account plan items in memory, loaded from account_x_plan records as JSON and
''' sorted by number. Read fills the list once or on demand, and the filtered List property searches
''' it. RegisterItem writes a row through the company's query runner and then forces a reload.
''' </summary>
Public Class Accountant_Plan
    Dim XX As Company
    Dim pref = ""
    Sub New(Company As Company)
        XX = Company
        ' The prefix is used only by RegisterItem's insert statement, and one source type clears
        ' it.
        pref = XX.Prefix
        Select Case XX.SourceType
            Case DataSourceType.x1_can_be_any
                pref = ""
        End Select
    End Sub
    Public Property List As List(Of Accountent_Plan_Item)
    ''' <summary>
    ''' Matches the filter as a substring of either number or name, ignoring case, so an empty
    ''' filter returns every item; Read must have filled List first.
    ''' </summary>
    Public ReadOnly Property List(Filter As String) As List(Of Accountent_Plan_Item)
        Get
            Dim FilterL = Filter.ToLower
            Dim answ As New List(Of Accountent_Plan_Item)
            For Each Accountx In _List
                Dim accL = Accountx.Number.ToLower
                Dim nameL = Accountx.Name.ToLower

                If accL.Contains(FilterL) Or nameL.Contains(FilterL) Then
                    answ.Add(Accountx)
                End If

            Next
            Return answ
        End Get
    End Property
    Public Sub Read(Reload As Boolean)
        If IsNothing(List) Then List = New List(Of Accountent_Plan_Item)
        ' Read(False) returns at once once items are loaded, while Read(True) always fetches
        ' again.
        If List.Count = 0 Or Reload = True Then
            Dim str = XX.Parent_Connection.Get_Records("account_x_plan", "", "number", "")
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Accountent_Plan_Item))(str)
            ' Number is a string, so sorting is textual: "10" comes before "2".
            List = (From x In List Order By x.Number).ToList
        End If
    End Sub
    Public Sub RegisterItem(Plan As Account_Plan_Type, Number As String, SubType As SubAccountType, Name As String, Description As String)
        ' Plan and SubType are enums, so concatenation writes their numeric values; text values
        ' pass through SqlText.
        Dim qry = "insert into " & pref & "accountent_x_plan (`plan`, `number`, `sub_type`, `name`, `description`) values " &
             "('" & Plan & "', '" & SqlText(Number) & "', '" & SubType & "', '" & SqlText(Name) & "', '" & SqlText(Description) & "'); "
        ' A value passed as "NULL" or "null" becomes a real SQL NULL instead of that word.
        XX.RunQuery(qry.Replace("'NULL'", "NULL").Replace("'null'", "NULL"), "", "")
        Read(True)
    End Sub
    ''' <summary>
    ''' Doubles backslashes and single quotes so a value stays inside its quoted literal, and
    ''' Nothing becomes an empty string; O'Ne\x becomes O''Ne\\x.
    ''' </summary>
    Private Shared Function SqlText(Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("\", "\\").Replace("'", "''")
    End Function
    Public Sub DeleteItem(ID As Integer)

    End Sub
End Class
