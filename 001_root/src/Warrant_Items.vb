''' <summary>
''' Loads, adds and deletes the lines of one warrant, picked by UID, in a year-specific items table
''' of a Company. Read fills List from JSON records and links each line to the company and its
''' account plan entry. RegisterItem and DeleteItem write to the table directly and then force a
''' Read, so List is reloaded after each change.
''' </summary>
Public Class Warrant_Items

    Private XX As Company
    Private UID As Integer
    Private WarrantYear As Integer
    Public Sub New(Company As Company, _UID As Integer, Optional Year As Integer = 0)
        XX = Company
        UID = _UID
        ' A year of 0 or less falls back to the current calendar year.
        WarrantYear = If(Year > 0, Year, Date.Today.Year)
    End Sub
    Public Property List As New List(Of Warrant_Item)
    Private Loaded As Boolean
    Public Sub Read(Reload As Boolean)
        ' Loaded skips repeated queries; pass Reload as True to refetch.
        If Not Loaded Or Reload Then
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(
                Of List(Of Warrant_Item))(XX.Parent_Connection.Get_Records(XX.Warrant_Items_Table(WarrantYear), "uid=" & UID, "", ""))
            For Each item In List
                item.XX = XX
                ' The Accountant source takes the parent accountant's account plan. Konto stays Nothing
                ' when no plan entry has that number.
                If XX.Konten_Plan_Source = Konten_Plan_Source.Accountant Then
                    item.Konto = XX.ParentAccountent.Accountant_Plan.List.Find(Function(x) x.Number = item.Account_X)
                Else
                    item.Konto = XX.Accountant_Plan.List.Find(Function(x) x.Number = item.Account_X)
                End If

                ' Amounts that read as zero become DBNull, so they show as empty, which
                ' Warrant.Sumed_Items mirrors for its totals.
                If item.Incoming.ToString = 0 Then item.Incoming = DBNull.Value
                If item.Outgoing.ToString = 0 Then item.Outgoing = DBNull.Value
            Next
            Loaded = True
        End If
    End Sub
    Public Sub RegisterItem(
                            UID As Integer,
                            Warrant_Number As Integer,
                            Warrant_Date As Date,
                            Group_Number As Integer,
                            Sub_Group_Number As String,
                            Sub_Account_Type As Short,
                            Sub_Account_ID As Integer,
                            Year As Short,
                            Account_X As String,
                            Document_Number As String,
                            Document_Description As String,
                            Document_Date As Date,
                            Incoming As Decimal,
                            Outgoing As Decimal,
                            Note As String,
                            user_id As Integer)
        ' The year given here replaces the stored one, so later Read and DeleteItem calls use this
        ' year's table.
        WarrantYear = Year
        ' Values are spliced into the SQL text: strings pass through SqlText, and dates in 1900 or
        ' earlier become NULL.
        Dim QRY As String = "insert into " & XX.Warrant_Items_Table(Year) &
            " (`uid`, `warrant_number`, `warrant_date`, `group_number`," &
            " `sub_group_number`," &
            " `sub_account_type`, `Sub_Account_ID`, `year`, `account_x`, `document_number`," &
            " `document_description`, `document_date`, `incoming`, `outgoing`, `note`, `user_id`) values ('" & UID &
            "', '" & Warrant_Number & "', " & If(Warrant_Date.Year > 1900, "'" & DateToSql(Warrant_Date) & "'", "NULL") &
            ", '" & Group_Number &
            "', '" & SqlText(Sub_Group_Number) &
            "', '" & Sub_Account_Type &
            "', '" & Sub_Account_ID & "', '" &
            Year.ToString & "', '" & SqlText(Account_X) & "', '" & SqlText(Document_Number) & "', '" & SqlText(Document_Description) &
            "', " & If(Document_Date.Year > 1900, "'" & DateToSql(Document_Date) & "'", "NULL") & ", '" & Incoming.ToString(Globalization.CultureInfo.InvariantCulture) &
            "', '" & Outgoing.ToString(Globalization.CultureInfo.InvariantCulture) & "', '" & SqlText(Note) & "', '" & user_id & "'); "
        ' The regex turns a quoted NULL or null that is not part of a doubled quote into a bare
        ' NULL, so a text field equal to that word is stored as SQL NULL.
        XX.RunQuery(Text.RegularExpressions.Regex.Replace(QRY, "(?<!')'(NULL|null)'(?!')", "NULL"), "", "")
        Me.Read(True)
    End Sub

    Public Sub DeleteItem(ID As Integer)
        XX.Delete_Row(New List(Of String) From {XX.Warrant_Items_Table(WarrantYear)}, ID, Nothing)
        Me.Read(True)
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes, e.g. it's becomes it''s; Nothing is returned
    ''' unchanged and concatenates as empty text.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function


End Class
