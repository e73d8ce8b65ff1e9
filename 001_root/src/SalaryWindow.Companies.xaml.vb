' Drives the companies grid of the salary window and reads and writes per-company salary settings.
' Settings are stored as rows of a "my_settings" table, keyed by section and key0. ReadSetting
' builds a filtered read request, and SaveSetting first calls ReadSetting and then updates the row
' it found or inserts a new one; every request goes through ExecuteDataRequest. Mouse handlers on
' the grid select month cells, company rows or the settings dialog, and they hand the chosen row
' to DisplayCompany. Shared helpers decide whether stored salary JSON holds prepared data and what
' state a month shows.
Imports System.Globalization
Imports System.IO
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MailKit.Net.Imap
Imports MailKit.Security
Imports MimeKit
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class SalaryWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Blank text gives False, and so does text that fails to deserialize, because any exception is
    ''' caught. Corrupt stored JSON therefore counts as "not prepared" and does not raise an error.
    ''' </summary>
    Private Shared Function HasPreparedSalaryData(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        Try
            Return HasPreparedSalaryData(JsonConvert.DeserializeObject(Of SalaryDetailsStorage)(value))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prepared means at least one employee has at least one non-null detail that is either manual
    ''' or not an empty auto detail. Null storage, a null employee list, null employees and null
    ''' detail lists all count as having nothing.
    ''' </summary>
    Private Shared Function HasPreparedSalaryData(storage As SalaryDetailsStorage) As Boolean
        If storage?.Employees Is Nothing Then
            Return False
        End If
        Return storage.Employees.Any(
            Function(employee As SalaryEmployeeDetailsStorage)
                If employee?.Details IsNot Nothing Then
                    Return employee.Details.Any(Function(detail As SalaryDetailRow) detail IsNot Nothing AndAlso (detail.IsManual OrElse Not IsEmptyAutoDetail(detail)))
                End If
                Return False
            End Function)
    End Function

    ''' <summary>
    ''' When status is unknown the result is always Empty. Otherwise Uploaded beats Preparation,
    ''' which beats MissingPastMonth. AndAlso binds tighter than OrElse, so "past" means an earlier
    ''' year, or the same year with an earlier month. Example: in month 7 of the current year, month
    ''' 5 with nothing prepared gives MissingPastMonth, while month 7 itself stays Empty.
    ''' </summary>
    Private Shared Function CreateSalaryMonthStatus(month As Integer, year As Integer, statusKnown As Boolean, isPrepared As Boolean, isUploaded As Boolean) As SalaryMonthStatus
        Dim state As SalaryMonthState = SalaryMonthState.Empty
        If statusKnown Then
            If isUploaded Then
                state = SalaryMonthState.Uploaded
            ElseIf isPrepared Then
                state = SalaryMonthState.Preparation
            ElseIf year < DateTime.Today.Year OrElse year = DateTime.Today.Year AndAlso month < DateTime.Today.Month Then
                state = SalaryMonthState.MissingPastMonth
            End If
        End If
        Return New SalaryMonthStatus With {.Month = month, .State = state}
    End Function

    ''' <summary>
    ''' Rewrites the employee objects in place, so every listed amount field that is zero or missing
    ''' ends up holding Nothing.
    ''' </summary>
    Private Sub NormalizeSalaryFields(employees As List(Of Emploeyee_Result))
        For Each employee As Emploeyee_Result In employees
            employee.Zadolzitelno_PIO = EmptyZero(employee.Zadolzitelno_PIO)
            employee.Dopolnitelno_PIO = EmptyZero(employee.Dopolnitelno_PIO)
            employee.Zadolzitelno_FZO = EmptyZero(employee.Zadolzitelno_FZO)
            employee.Dopolnitelno_FZO = EmptyZero(employee.Dopolnitelno_FZO)
            employee.Zadolzitelno_Povreda = EmptyZero(employee.Zadolzitelno_Povreda)
            employee.Dopolnitelno_Povreda = EmptyZero(employee.Dopolnitelno_Povreda)
            employee.Zadolzitelno_Vrabotuvanje = EmptyZero(employee.Zadolzitelno_Vrabotuvanje)
            employee.Dopolnitelno_Vrabotuvanje = EmptyZero(employee.Dopolnitelno_Vrabotuvanje)
            employee.Zadolzitelno_Beneficiran = EmptyZero(employee.Zadolzitelno_Beneficiran)
            employee.Dopolnitelno_Beneficiran = EmptyZero(employee.Dopolnitelno_Beneficiran)
            employee.Personalen_Danok = EmptyZero(employee.Personalen_Danok)
            employee.Neto_Iznos = EmptyZero(employee.Neto_Iznos)
            employee.Efektivno_Neto_Iznos = EmptyZero(employee.Efektivno_Neto_Iznos)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for Nothing, DBNull, or any value whose text parses as decimal zero, such as
    ''' "0" or "0.00". Parsing uses the current culture. Nonzero and non-numeric values come back
    ''' unchanged.
    ''' </summary>
    Private Shared Function EmptyZero(value As Object) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return Nothing
        End If
        Dim parsed As Decimal
        If Decimal.TryParse(value.ToString(), parsed) AndAlso parsed = 0D Then
            Return Nothing
        End If
        Return value
    End Function

    ''' <summary>
    ''' A Nothing company still reaches DisplayCompany, so the display is cleared. Otherwise the
    ''' first column's cell becomes the single selected cell before the company is shown.
    ''' </summary>
    Private Sub SelectCompanyCell(company As SalaryCompanyRow, Optional dataPrepared As Boolean = False)
        If company Is Nothing Then
            DisplayCompany(Nothing, dataPrepared)
            Return
        End If
        If CompaniesGrid.Columns.Count > 0 Then
            CompaniesGrid.CurrentCell = New DataGridCellInfo(company, CompaniesGrid.Columns(0))
            CompaniesGrid.SelectedCells.Clear()
            CompaniesGrid.SelectedCells.Add(CompaniesGrid.CurrentCell)
        End If
        DisplayCompany(company, dataPrepared)
    End Sub

    ''' <summary>
    ''' While IsApplyingPreparedInitialLoad is set, current-cell changes do not call DisplayCompany.
    ''' An item that is not a SalaryCompanyRow is shown as Nothing.
    ''' </summary>
    Private Sub CompaniesGrid_CurrentCellChanged(sender As Object, e As EventArgs)
        If Not IsApplyingPreparedInitialLoad Then
            DisplayCompany(TryCast(CompaniesGrid.CurrentItem, SalaryCompanyRow), False)
        End If
    End Sub

    ''' <summary>
    ''' A non-blank string code on the company wins. If there is none, a positive numeric code is
    ''' used as invariant text; for example, a blank SifraVidObvrznik with
    ''' Type_of_Obligator_for_Settlement = 3 gives "3". Anything else gives "".
    ''' </summary>
    Private Shared Sub ApplyCompanySalarySettings(row As SalaryCompanyRow, company As Company)
        If row IsNot Nothing AndAlso company IsNot Nothing Then
            row.SifraVidObvrznik = FirstNonEmpty(company.SifraVidObvrznik, If(company.Type_of_Obligator_for_Settlement > 0, company.Type_of_Obligator_for_Settlement.ToString(CultureInfo.InvariantCulture), ""))
            row.SifraVidObvrska = FirstNonEmpty(company.SifraVidObvrska, If(company.Type_of_Obligation > 0, company.Type_of_Obligation.ToString(CultureInfo.InvariantCulture), ""))
        End If
    End Sub

    ''' <summary>
    ''' Returns the first value that is not whitespace, trimmed, or "" when none qualifies or no
    ''' values are passed.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
        For Each value As String In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next
        Return ""
    End Function

    Private Shared Function CompanySettingsConnection(company As Company) As User_Connection
        If company Is Nothing Then
            Return Nothing
        End If
        Return company.Settings_Connection()
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value stays inside the quoted literal of a filter string; for
    ''' example, O'Neil becomes O''Neil. Nothing becomes "".
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The cursor is touched only on the dispatcher thread, because Mouse.OverrideCursor belongs to
    ''' the UI thread. The Finally block restores the previous cursor even when Get_Data throws.
    ''' With no connection, an empty server address is passed.
    ''' </summary>
    Private Function ExecuteDataRequest(request As Data_In, Optional connection As User_Connection = Nothing) As Data_Out
        Dim onUiThread As Boolean = Dispatcher.CheckAccess()
        Dim previousCursor As Cursor = Nothing
        If onUiThread Then
            previousCursor = Mouse.OverrideCursor
        End If
        Try
            If onUiThread Then
                Mouse.OverrideCursor = Cursors.Wait
            End If
            Return Zallavex_Module.Get_Data(request, If(connection?.Server_Address, ""))
        Finally
            If onUiThread Then
                Mouse.OverrideCursor = previousCursor
            End If
        End Try
    End Function

    Private Function ReadInternalSetting(company As Company, key As String) As System_Setting
        Return ReadSetting(company, "internal", key)
    End Function

    Private Function ReadSalarySetting(company As Company, key As String) As System_Setting
        Return ReadSetting(company, "salary", key)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no connection, the key or section is blank, the request fails,
    ''' or no row comes back. Ordering by id descending with limit 1 picks the newest row when a
    ''' section/key pair has duplicates.
    ''' </summary>
    Private Function ReadSetting(company As Company, section As String, key As String) As System_Setting
        Dim connection As User_Connection = CompanySettingsConnection(company)
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(key) Then
            Return Nothing
        End If
        Dim sectionName As String = If(section, "").Trim()
        If sectionName = "" Then
            Return Nothing
        End If
        Dim table As New Table_To_Read With {
            .Database_Name = connection.Database,
            .Table_Name = "my_settings",
            .Filter = String.Format("section='{0}' and key0='{1}'", SqlText(sectionName), SqlText(key)),
            .Order = "id desc",
            .Limit = "1"
        }
        Dim request As New Data_In(connection.User, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {table}}
        Dim response As Data_Out = ExecuteDataRequest(request, connection)
        If Not response.Success OrElse response.Tables_Data Is Nothing OrElse response.Tables_Data.Count = 0 Then
            Return Nothing
        End If
        ' The table data may arrive as an array, of which only the first element is used, or as a
        ' single object. JToken.Parse throws on invalid JSON, and that exception is not caught
        ' here.
        Dim token As JToken = JToken.Parse(response.Tables_Data(0).Data.ToString())
        Dim row As JObject = Nothing
        If token.Type = JTokenType.Array Then
            For Each child As JToken In token.Children()
                row = TryCast(child, JObject)
                Exit For
            Next
        ElseIf token.Type = JTokenType.Object Then
            row = TryCast(token, JObject)
        End If
        If row Is Nothing Then
            Return Nothing
        End If
        Dim setting As New System_Setting()
        ' Both name casings are listed, although TokenText already compares names without regard
        ' to case.
        setting.ID = TokenInt(row, "ID", "id")
        setting.Section = TokenText(row, "Section", "section")
        setting.Key0 = TokenText(row, "Key0", "key0")
        setting.Value = TokenText(row, "Value", "value")
        Return setting
    End Function

    ''' <summary>
    ''' Tries each candidate name in order and takes the first property whose name matches without
    ''' regard to case. A missing or null-valued property moves on to the next candidate. String
    ''' tokens are returned as raw text; other tokens are returned as compact JSON, so the number 42
    ''' gives "42". The result is "" when nothing matches.
    ''' </summary>
    Private Shared Function TokenText(row As JObject, ParamArray candidateNames As String()) As String
        If row Is Nothing Then
            Return ""
        End If
        For Each candidate As String In candidateNames
            Dim value As JToken = Nothing
            For Each prop As JProperty In row.Properties()
                If String.Equals(prop.Name, candidate, StringComparison.OrdinalIgnoreCase) Then
                    value = prop.Value
                    Exit For
                End If
            Next
            If value IsNot Nothing AndAlso value.Type <> JTokenType.Null Then
                If value.Type = JTokenType.String Then
                    Return value.ToString()
                End If
                Return value.ToString(Formatting.None)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns 0 when the property is missing or not an integer. SaveSetting treats an ID of 0 as
    ''' "no existing row".
    ''' </summary>
    Private Shared Function TokenInt(row As JObject, ParamArray names As String()) As Integer
        Dim parsed As Integer
        If Integer.TryParse(TokenText(row, names), parsed) Then
            Return parsed
        End If
        Return 0
    End Function

    Private Sub SaveInternalSetting(company As Company, key As String, value As String)
        SaveSetting(company, "internal", key, value)
    End Sub

    Private Sub SaveSalarySetting(company As Company, key As String, value As String)
        SaveSetting(company, "salary", key, value)
    End Sub

    ''' <summary>
    ''' Works as an upsert. If ReadSetting finds a row with a positive ID, that row's section, key0
    ''' and value are overwritten; otherwise a new row is inserted. A Nothing value is stored as "".
    ''' Either failing request throws an Exception carrying the server message, so callers must
    ''' handle save errors.
    ''' </summary>
    Private Sub SaveSetting(company As Company, section As String, key As String, value As String)
        Dim connection As User_Connection = CompanySettingsConnection(company)
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(key) Then
            Return
        End If
        Dim sectionName As String = If(section, "").Trim()
        If sectionName = "" Then
            Return
        End If
        Dim text As String = If(value, "")
        Dim existing As System_Setting = ReadSetting(company, sectionName, key)
        If existing IsNot Nothing AndAlso existing.ID > 0 Then
            Dim update As New Update_Data With {
                .Database = connection.Database,
                .Tables = New List(Of String) From {"my_settings"},
                .ID = existing.ID,
                .Columns = New List(Of Insert_Pair) From {New Insert_Pair("section", sectionName), New Insert_Pair("key0", key), New Insert_Pair("value", text)}
            }
            Dim request As New Data_In(connection.User, Operation_Type.Update) With {.Update_Data = update}
            Dim response As Data_Out = ExecuteDataRequest(request, connection)
            If Not response.Success Then
                Throw New Exception(response.Message)
            End If
        Else
            Dim insert As New Insert_Data With {
                .Database = connection.Database,
                .Table = "my_settings",
                .List = New List(Of Insert_Pair) From {New Insert_Pair("section", sectionName), New Insert_Pair("key0", key), New Insert_Pair("value", text)}
            }
            Dim request As New Data_In(connection.User, Operation_Type.Insert) With {.Insert_Data = insert}
            Dim response As Data_Out = ExecuteDataRequest(request, connection)
            If Not response.Success Then
                Throw New Exception(response.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For the two known keys, the in-memory company is updated before saving. The text code is
    ''' always set, but the numeric field changes only when the text parses, so "A1" keeps the
    ''' previous number. Other keys are only persisted. Every value goes to the "internal" section
    ''' under the company-specific key.
    ''' </summary>
    Private Sub SaveCompanySalarySetting(companyRow As SalaryCompanyRow, key As String, value As String)
        Dim company As Company = companyRow?.Parent_Company
        If company Is Nothing OrElse String.IsNullOrWhiteSpace(key) Then
            Return
        End If
        Dim text As String = If(value, "").Trim()
        If key = "type_of_obligator_for_settlement" Then
            company.SifraVidObvrznik = text
            Dim parsed As Integer
            If Integer.TryParse(text, parsed) Then
                company.Type_of_Obligator_for_Settlement = parsed
            End If
        ElseIf key = "type_of_obligation" Then
            company.SifraVidObvrska = text
            Dim parsed As Integer
            If Integer.TryParse(text, parsed) Then
                company.Type_of_Obligation = parsed
            End If
        End If
        SaveInternalSetting(company, CompanySettingKey(company, key), text)
    End Sub

    ''' <summary>
    ''' Internal login types get a per-company key; for example, key "type_of_obligation" for
    ''' company ID 12 becomes "type_of_obligation / 12". All other companies share the bare key.
    ''' </summary>
    Private Shared Function CompanySettingKey(company As Company, key As String) As String
        If company IsNot Nothing AndAlso company.Login_Type IsNot Nothing AndAlso company.Login_Type.IsInternal Then
            Return String.Format("{0} / {1}", key, company.ID)
        End If
        Return key
    End Function

    ''' <summary>
    ''' The checks run in order. A click on a month cell selects that exact cell, shows the company,
    ''' clears the employee selection and consumes the event. A double click on any other cell opens
    ''' the settings. A single click selects the row's first column.
    ''' </summary>
    Private Sub CompaniesGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        Dim company As SalaryCompanyRow = TryCast(row?.Item, SalaryCompanyRow)
        If company Is Nothing Then
            Return
        End If
        Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        If IsMonthCell(cell) Then
            CompaniesGrid.CurrentCell = New DataGridCellInfo(company, cell.Column)
            CompaniesGrid.SelectedCells.Clear()
            CompaniesGrid.SelectedCells.Add(CompaniesGrid.CurrentCell)
            DisplayCompany(company, False)
            ClearEmployeeSelection()
            e.Handled = True
            Return
        End If
        If e.ClickCount >= 2 Then
            OpenCompanySalarySettings(company)
            e.Handled = True
            Return
        End If
        SelectCompanyCell(company, False)
        ' The event is marked handled only when the clicked cell is missing or read-only, so the
        ' grid does not apply its own selection over SelectCompanyCell. Clicks on editable cells
        ' pass through so editing can still begin.
        If cell Is Nothing OrElse cell.Column Is Nothing OrElse cell.Column.IsReadOnly Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Uses CurrentItem rather than the clicked row, and it acts only when the click landed inside
    ''' a cell.
    ''' </summary>
    Private Sub CompaniesGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        Dim company As SalaryCompanyRow = TryCast(CompaniesGrid.CurrentItem, SalaryCompanyRow)
        If cell IsNot Nothing AndAlso company IsNot Nothing Then
            OpenCompanySalarySettings(company)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A column counts as a month column only when its header is a string that parses to an integer
    ''' from 1 to 12. Headers that are not strings never qualify.
    ''' </summary>
    Private Shared Function IsMonthCell(cell As DataGridCell) As Boolean
        If cell Is Nothing OrElse cell.Column Is Nothing Then
            Return False
        End If
        Dim month As Integer
        Return Integer.TryParse(TryCast(cell.Column.Header, String), month) AndAlso month >= 1 AndAlso month <= 12
    End Function

    ''' <summary>
    ''' Resolves the file name against the application's base directory, independent of the current
    ''' working directory.
    ''' </summary>
    Private Shared Function MpinResourcePath(fileName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fileName)
    End Function
End Class
