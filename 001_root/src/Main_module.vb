' Shared helpers used across the program. They hold character whitelists, read values from the
' my_settings table, escape text for SQL literals, strip strings down to allowed characters, fetch
' monthly upload counts from a stored procedure returning JSON, and map month numbers to
' Macedonian names. GetSettings builds its query through SqlText, and CleanSQL filters against the
' DozvoleniKarakteri whitelist, so both depend on definitions in this module.
Imports Newtonsoft.Json

Public Module Main_module
    Friend TT As Transporter

    Public SystemSettingsList As New List(Of String) From {"short_name", "status", "uid", "guid", "xnet_guid"}
#Region "Dozvoeni Karakteri"
    ''' <summary>
    ''' Character whitelists for input checks, covering Latin, Cyrillic and Turkish letters, digits,
    ''' and digits with a decimal point.
    ''' </summary>
    Public Property DozvoleniKarakteriGolemi As String = "QWERTYUIOPASDFGHJKLZXCVBNMЍЉЊЕРТЅУИОПШЃАСДФГХЈКЛЧЌЖЗЏЦВБНМÇĞIİÖŞÜ"
    Public Property DozvoleniKarakteriMali As String = "qwertyuiopasdfghjklzxcvbnmѝљњертѕуиопшѓасдфгхјклчќжзџцвбнмçğıiöşü"
    Public Property DozvoleniKarakteriBroevi As String = "1234567890"
    Public Property DozvoleniKarakteriBroeviDecimali As String = "1234567890."

    Public Property DozvoleniKarakteriUsername As String = "1234567890QWERTYUIOPASDFGHJKLZXCVBNMqwertyuiopasdfghjklzxcvbnmЍЉЊЕРТЅУИОПШЃАСДФГХЈКЛЧЌЖЗЏЦВБНМѝљњертѕуиопшѓасдфгхјклчќжзџцвбнмÇçĞğIıİiÖöŞşÜü"
    ''' <summary>
    ''' CleanSQL filters against this set; it has no semicolon and no quote marks.
    ''' </summary>
    Public Property DozvoleniKarakteri As String = " 1234567890!@#$%^&*():_+-=QWERTYUIOPASDFGHJKLZXCVBNMqwertyuiopasdfghjklzxcvbnm[{]}\|,<.>/?ЍЉЊЕРТЅУИОПШЃАСДФГХЈКЛЧЌЖЗЏЦВБНМѝљњертѕуиопшѓасдфгхјклчќжзџцвбнмÇçĞğIıİiÖöŞşÜü"
    Public Property DozvoleniKarakteriPassword As String = "1234567890!@#$%^&*():_+-=QWERTYUIOPASDFGHJKLZXCVBNMqwertyuiopasdfghjklzxcvbnm[{]}\|,<.>/?ЍЉЊЕРТЅУИОПШЃАСДФГХЈКЛЧЌЖЗЏЦВБНМѝљњертѕуиопшѓасдфгхјклчќжзџцвбнмÇçĞğIıİiÖöŞşÜü--/**/"
#End Region
    ''' <summary>
    ''' Returns the value column of the first row whose key0 matches. A missing row, a null value or
    ''' any query error falls back to Default.
    ''' </summary>
    Public Function GetSettings(Company As Transporter, Key As String, Optional [Default] As String = "") As String
        Try
            Dim Result As String = Company.GetRecords("select * from my_settings where `key0` = '" & SqlText(Key) & "';").Rows(0)("value")
            Return Result
        Catch ex As Exception
            Return [Default]
        End Try
    End Function

    ''' <summary>
    ''' Nothing becomes empty text, backslashes are doubled and single quotes are doubled, so it's\
    ''' becomes it''s\\ inside a quoted literal.
    ''' </summary>
    Friend Function SqlText(Value As String) As String
        Return If(Value, "").Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Rewrites the caller's variable in place, keeping only characters found in
    ''' DozvoleniKarakteri, in their original order; for example a;b becomes ab. Empty text and
    ''' Nothing both compare equal to "" and are left untouched.
    ''' </summary>
    Sub CleanSQL(ByRef s As String)
        If s <> "" Then
            Dim NewString As String = ""
            Try
                For i As Integer = 0 To s.Length - 1 Step 1
                    Dim Slovo As String = s.Substring(i, 1)
                    If DozvoleniKarakteri.Contains(Slovo) Then
                        NewString = NewString & Slovo
                    End If
                Next
            Catch ex As Exception

            End Try
            s = NewString
        End If
    End Sub

    Public Function Get_Upload_Counts(TR As Transporter, Year As Integer, Mounth As Integer) As Upload_Counts
        Dim Counts As New Upload_Counts
        Dim Conn As String = String.Format("server='{0}';user id='report_user';database='{1}';password='YOUR_DB_PASSWORD';Convert Zero Datetime=True", TR.Parent_Connection.Server_Address, TR.Parent_Connection.Database)
        Using MyConnection = New MySql.Data.MySqlClient.MySqlConnection(Conn)
            Using MyCommand As New MySql.Data.MySqlClient.MySqlCommand("for_upload", MyConnection)
                MyCommand.CommandType = CommandType.StoredProcedure
                MyCommand.Parameters.AddWithValue("p_year", Year)
                MyCommand.Parameters.AddWithValue("p_month", Mounth)
                ' The output is declared as VarChar of up to 4000 characters, so the JSON returned
                ' must fit that size.
                Dim Pout As New MySql.Data.MySqlClient.MySqlParameter With {.ParameterName = "@counts", .Size = 4000, .MySqlDbType = MySql.Data.MySqlClient.MySqlDbType.VarChar, .Direction = ParameterDirection.Output}
                MyCommand.Parameters.Add(Pout)
                MyConnection.Open()
                MyCommand.ExecuteNonQuery()
                Counts = JsonConvert.DeserializeObject(Of Upload_Counts)(Pout.Value.ToString)
            End Using
        End Using
        Return Counts
    End Function

    ''' <summary>
    ''' Maps 1 through 12 to Macedonian month names; any other number yields empty text.
    ''' </summary>
    Public Function MesecFromInt(I As Integer) As String
        Select Case I
            Case 1
                Return "Јануари"
            Case 2
                Return "Февруари"
            Case 3
                Return "Март"
            Case 4
                Return "Април"
            Case 5
                Return "Мај"
            Case 6
                Return "Јуни"
            Case 7
                Return "Јули"
            Case 8
                Return "Август"
            Case 9
                Return "Септември"
            Case 10
                Return "Октомври"
            Case 11
                Return "Ноември"
            Case 12
                Return "Декември"
        End Select
        Return ""
    End Function
End Module
