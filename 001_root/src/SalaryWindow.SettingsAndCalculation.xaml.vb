' Persists employee edits and salary settings through Data_In requests and computes salary amounts
' for the window. A single-field edit is mapped to a whitelisted column and sent through
' LoggedGetData, which appends the request and response to an in-memory list and rewrites a JSON
' trace file after each call. Salary settings are read from and written to the my_settings table
' under a per-company key. Both load and save resolve the company and connection through the same
' fallback chain. The year and month helpers feed the status grid and the MPIN code, which
' validates the source data and fills each row's contributions, tax and net from
' ActiveSalarySettings.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports System.Windows
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization
Imports MimeKit

Partial Public Class SalaryWindow
    Inherits Window

    ''' <summary>
    ''' Tries three sources for the request user in order: the active company's parent connection,
    ''' then the selected company's connection, then the selected connection. If none has a user,
    ''' the method returns False without any message. A property with no column mapping is also
    ''' rejected silently.
    ''' </summary>
    Private Function UpdateEmployeeField(employee As Emploeyee_Result, propertyName As String, value As String) As Boolean
        Dim requestUser As User = ActiveCompany?.Parent_Company?.Parent_Connection?.User
        If requestUser Is Nothing Then requestUser = SelectedCompany?.Parent_Connection?.User
        If requestUser Is Nothing Then requestUser = SelectedConnection?.User
        If requestUser Is Nothing Then Return False

        Dim columnName = ToDatabaseColumn(propertyName)
        If String.IsNullOrWhiteSpace(columnName) Then Return False

        Dim tableName As String
        Dim rowId As Integer
        ' Surname, name and pid are stored in users and keyed by the employee's User_ID. Every
        ' other mapped column is stored in user_connection and keyed by the employee's own ID.
        If IsUserColumn(columnName) Then
            tableName = "users"
            rowId = employee.User_ID
        Else
            tableName = "user_connection"
            rowId = employee.ID
        End If

        ' A Nothing value is written as an empty string, and any other value is trimmed first.
        Dim columns As New List(Of Insert_Pair) From {New Insert_Pair(columnName, (If(value, "")).Trim())}
        Dim updateData As New Update_Data With {
            .Database = "main_base",
            .Tables = New List(Of String) From {tableName},
            .ID = rowId,
            .Columns = columns
        }
        Dim request As New Data_In(requestUser, Operation_Type.Update) With {.Update_Data = updateData}

        ' The label records the target, for example "update_employee_field:users.surname", so each
        ' field edit can be found in the trace file.
        Dim response = LoggedGetData(request, $"update_employee_field:{tableName}.{columnName}")
        If response Is Nothing OrElse Not response.Success Then
            ' When the response is Nothing or carries no message, a fixed error text is shown
            ' instead. Either way the caller gets False.
            MessageBox.Show(If(response?.Message, "Неуспешно ажурирање."), "Плата", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Snapshots the request before executing it and the response after. The Finally block appends
    ''' the entry and rewrites the trace even when ExecuteDataRequest throws, so failed calls are
    ''' logged with their exception text before the exception is rethrown.
    ''' </summary>
    Private Function LoggedGetData(request As Data_In, label As String) As Data_Out
        Dim entry As New SalaryJsonTraceEntry With {
            .Timestamp = Date.Now,
            .Label = label,
            .Request = SnapshotJson(request)
        }

        Try
            Dim response = ExecuteDataRequest(request, Nothing)
            entry.Response = SnapshotJson(response)
            If response IsNot Nothing Then
                entry.Success = response.Success
                entry.Message = response.Message
            End If
            Return response
        Catch ex As Exception
            entry.Exception = ex.ToString()
            Throw
        Finally
            JsonTraceEntries.Add(entry)
            SaveJsonTrace()
        End Try
    End Function

    ''' <summary>
    ''' Empties the in-memory list and immediately overwrites the file, so the trace on disk starts
    ''' empty as well.
    ''' </summary>
    Private Sub ResetJsonTrace()
        JsonTraceEntries.Clear()
        SaveJsonTrace()
    End Sub

    ''' <summary>
    ''' Rewrites the whole file from all entries on every call, so each save grows with the number
    ''' of entries recorded. Serialization and write errors are swallowed, so tracing cannot make a
    ''' data request fail.
    ''' </summary>
    Private Sub SaveJsonTrace()
        Dim traceFile As New SalaryJsonTraceFile With {
            .Generated_At = Date.Now,
            .Window = "SalaryWindow",
            .File_Path = JsonTracePath(),
            .Entries = JsonTraceEntries
        }
        Try
            File.WriteAllText(JsonTracePath(), JsonConvert.SerializeObject(traceFile, Formatting.Indented))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One fixed file name in the application base directory, shared by every SalaryWindow that
    ''' writes a trace.
    ''' </summary>
    Private Shared Function JsonTracePath() As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "salary_json_trace.json")
    End Function

    ''' <summary>
    ''' Serializing to text and parsing it back produces a detached JToken. Later changes to the
    ''' request or response object therefore do not alter the recorded entry. A Nothing value
    ''' becomes a JSON null.
    ''' </summary>
    Private Shared Function SnapshotJson(value As Object) As Newtonsoft.Json.Linq.JToken
        If value Is Nothing Then Return Newtonsoft.Json.Linq.JValue.CreateNull()
        Dim settings As New JsonSerializerSettings With {
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            .ContractResolver = New TraceContractResolver()
        }
        Return Newtonsoft.Json.Linq.JToken.Parse(JsonConvert.SerializeObject(value, settings))
    End Function

    ''' <summary>
    ''' Makes the serializer skip every property whose type is User or derives from it, plus
    ''' Data_In.Username and Data_In.Password, so these values are not written into trace snapshots.
    ''' </summary>
    Private Class TraceContractResolver
        Inherits DefaultContractResolver

        Protected Overrides Function CreateProperty(member As MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
            Dim prop = MyBase.CreateProperty(member, memberSerialization)
            If (prop.PropertyType IsNot Nothing AndAlso GetType(User).IsAssignableFrom(prop.PropertyType)) OrElse
               (prop.DeclaringType Is GetType(Data_In) AndAlso (prop.UnderlyingName = NameOf(Data_In.Username) OrElse prop.UnderlyingName = NameOf(Data_In.Password))) Then
                ' ShouldSerialize returning False drops the property from the output entirely; it
                ' is not written as null.
                prop.ShouldSerialize = Function(o) False
            End If
            Return prop
        End Function
    End Class

    ''' <summary>
    ''' Acts as a whitelist: only these property names can be updated, and each maps to the
    ''' lowercase form of the name, for example Gross_Sallary to gross_sallary. Any other name
    ''' returns an empty string, which UpdateEmployeeField treats as a rejection.
    ''' </summary>
    Private Shared Function ToDatabaseColumn(propertyName As String) As String
        Select Case propertyName
            Case "Surname" : Return "surname"
            Case "Name" : Return "name"
            Case "PID" : Return "pid"
            Case "Municipality_Code" : Return "municipality_code"
            Case "Bank_Account_Number" : Return "bank_account_number"
            Case "Gross_Sallary" : Return "gross_sallary"
            Case "Zadolzitelno_PIO" : Return "zadolzitelno_pio"
            Case "Dopolnitelno_PIO" : Return "dopolnitelno_pio"
            Case "Zadolzitelno_FZO" : Return "zadolzitelno_fzo"
            Case "Dopolnitelno_FZO" : Return "dopolnitelno_fzo"
            Case "Zadolzitelno_Povreda" : Return "zadolzitelno_povreda"
            Case "Dopolnitelno_Povreda" : Return "dopolnitelno_povreda"
            Case "Zadolzitelno_Vrabotuvanje" : Return "zadolzitelno_vrabotuvanje"
            Case "Dopolnitelno_Vrabotuvanje" : Return "dopolnitelno_vrabotuvanje"
            Case "Zadolzitelno_Beneficiran" : Return "zadolzitelno_beneficiran"
            Case "Dopolnitelno_Beneficiran" : Return "dopolnitelno_beneficiran"
            Case "Personalen_Danok" : Return "personalen_danok"
            Case "Neto_Iznos" : Return "neto_iznos"
            Case "Efektivno_Neto_Iznos" : Return "efektivno_neto_iznos"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' These three columns are the only ones routed to the users table.
    ''' </summary>
    Private Shared Function IsUserColumn(columnName As String) As Boolean
        Return columnName = "surname" OrElse columnName = "name" OrElse columnName = "pid"
    End Function


    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        LoadSalaryView()
    End Sub

    ''' <summary>
    ''' Reloads the stored settings first, so the dialog starts from the latest saved values. The
    ''' dialog works on a clone, so Cancel leaves ActiveSalarySettings untouched.
    ''' </summary>
    Private Sub SettingsButton_Click(sender As Object, e As RoutedEventArgs)
        LoadActiveSalarySettings()

        Dim settingsWindow As New SalarySettingsWindow(ActiveSalarySettings.Clone()) With {
            .Owner = Me
        }
        If settingsWindow.ShowDialog() = True Then
            ' The dialog's result is cloned again, so later use of the dialog object cannot change
            ' the active settings.
            ActiveSalarySettings = settingsWindow.Settings.Clone()
            Try
                ' A failed save only shows its message. The view is still reloaded using the
                ' in-memory settings, which may now differ from what is stored.
                SaveActiveSalarySettings()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Плата", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
            LoadSalaryView()
        End If
    End Sub

    ''' <summary>
    ''' Starts from defaults, so every early return and every failure leaves the default settings
    ''' active. The query reads the newest row by id for section salary and this company's key.
    ''' </summary>
    Private Sub LoadActiveSalarySettings()
        ActiveSalarySettings = SalaryActiveSettings.Defaults()

        Dim settingsConnection = SalarySettingsConnection()
        Dim settingsKey = ActiveSalarySettingsStorageKey()
        If settingsConnection Is Nothing OrElse settingsConnection.User Is Nothing OrElse
           String.IsNullOrWhiteSpace(settingsConnection.Database) OrElse String.IsNullOrWhiteSpace(settingsKey) Then
            Return
        End If

        Try
            Dim table As New Table_To_Read With {
                .Database_Name = settingsConnection.Database,
                .Table_Name = "my_settings",
                .Filter = $"section='salary' and key0='{SqlText(settingsKey)}'",
                .Order = "id desc",
                .Limit = "1"
                }
            Dim request As New Data_In(settingsConnection.User, Operation_Type.ReadData) With {
                .Tables_To_Read = New List(Of Table_To_Read) From {table}
            }
            Dim response = ExecuteDataRequest(request, settingsConnection)
            ' Any unsuccessful or empty response keeps the defaults.
            If response Is Nothing OrElse Not response.Success OrElse response.Tables_Data Is Nothing OrElse response.Tables_Data.Count = 0 Then Return

            Dim raw = response.Tables_Data(0).Data?.ToString()
            If String.IsNullOrWhiteSpace(raw) Then Return

            Dim token = JToken.Parse(raw)
            ' Data may arrive as an array of rows or as a single object. An object's children are
            ' properties rather than objects, so FirstOrDefault finds nothing and the next line
            ' uses the token itself.
            Dim row As JObject = token.Children(Of JObject)().FirstOrDefault()
            If row Is Nothing AndAlso token.Type = JTokenType.Object Then row = TryCast(token, JObject)
            Dim value = TokenText(row, "value", "Value")
            If String.IsNullOrWhiteSpace(value) Then Return

            ' The stored value column holds the settings as JSON. They are normalized before they
            ' replace the defaults.
            Dim settings = JsonConvert.DeserializeObject(Of SalaryActiveSettings)(value)
            If settings IsNot Nothing Then
                settings.Normalize()
                ActiveSalarySettings = settings
            End If
        Catch
            ' Malformed JSON or a request exception falls back to defaults rather than keeping
            ' partly loaded settings.
            ActiveSalarySettings = SalaryActiveSettings.Defaults()
        End Try
    End Sub

    ''' <summary>
    ''' Returns without saving and without any error when no company, connection, user, database or
    ''' key can be resolved. Normalizing first means the stored JSON is always the normalized form.
    ''' </summary>
    Private Sub SaveActiveSalarySettings()
        Dim settingsConnection = SalarySettingsConnection()
        Dim settingsKey = ActiveSalarySettingsStorageKey()
        If settingsConnection Is Nothing OrElse settingsConnection.User Is Nothing OrElse
           String.IsNullOrWhiteSpace(settingsConnection.Database) OrElse String.IsNullOrWhiteSpace(settingsKey) Then
            Return
        End If

        ActiveSalarySettings.Normalize()
        Dim settingsJson = JsonConvert.SerializeObject(ActiveSalarySettings)
        Dim existing = ReadActiveSalarySettingsRow(settingsConnection, settingsKey)

        ' An ID of zero or less counts as no existing row, so a new row is inserted. The update
        ' rewrites section and key0 together with value on the newest matching row.
        If existing IsNot Nothing AndAlso existing.ID > 0 Then
            Dim updateData As New Update_Data With {
                .Database = settingsConnection.Database,
                .Tables = New List(Of String) From {"my_settings"},
                .ID = existing.ID,
                .Columns = New List(Of Insert_Pair) From {
                    New Insert_Pair("section", "salary"),
                    New Insert_Pair("key0", settingsKey),
                    New Insert_Pair("value", settingsJson)
                }
            }
            Dim request As New Data_In(settingsConnection.User, Operation_Type.Update) With {.Update_Data = updateData}
            Dim response = ExecuteDataRequest(request, settingsConnection)
            If response Is Nothing OrElse Not response.Success Then
                ' The exception carries the server message when there is one. SettingsButton_Click
                ' catches it and shows it.
                Throw New Exception(If(response?.Message, "Неуспешно зачувување на подесувањата."))
            End If
        Else
            Dim insertData As New Insert_Data With {
                .Database = settingsConnection.Database,
                .Table = "my_settings",
                .List = New List(Of Insert_Pair) From {
                    New Insert_Pair("section", "salary"),
                    New Insert_Pair("key0", settingsKey),
                    New Insert_Pair("value", settingsJson)
                }
            }
            Dim request As New Data_In(settingsConnection.User, Operation_Type.Insert) With {.Insert_Data = insertData}
            Dim response = ExecuteDataRequest(request, settingsConnection)
            If response Is Nothing OrElse Not response.Success Then
                Throw New Exception(If(response?.Message, "Неуспешно зачувување на подесувањата."))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the same newest row that LoadActiveSalarySettings reads. Any failure, including a
    ''' Nothing Data value or unparsable JSON, returns Nothing, and the save then inserts a new row.
    ''' Because reads take the highest id, that newer row is the one loaded next.
    ''' </summary>
    Private Function ReadActiveSalarySettingsRow(connection As User_Connection, settingsKey As String) As System_Setting
        Try
            Dim table As New Table_To_Read With {
                .Database_Name = connection.Database,
                .Table_Name = "my_settings",
                .Filter = $"section='salary' and key0='{SqlText(settingsKey)}'",
                .Order = "id desc",
                .Limit = "1"
            }
            Dim request As New Data_In(connection.User, Operation_Type.ReadData) With {
                .Tables_To_Read = New List(Of Table_To_Read) From {table}
            }
            Dim response = ExecuteDataRequest(request, connection)
            If response Is Nothing OrElse Not response.Success OrElse response.Tables_Data Is Nothing OrElse response.Tables_Data.Count = 0 Then Return Nothing

            Dim token = JToken.Parse(response.Tables_Data(0).Data.ToString())
            Dim row = token.Children(Of JObject)().FirstOrDefault()
            If row Is Nothing AndAlso token.Type = JTokenType.Object Then row = TryCast(token, JObject)
            If row Is Nothing Then Return Nothing

            Return New System_Setting With {
                .ID = TokenInt(row, "id", "ID"),
                .Section = TokenText(row, "section", "Section"),
                .Key0 = TokenText(row, "key0", "Key0"),
                .Value = TokenText(row, "value", "Value")
            }
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fallback order: the active company's parent, then the selected company, then the only source
    ''' company when exactly one exists. With several source companies and none selected, the result
    ''' is Nothing.
    ''' </summary>
    Private Function SalarySettingsCompany() As Company
        Dim company As Company = ActiveCompany?.Parent_Company
        If company Is Nothing Then company = SelectedCompany
        If company Is Nothing AndAlso SourceCompanies IsNot Nothing AndAlso SourceCompanies.Count = 1 Then company = SourceCompanies(0)
        Return company
    End Function

    ''' <summary>
    ''' An empty key makes both load and save return early.
    ''' </summary>
    Private Function ActiveSalarySettingsStorageKey() As String
        Dim company = SalarySettingsCompany()
        If company Is Nothing Then Return ""
        Return CompanySettingKey(company, ActiveSalarySettingsKey)
    End Function

    Private Function SalarySettingsConnection() As User_Connection
        Return CompanySettingsConnection(SalarySettingsCompany())
    End Function

    ''' <summary>
    ''' Statuses are reloaded before the grid refresh so the cells show the new year. The employee
    ''' selection is then cleared.
    ''' </summary>
    Private Sub PreviousYearButton_Click(sender As Object, e As RoutedEventArgs)
        YearTextBox.Text = Math.Max(2025, ParseYear() - 1).ToString(CultureInfo.InvariantCulture)
        LoadSalaryStatuses()
        CompaniesGrid.Items.Refresh()
        ClearEmployeeSelection()
    End Sub

    Private Sub NextYearButton_Click(sender As Object, e As RoutedEventArgs)
        ' No upper clamp here: 2099 becomes 2100. The next ParseYear reads 2100 as out of range
        ' and returns the current year.
        YearTextBox.Text = (ParseYear() + 1).ToString(CultureInfo.InvariantCulture)
        LoadSalaryStatuses()
        CompaniesGrid.Items.Refresh()
        ClearEmployeeSelection()
    End Sub

    Private Sub YearTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Writing the parsed value back replaces invalid or out-of-range text with the year
        ' actually used.
        YearTextBox.Text = ParseYear().ToString(CultureInfo.InvariantCulture)
        LoadSalaryStatuses()
        CompaniesGrid.Items.Refresh()
        ClearEmployeeSelection()
    End Sub

    Private Sub YearTextBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Enter Then
            ' Enter runs the same path as leaving the box. Handled stops the key from being
            ' processed further.
            YearTextBox_LostFocus(sender, New RoutedEventArgs())
            e.Handled = True
        End If
    End Sub


    Private Function ParseYear() As Integer
        Dim year As Integer
        ' A year outside 2025..2099, or unparsable text, yields the current year. Stepping back
        ' stops at 2025.
        If Integer.TryParse(YearTextBox.Text, year) AndAlso year >= 2025 AndAlso year <= 2099 Then
            Return year
        End If
        Return Date.Now.Year
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with an underscore, so "A/B" becomes
    ''' "A_B". Blank input gives "company".
    ''' </summary>
    Private Shared Function SafeFileName(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "company"
        Dim result = value
        For Each invalid In Path.GetInvalidFileNameChars()
            result = result.Replace(invalid, "_"c)
        Next
        Return result
    End Function


    ''' <summary>
    ''' The month comes from the header of the grid's current column. A missing column, a non-text
    ''' header or a header outside 1..12 falls back to the current month.
    ''' </summary>
    Private Function SelectedMonthOrCurrent() As Integer
        Dim month As Integer
        If Integer.TryParse(TryCast(CompaniesGrid.CurrentCell.Column?.Header, String), month) AndAlso month >= 1 AndAlso month <= 12 Then
            Return month
        End If
        Return Date.Now.Month
    End Function

    ''' <summary>
    ''' Collects every problem as an "owner: field" message instead of stopping at the first one. An
    ''' empty list means the data passed. The company number uses Tax_Number when present, otherwise
    ''' PID.
    ''' </summary>
    Private Function ValidateMpinSourceData(company As SalaryCompanyRow, employees As List(Of Emploeyee_Result), year As Integer, month As Integer) As List(Of String)
        Dim missing As New List(Of String)
        RequireValue(missing, "Фирма", "ЕДБ/даночен број", DigitsOnly(If(company?.Parent_Company?.Tax_Number, company?.Parent_Company?.PID)))
        RequireValue(missing, "Фирма", "Шифра вид обврзник", company?.SifraVidObvrznik)
        RequireValue(missing, "Фирма", "Шифра вид обврска", company?.SifraVidObvrska)

        For Each employee In employees
            Dim owner = EmployeeLabel(employee)
            RequireValue(missing, owner, "ЕМБГ", DigitsOnly(employee.PID))
            RequireValue(missing, owner, "Шифра општина", MunicipalityCode(employee.Municipality_Code))
            RequireValue(missing, owner, "Жиро сметка", DigitsOnly(employee.Bank_Account_Number))
            Dim details = GetEmployeeDetails(company, employee)
            ' An employee without detail items gets a single message, and the per-detail checks
            ' are skipped for that employee.
            If details.Count = 0 Then
                missing.Add($"{owner}: detail ставка за MPIN")
                Continue For
            End If
            For i = 0 To details.Count - 1
                Dim detail = details(i)
                ' Detail items are numbered from 1 in messages, so the first item appears as
                ' "detail 1".
                Dim detailOwner = $"{owner}: detail {i + 1}"
                RequireValue(missing, detailOwner, "Шифра работен однос", detail.Code)
                RequireValue(missing, detailOwner, "Датум почеток", detail.From_Date)
                RequireValue(missing, detailOwner, "Датум завршување", detail.To_Date)
                ' DetailDays is converted to Decimal so the same positive check applies.
                RequirePositive(missing, detailOwner, "Денови стаж", CDec(DetailDays(detail)))
                RequireValue(missing, detailOwner, "Шифра тип работен час", detail.Hour_Type)
                RequireValue(missing, detailOwner, "Шифра движење", detail.Moving)
                RequireValue(missing, detailOwner, "Шифра подрачно здравство", detail.Area_Unit)
                Dim totalHours = Money(detail.Total_Hours)
                Dim workedHours = Money(detail.Hours)
                RequirePositive(missing, detailOwner, "Вкупно часови", totalHours)
                RequirePositive(missing, detailOwner, "Одработени часови", workedHours)
                ' The comparison runs only when total hours are positive; a zero total has already
                ' been reported on the line above.
                If totalHours > 0D AndAlso workedHours > totalHours Then
                    missing.Add($"{detailOwner}: одработените часови не смеат да бидат поголеми од вкупните часови")
                End If
                RequirePositive(missing, detailOwner, "Бруто основа", Money(detail.Gross))
                RequirePositive(missing, detailOwner, "Пресметано бруто", Money(detail.Calculated_Gross))
            Next
        Next

        Return missing
    End Function

    ''' <summary>
    ''' Each Require helper appends "owner: field" when its test fails and otherwise leaves the list
    ''' unchanged.
    ''' </summary>
    Private Shared Sub RequireValue(missing As List(Of String), owner As String, field As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then missing.Add($"{owner}: {field}")
    End Sub

    Private Shared Sub RequireDate(missing As List(Of String), owner As String, field As String, value As Date?)
        If Not value.HasValue Then missing.Add($"{owner}: {field}")
    End Sub

    Private Shared Sub RequirePositive(missing As List(Of String), owner As String, field As String, value As Decimal)
        If value <= 0D Then missing.Add($"{owner}: {field}")
    End Sub

    Private Shared Sub RequireKnownAmount(missing As List(Of String), owner As String, field As String, value As Object)
        ' Only Nothing, DBNull and blank text count as missing, so an amount of 0 counts as known.
        If value Is Nothing OrElse value Is DBNull.Value OrElse value.ToString().Trim() = "" Then missing.Add($"{owner}: {field}")
    End Sub

    ''' <summary>
    ''' When both surname and name are blank, the label falls back to the employee ID.
    ''' </summary>
    Private Shared Function EmployeeLabel(employee As Emploeyee_Result) As String
        Dim label = $"{employee.Surname} {employee.Name}".Trim()
        If String.IsNullOrWhiteSpace(label) Then label = $"Вработен ID {employee.ID}"
        Return label
    End Function

    ''' <summary>
    ''' Scales the monthly tax exemption and the minimum contribution base by the share of hours
    ''' worked. Mandatory contributions apply to gross, and the additional ones apply to the
    ''' shortfall of gross below the scaled base. Example: 80 of 160 hours gives a ratio of 0.5. A
    ''' minimum base of 40000 scales to 20000, so a gross of 15000 leaves an additional base of
    ''' 5000. At a PioRate of 10, ZadPio is 1500 and DopPio is 500.
    ''' </summary>
    Private Sub ApplyCalculatedMpinAmounts(row As MpinEmployeeXmlRow, year As Integer, month As Integer)
        If row Is Nothing Then Return

        Dim gross = Money(row.Gross)
        Dim workedHours = Money(row.RabotniCasovi)
        Dim fullMonthHours = FullMonthWorkingHours(year, month)
        Dim totalHours = Money(row.TotalHours)
        ' A missing total uses the full month's weekday hours. For an invalid year or month that
        ' is also 0, so the ratio, exemption and additional base all become 0.
        If totalHours <= 0D Then totalHours = fullMonthHours
        ' Worked hours above the total are capped at a ratio of 1, and negative values are floored
        ' at 0.
        Dim ratio = If(totalHours > 0D, Math.Min(Math.Max(workedHours / totalHours, 0D), 1D), 0D)
        Dim exemptionBase = Money(ActiveSalarySettings.MonthlyTaxExemption * ratio)
        Dim contributionBase = Money(ActiveSalarySettings.MinimumContributionBase * ratio)
        Dim additionalContributionBase = Math.Max(0D, contributionBase - gross)

        row.ZadPio = Percent(gross, ActiveSalarySettings.PioRate)
        row.DopPio = Percent(additionalContributionBase, ActiveSalarySettings.PioRate)
        row.ZadFzo = Percent(gross, ActiveSalarySettings.HealthRate)
        row.DopFzo = Percent(additionalContributionBase, ActiveSalarySettings.HealthRate)
        row.ZadPovreda = Percent(gross, ActiveSalarySettings.AdditionalHealthRate)
        row.DopPovreda = Percent(additionalContributionBase, ActiveSalarySettings.AdditionalHealthRate)
        row.ZadVrabotuvanje = Percent(gross, ActiveSalarySettings.EmploymentRate)
        row.DopVrabotuvanje = Percent(additionalContributionBase, ActiveSalarySettings.EmploymentRate)
        ' The beneficiran amounts are always set to zero here, whatever the row held before.
        row.ZadBeneficiran = 0D
        row.DopBeneficiran = 0D
        row.DanocnoOslob = exemptionBase

        Dim totalContributions = row.ZadPio + row.DopPio + row.ZadFzo + row.DopFzo +
                                  row.ZadPovreda + row.DopPovreda + row.ZadVrabotuvanje +
                                  row.DopVrabotuvanje + row.ZadBeneficiran + row.DopBeneficiran
        ' Additional contributions reduce both the tax base and net, even though they are computed
        ' on an amount above gross. Example: gross 30000, contributions 8000 and an exemption of
        ' 10000 give a base of 12000. At a rate of 10 the tax is 1200, so net is 20800.
        Dim taxBase = Math.Max(0D, gross - totalContributions - row.DanocnoOslob)
        row.PersonalenDanok = Percent(taxBase, ActiveSalarySettings.PersonalTaxRate)
        row.Neto = Math.Max(0D, gross - totalContributions - row.PersonalenDanok)
        ' Effective net is set to the same value as net.
        row.EfektivnoNeto = row.Neto
    End Sub

    ''' <summary>
    ''' The rate is given in percent, so 10 means ten percent. The result passes through Money like
    ''' every other amount in this calculation.
    ''' </summary>
    Private Shared Function Percent(amount As Decimal, rate As Decimal) As Decimal
        Return Money(amount * rate / 100D)
    End Function

    ''' <summary>
    ''' Counts Monday to Friday in the month and multiplies by DefaultDailyWorkingHours. Holidays
    ''' are not excluded. At 8 hours per day, a month with 22 weekdays gives 176. An invalid year or
    ''' month returns 0.
    ''' </summary>
    Private Shared Function FullMonthWorkingHours(year As Integer, month As Integer) As Decimal
        If year < 1 OrElse month < 1 OrElse month > 12 Then Return 0D
        Dim total As Decimal = 0D
        Dim daysInMonth = Date.DaysInMonth(year, month)
        For day As Integer = 1 To daysInMonth
            Dim d = New Date(year, month, day)
            If d.DayOfWeek <> DayOfWeek.Saturday AndAlso d.DayOfWeek <> DayOfWeek.Sunday Then total += DefaultDailyWorkingHours
        Next
        Return total
    End Function

End Class
