''' <summary>
''' Loads one company's employees from the data service into AllUsers, then fills in their
''' employment details from the user_connection table. The constructor stores the company and
''' optional server address, then calls ReadAllUsers, so the list is filled as soon as the object
''' exists. ReadAllUsers keeps only employees whose company matches CompanyIdentifier, then calls
''' LoadConnectionDetails, which copies fields onto entries with the same Connection_ID. Every
''' service request goes through Execute. StaffConnectionDetails is the row shape read from the
''' table's JSON, and Staff_Unit holds one employee.
''' </summary>
Public Class Staff
    Private XX As Company
    Private ReadOnly _serverAddress As String
    Public Property AllUsers As New List(Of Staff_Unit)
    Public Sub New(Company As Company, Optional serverAddress As String = Nothing)
        XX = Company
        ' A missing address becomes an empty string. Trimming makes a whitespace-only address
        ' count as empty.
        _serverAddress = If(serverAddress, String.Empty).Trim()
        Call ReadAllUsers()
    End Sub


    Public Sub ReadAllUsers()

        ' Clearing first means a repeated call replaces the list instead of appending duplicates.
        ' If the read does not succeed, the list simply stays empty.
        AllUsers.Clear
        Try
            Dim Dane As New Data_In(XX.Parent_Connection.User, Operation_Type.ReadEmploeyees)
            Dim rez As Data_Out = Execute(Dane)

            If rez.Success Then

                Dim list As List(Of Emploeyee_Result) = rez.Employees_Data
                ' An empty identifier turns off filtering, so every returned employee is kept.
                Dim companyId As String = CompanyIdentifier()

                For Each u In list
                    ' SameCompany trims both sides and ignores case, so " ab1 " matches "AB1".
                    If String.IsNullOrWhiteSpace(companyId) OrElse SameCompany(u.Company_ID, companyId) Then
                        AllUsers.Add(New Staff_Unit With {
                             .ID = u.User_ID,
                        .Name = u.Name,
                        .Surname = u.Surname,
                        .Username = u.Username,
                        .Passw = u.Passw,
                        .PID = u.PID,
                        .Role = u.Role,
                        .Connection_ID = u.ID,
                        .Phone = u.Phone,
                        .Language_ID = u.Language_ID,
                        .Gross_Sallary = If(u.Gross_Sallary Is Nothing, CType(Nothing, Decimal?), CType(u.Gross_Sallary, Decimal?)),
                        .Work_Hours = If(u.Working_Hours Is Nothing, CType(Nothing, Decimal?), CType(u.Working_Hours, Decimal?)),
                        .Position = u.Position,
                        .Employed_From = u.Start_Date,
                        .Contract_Number = u.Contract_Number,
                        .Sifra_Tip_Raboten_Cas = u.Sifra_Tip_Raboten_Cas,
                        .Sifra_Dvizenje = u.Sifra_Dvizenje,
                        .Sifra_Podracno_Zdravstvo = u.Sifra_Podracno_Zdravstvo,
                        .Sifra_Osloboduvanje = u.Sifra_Osloboduvanje,
                        .Nadlezen_Organ_Edb = u.Nadlezen_Organ_Edb,
                        .Danocno_Oslob = If(u.Danocno_Oslob IsNot Nothing AndAlso u.Danocno_Oslob IsNot DBNull.Value, Convert.ToDecimal(u.Danocno_Oslob), CType(Nothing, Decimal?)),
                        .Company_ID = u.Company_ID,
                        .Municipality_Code = u.Municipality_Code,
                        .Bank_Account_Number = u.Bank_Account_Number
                        })
                    End If
                Next
                ' Runs only after a successful read. Details loaded here overwrite the employment
                ' fields just copied from the employee results.
                LoadConnectionDetails()
            End If
        Catch ex As Exception
            ' Any exception during the read or mapping leaves an empty list. This assigns a new
            ' list instance, so code still holding the old AllUsers reference will not see the
            ' change. Failures inside LoadConnectionDetails are caught there and never reach this
            ' handler.
            AllUsers = New List(Of Staff_Unit)()
        End Try
    End Sub

    Private Sub LoadConnectionDetails()
        ' Connection IDs of zero or less are ignored. The ids only decide whether to query at all,
        ' because the filter below reads every row for the company.
        Dim ids = AllUsers.Where(Function(x) x.Connection_ID > 0).Select(Function(x) x.Connection_ID).Distinct().ToList()
        If ids.Count = 0 Then Return
        Try
            ' Single quotes are doubled so the id can sit inside a quoted literal, and a null id
            ' becomes empty. This uses Parent_Connection.Company_ID directly, without the GUID
            ' fallback that CompanyIdentifier has.
            Dim filter As String = $"company_id = '{If(XX.Parent_Connection.Company_ID, "").Replace("'", "''")}'"
            Dim table As New Table_To_Read With {.Database_Name = "main_base", .Table_Name = "user_connection", .Filter = filter}
            Dim request As New Data_In(XX.Parent_Connection.User, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {table}}
            Dim response = Execute(request)
            ' Any missing or failed part of the response returns early and leaves the entries as
            ' mapped.
            If response Is Nothing OrElse Not response.Success OrElse response.Tables_Data Is Nothing OrElse response.Tables_Data.Count = 0 Then Return
            ' Only the first returned table is used. Its Data is turned into text and parsed as a
            ' JSON array of rows.
            Dim details = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of StaffConnectionDetails))(response.Tables_Data(0).Data.ToString())
            If details Is Nothing Then Return
            For Each d In details
                ' Find returns the first match only, so if two entries share a Connection_ID, only
                ' the first is updated. Rows with no matching entry are skipped.
                Dim su = AllUsers.Find(Function(x) x.Connection_ID = d.ID)
                If su IsNot Nothing Then
                    ' Null values in a row overwrite any existing values, not just missing ones.
                    su.Position = d.Position
                    su.Employed_From = d.Start_Date
                    su.Contract_Number = d.Contract_Number
                    su.Sifra_Tip_Raboten_Cas = d.Sifra_Tip_Raboten_Cas
                    su.Sifra_Dvizenje = d.Sifra_Dvizenje
                    su.Sifra_Podracno_Zdravstvo = d.Sifra_Podracno_Zdravstvo
                    su.Sifra_Osloboduvanje = d.Sifra_Osloboduvanje
                    su.Nadlezen_Organ_Edb = d.Nadlezen_Organ_Edb
                    su.Danocno_Oslob = d.Danocno_Oslob
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the parent connection's company id and falls back to the company GUID. An empty
    ''' result means no filtering in ReadAllUsers.
    ''' </summary>
    Private Function CompanyIdentifier() As String
        If Not String.IsNullOrWhiteSpace(XX?.Parent_Connection?.Company_ID) Then
            Return XX.Parent_Connection.Company_ID.Trim()
        End If
        If Not String.IsNullOrWhiteSpace(XX?.GUID) Then
            Return XX.GUID.Trim()
        End If
        Return ""
    End Function

    Private Shared Function SameCompany(leftCompanyId As String, rightCompanyId As String) As Boolean
        Return String.Equals((If(leftCompanyId, "")).Trim(), (If(rightCompanyId, "")).Trim(), StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Deletes the row with this ID from user_connection and returns the service's Success flag.
    ''' AllUsers is not changed; call ReadAllUsers to refresh it.
    ''' </summary>
    Public Function Remove_Unit(ID As Integer) As Boolean
        Dim Brisi As New Delete_Data With {.Database = "main_base", .Tables = New List(Of String) From {"user_connection"}, .ID = ID, .UID = Nothing}
        Dim Dane As New Data_In(XX.Parent_Connection.User, Operation_Type.Delete) With {.Delete_Data = Brisi}
        Return Execute(Dane).Success
    End Function

    ''' <summary>
    ''' The constructor already trimmed the address, so an empty address is sent as an empty string
    ''' and any other address is passed through unchanged.
    ''' </summary>
    Private Function Execute(request As Data_In) As Data_Out
        If String.IsNullOrWhiteSpace(_serverAddress) Then
            Return Zallavex_Module.Get_Data(request, "")
        End If

        Return Zallavex_Module.Get_Data(request, _serverAddress)

    End Function
    ''' <summary>
    ''' Builds a new list on every access. Adding to or removing from it does not affect AllUsers,
    ''' but the Staff_Unit objects are shared with AllUsers.
    ''' </summary>
    Public ReadOnly Property Biletari As List(Of Staff_Unit)
        Get
            Return AllUsers.FindAll(Function(x) x.Role = User_Role.Biletar)
        End Get
    End Property
End Class
''' <summary>
''' Newtonsoft matches JSON keys to these property names when LoadConnectionDetails deserializes the
''' table rows.
''' </summary>
Public Class StaffConnectionDetails
    Public Property ID As Integer
    Public Property Position As String
    Public Property Start_Date As Date?
    Public Property Contract_Number As String
    Public Property Sifra_Tip_Raboten_Cas As String
    Public Property Sifra_Dvizenje As String
    Public Property Sifra_Podracno_Zdravstvo As String
    Public Property Sifra_Osloboduvanje As String
    Public Property Nadlezen_Organ_Edb As String
    Public Property Danocno_Oslob As Decimal?
End Class
Public Class Staff_Unit
    Public Property ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Passw As String
    Public Property PID As String
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property BirthDay As Date?
    Public Property Phone As String
    Public Property EMail As String
    ''' <summary>
    ''' New instances start with language 1 until a value is assigned, as ReadAllUsers does.
    ''' </summary>
    Public Property Language_ID As Integer? = 1
    Public Property Warehouse_ID As Integer?
    Public Property Image_Data As String
    Public Property Systime As Date
    Public Property Last_Edit As Date?
    Public Property Connection_ID As Integer
    Public Property Company_ID As String
    Public Property Role As User_Role
    ''' <summary>
    ''' JSON reading and writing of this property goes through BooleanJsonConverter instead of the
    ''' default boolean handling.
    ''' </summary>
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Check_Cash As Boolean?
    Public Property Gross_Sallary As Decimal?
    Public Property Hourly_Sallary As Decimal?
    Public Property Work_Hours As Decimal?
    Public Property Position As String
    Public Property Municipality_Code As String
    Public Property Bank_Account_Number As String
    Public Property Employed_From As Date?
    Public Property Contract_Number As String
    Public Property Contract_Place As String
    Public Property Contract_Date As Date?
    Public Property Sifra_Tip_Raboten_Cas As String
    Public Property Sifra_Dvizenje As String
    Public Property Sifra_Podracno_Zdravstvo As String
    Public Property Sifra_Osloboduvanje As String
    Public Property Nadlezen_Organ_Edb As String
    Public Property Danocno_Oslob As Decimal?
    Public ReadOnly Property Display_Name As String
        Get
            ' A Nothing part counts as empty text, so a missing Name gives a leading space before
            ' the surname.
            Return Name & " " & Surname
        End Get
    End Property
End Class
