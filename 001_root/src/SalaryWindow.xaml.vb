' Loads employee records for one or more companies, groups them into one row per company, and
' builds a twelve-month salary status list for each row for a chosen year. Each constructor picks
' the data source (an explicit company list, a single company, or a connection) and then calls
' PopulateUi, which runs LoadSalaryView unless loading is deferred. PrepareInitialLoad does the
' same reading and row building but does not bind the grids itself; ApplyPreparedInitialLoad binds
' them afterwards. The shared fields AllEmployees and Companies are replaced on every load, and
' BuildCompanies must run before LoadSalaryStatuses because the status lookup walks the finished
' Companies list.
Imports MySql.Data.MySqlClient
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Xml
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading

Partial Public Class SalaryWindow
  Inherits Window

  Private Const ActiveSalarySettingsKey As String = "active_salary_settings"

  Private ReadOnly SelectedConnection As User_Connection
  Private ReadOnly SelectedCompany As Company
  ''' <summary>
  ''' Set only by the company-list constructor; when it holds at least one company, BuildCompanies
  ''' uses it ahead of SelectedCompany and SelectedConnection.
  ''' </summary>
  Private ReadOnly SourceCompanies As List(Of Company)
  ''' <summary>
  ''' Flat list filled by ReadEmployees and replaced on each load; FilterEmployeesByCompany searches
  ''' it, so it must be loaded before BuildCompanies.
  ''' </summary>
  Private AllEmployees As List(Of Emploeyee_Result) = New List(Of Emploeyee_Result)
  Private Companies As List(Of SalaryCompanyRow) = New List(Of SalaryCompanyRow)
  Private ActiveDetailRows As ObservableCollection(Of SalaryDetailRow)
  Private IsAddingSalaryDetail As Boolean
  Private IsChangingCompanySelection As Boolean
  ''' <summary>
  ''' True only while ApplyPreparedInitialLoad runs; the Finally block clears it even if selecting
  ''' the first company throws.
  ''' </summary>
  Private IsApplyingPreparedInitialLoad As Boolean
  Private ActiveSalarySettings As SalaryActiveSettings = SalaryActiveSettings.Defaults()
  Private ReadOnly JsonTraceEntries As List(Of SalaryJsonTraceEntry) = New List(Of SalaryJsonTraceEntry)()
  Public Property MpinXmlUploadAction As Func(Of String, String, String, Task(Of Boolean))

  Public Sub New()
    InitializeComponent()
    PopulateUi()
  End Sub

  Public Sub New(connection As User_Connection)
    InitializeComponent()
    SelectedConnection = connection
    SelectedCompany = connection?.Company
    PopulateUi()
  End Sub

  Public Sub New(company As Company)
    InitializeComponent()
    SelectedCompany = company
    SelectedConnection = company?.Parent_Connection
    PopulateUi()
  End Sub

  Public Sub New(connection As User_Connection, companies As IEnumerable(Of Company))
    Me.New(connection, companies, False)
  End Sub

  ''' <summary>
  ''' With deferInitialLoad set to True, PopulateUi skips the settings and data load, so the grids
  ''' stay unbound until loading is started elsewhere.
  ''' </summary>
  Public Sub New(connection As User_Connection, companies As IEnumerable(Of Company), deferInitialLoad As Boolean)
    InitializeComponent()
    SelectedConnection = connection
    ' A null company list becomes an empty one, so BuildCompanies falls through to its
    ' SelectedCompany and connection branches.
    SourceCompanies = New List(Of Company)(If(companies, Enumerable.Empty(Of Company)()))
    PopulateUi(Not deferInitialLoad)
  End Sub

  Private Sub SalaryWindow_Loaded(sender As Object, e As RoutedEventArgs)
    FitToWorkArea()
  End Sub

  ''' <summary>
  ''' WindowState is reset to Normal first because a maximized window ignores Left, Top, Width and
  ''' Height; the Max bounds keep later resizing inside the work area, which excludes the taskbar.
  ''' </summary>
  Private Sub FitToWorkArea()
    Dim workArea = SystemParameters.WorkArea
    WindowState = WindowState.Normal
    Left = workArea.Left
    Top = workArea.Top
    Width = workArea.Width
    Height = workArea.Height
    MaxWidth = workArea.Width
    MaxHeight = workArea.Height
  End Sub

  Private Sub PopulateUi(Optional loadSalaryData As Boolean = True)
    ' The year defaults to the current year; the parameterless LoadSalaryStatuses later reads the
    ' year back through ParseYear.
    YearTextBox.Text = DateTime.Now.Year.ToString(CultureInfo.InvariantCulture)
    WindowTitleText.Text = "Finmath B - Плата"
    ApplyTranslations()

    If loadSalaryData Then
      LoadActiveSalarySettings()
      LoadSalaryView()
    End If
  End Sub

  Private Sub ApplyTranslations()
    CreateSalaryButton.Content = Tr("Креирај плата")
    TotalHoursColumn.Header = Tr("Вкупно часови")
    WorkedHoursColumn.Header = Tr("Одработени часови")
    BaseGrossColumn.Header = Tr("Бруто основа")
    CalculatedGrossColumn.Header = Tr("Пресметано бруто")
  End Sub

  Private Shared Function Tr(sourceText As String) As String
    Return TranslateX.TextTranslationData.Translate(sourceText, TranslateX.TranslationManager.CurrentLanguage)
  End Function

  ''' <summary>
  ''' Uses the explicit year and month instead of the text box, and beyond the company steps also
  ''' sets ActiveCompany and prepares its details and totals for that month.
  ''' </summary>
  Private Sub PrepareInitialLoad(year As Integer, month As Integer)
    LoadActiveSalarySettings()
    ResetJsonTrace()
    AllEmployees = New List(Of Emploeyee_Result)()
    Companies = New List(Of SalaryCompanyRow)()

    ' The user of the company's own parent connection is preferred; SelectedConnection's user is
    ' used only when that chain yields Nothing.
    Dim user As User = If(SelectedCompany?.Parent_Connection?.User, SelectedConnection?.User)

    ' With no user both lists stay empty, so ApplyPreparedInitialLoad later shows no company.
    If user Is Nothing Then
      Return
    End If

    AllEmployees = ReadEmployees(user, "read_employees:salary_global")
    NormalizeSalaryFields(AllEmployees)
    BuildCompanies()
    LoadSalaryStatuses(year)

    If Companies.Count > 0 Then
      ActiveCompany = Companies(0)
      ' Settings are loaded a second time here, after ActiveCompany is set and before the details
      ' for that company and month are ensured.
      LoadActiveSalarySettings()
      EnsureSalaryDetails(ActiveCompany, year, month)
      RefreshEmployeeTotalsFromDetails(ActiveCompany, False)
    End If
  End Sub

  Private Sub ApplyPreparedInitialLoad()
    IsApplyingPreparedInitialLoad = True

    Try
      CompaniesGrid.ItemsSource = Companies

      If Companies.Count > 0 Then
        ' Passes True where LoadSalaryView passes False, so the selection step can tell a prepared
        ' load from a direct one.
        SelectCompanyCell(Companies(0), True)
      Else
        DisplayCompany(Nothing, True)
      End If
    Finally
      IsApplyingPreparedInitialLoad = False
    End Try
  End Sub

  Private Sub LoadSalaryView()
    LoadActiveSalarySettings()
    ResetJsonTrace()
    AllEmployees = New List(Of Emploeyee_Result)()
    Companies = New List(Of SalaryCompanyRow)()

    Dim user As User = If(SelectedCompany?.Parent_Connection?.User, SelectedConnection?.User)

    If user Is Nothing Then
      ' With no user the grids are cleared instead of keeping data from an earlier load.
      CompaniesGrid.ItemsSource = Companies
      EmployeesGrid.ItemsSource = Nothing
      SetDetailsItemsSource(Nothing)
      Return
    End If

    AllEmployees = ReadEmployees(user, "read_employees:salary_global")
    NormalizeSalaryFields(AllEmployees)
    BuildCompanies()
    LoadSalaryStatuses()

    CompaniesGrid.ItemsSource = Companies

    If Companies.Count > 0 Then
      SelectCompanyCell(Companies(0), False)
    Else
      DisplayCompany(Nothing, False)
    End If
  End Sub

  ''' <summary>
  ''' Builds one row per company in three modes: the explicit list, the single selected company, or
  ''' the connection alone. In the last mode, when the connection has no Company_ID, rows come from
  ''' the distinct Company_ID values in AllEmployees; for example employees with IDs "A", "B", "A"
  ''' and "" give two rows, A with two employees and B with one.
  ''' </summary>
  Private Sub BuildCompanies()
    If SourceCompanies IsNot Nothing AndAlso SourceCompanies.Count > 0 Then
      For Each company In SourceCompanies
        Dim identifiers = CompanyIdentifiers(company)
        Dim companyId = identifiers.FirstOrDefault()
        ' A company yielding no identifier at all is skipped, since it would have no Company_ID to
        ' key its row.
        If String.IsNullOrWhiteSpace(companyId) Then Continue For

        Dim row As New SalaryCompanyRow With {
          .Company_ID = companyId,
          .Company_IDs = identifiers,
          .Short_Name = CompanyDisplayName(company, companyId),
          .Parent_Company = company
        }
        ApplyCompanySalarySettings(row, company)
        row.Employees = ReadCompanyEmployeesLikeHumanResources(company)
        row.Employees_Count = row.Employees.Count
        Companies.Add(row)
      Next
    ElseIf SelectedCompany IsNot Nothing Then
      ' Unlike the list branch, this row is added even when companyId is Nothing.
      Dim identifiers = CompanyIdentifiers(SelectedCompany)
      Dim companyId = identifiers.FirstOrDefault()
      Dim selectedRow As New SalaryCompanyRow With {
        .Company_ID = companyId,
        .Company_IDs = identifiers,
        .Short_Name = CompanyDisplayName(SelectedCompany, companyId),
        .Parent_Company = SelectedCompany
      }
      ApplyCompanySalarySettings(selectedRow, SelectedCompany)
      selectedRow.Employees = ReadCompanyEmployeesLikeHumanResources(SelectedCompany)
      selectedRow.Employees_Count = selectedRow.Employees.Count
      Companies.Add(selectedRow)
    Else
      Dim companyId = SelectedConnection?.Company_ID

      If Not String.IsNullOrWhiteSpace(companyId) Then
        Dim company As New SalaryCompanyRow With {
          .Company_ID = companyId,
          .Company_IDs = New List(Of String) From {companyId},
          .Short_Name = If(String.IsNullOrWhiteSpace(SelectedConnection.Short_Name), companyId, SelectedConnection.Short_Name)
        }
        ' Connection-only rows take employees from AllEmployees, while the company branches read
        ' staff through company.Staff instead.
        company.Employees = FilterEmployeesByCompany(company.Company_IDs)
        company.Employees_Count = company.Employees.Count
        Companies.Add(company)
        Return
      End If

      For Each companyId In AllEmployees.
        Where(Function(x) Not String.IsNullOrWhiteSpace(x.Company_ID)).
        Select(Function(x) x.Company_ID).
        Distinct()

        Dim company As New SalaryCompanyRow With {
          .Company_ID = companyId,
          .Company_IDs = New List(Of String) From {companyId},
          .Short_Name = companyId
        }
        company.Employees = FilterEmployeesByCompany(company.Company_IDs)
        company.Employees_Count = company.Employees.Count
        Companies.Add(company)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Blank IDs are dropped and the rest are trimmed and deduplicated ignoring case; an employee
  ''' matches when its trimmed Company_ID equals one of them. A null Company_ID becomes "", which
  ''' never matches because blanks were removed.
  ''' </summary>
  Private Function FilterEmployeesByCompany(companyIds As IEnumerable(Of String)) As List(Of Emploeyee_Result)
    Dim ids As List(Of String) = (If(companyIds, Enumerable.Empty(Of String)())).
      Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
      Select(Function(x) x.Trim()).
      Distinct(StringComparer.OrdinalIgnoreCase).
      ToList()

    If ids.Count = 0 Then
      Return New List(Of Emploeyee_Result)()
    End If

    Return AllEmployees.FindAll(Function(x) ids.Contains(If(x.Company_ID, "").Trim(), StringComparer.OrdinalIgnoreCase))
  End Function

  ''' <summary>
  ''' Reuses the company's Staff object, refreshing it with ReadAllUsers, or creates a new one when
  ''' absent, then keeps only units with the Employee role and maps each into an Emploeyee_Result.
  ''' Any exception yields an empty list, so one failing company leaves the others in BuildCompanies
  ''' unaffected.
  ''' </summary>
  Private Function ReadCompanyEmployeesLikeHumanResources(company As Company) As List(Of Emploeyee_Result)
    If company Is Nothing Then
      Return New List(Of Emploeyee_Result)()
    End If

    Try
      If company.Staff Is Nothing Then
        company.Staff = New Staff(company, Nothing)
      Else
        company.Staff.ReadAllUsers()
      End If

      Dim employees = company.Staff.AllUsers.
        FindAll(Function(x) x.Role = User_Role.Employee).
        Select(
          Function(staff As Staff_Unit) As Emploeyee_Result
            Return New Emploeyee_Result With {
              .ID = staff.Connection_ID,
              .User_ID = staff.ID,
              .Name = staff.Name,
              .Surname = staff.Surname,
              .PID = staff.PID,
              .Phone = staff.Phone,
              .Company_ID = staff.Company_ID,
              .Role = staff.Role,
              .Gross_Sallary = If(staff.Gross_Sallary Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(staff.Gross_Sallary.Value)),
              .Working_Hours = If(staff.Work_Hours Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(staff.Work_Hours.GetValueOrDefault())),
              .Position = staff.Position,
              .Start_Date = staff.Employed_From,
              .Contract_Number = staff.Contract_Number,
              .Sifra_Tip_Raboten_Cas = staff.Sifra_Tip_Raboten_Cas,
              .Sifra_Dvizenje = staff.Sifra_Dvizenje,
              .Sifra_Podracno_Zdravstvo = staff.Sifra_Podracno_Zdravstvo,
              .Sifra_Osloboduvanje = staff.Sifra_Osloboduvanje,
              .Nadlezen_Organ_Edb = staff.Nadlezen_Organ_Edb,
              .Danocno_Oslob = staff.Danocno_Oslob,
              .Municipality_Code = staff.Municipality_Code,
              .Bank_Account_Number = staff.Bank_Account_Number
            }
          End Function).
        ToList()

      Return employees
    Catch
      Return New List(Of Emploeyee_Result)()
    End Try
  End Function

  ''' <summary>
  ''' The label is passed through to LoggedGetData; a null result, a failed call or missing employee
  ''' data all produce an empty list rather than Nothing.
  ''' </summary>
  Private Function ReadEmployees(user As User, label As String) As List(Of Emploeyee_Result)
    Dim data_in As New Data_In(user, Operation_Type.ReadEmploeyees)
    Dim data_out As Data_Out = LoggedGetData(data_in, label)

    If data_out Is Nothing OrElse Not data_out.Success OrElse data_out.Employees_Data Is Nothing Then
      Return New List(Of Emploeyee_Result)()
    End If

    NormalizeSalaryFields(data_out.Employees_Data)
    Return data_out.Employees_Data
  End Function

  ''' <summary>
  ''' Order matters: the connection's Company_ID comes first, then the company GUID, then the GUID
  ''' of the connection's company, and BuildCompanies uses the first entry as the row's Company_ID.
  ''' For example "X1", "g" and "G" give ["X1", "g"].
  ''' </summary>
  Private Shared Function CompanyIdentifiers(company As Company) As List(Of String)
    Dim identifiers As New List(Of String)()
    AddIdentifier(identifiers, company?.Parent_Connection?.Company_ID)
    AddIdentifier(identifiers, company?.GUID)
    AddIdentifier(identifiers, company?.Parent_Connection?.Company?.GUID)
    Return identifiers
  End Function

  ''' <summary>
  ''' Blank values are ignored and a value equal to an existing entry ignoring case is not added
  ''' again.
  ''' </summary>
  Private Shared Sub AddIdentifier(identifiers As List(Of String), value As String)
    If String.IsNullOrWhiteSpace(value) Then
      Return
    End If

    If identifiers.Any(Function(x) String.Equals(x, value, StringComparison.OrdinalIgnoreCase)) Then
      Return
    End If

    identifiers.Add(value.Trim())
  End Sub

  Private Shared Function SameCompany(leftCompanyId As String, rightCompanyId As String) As Boolean
    ' Nulls compare as empty strings, so two missing IDs count as the same company.
    Return String.Equals(If(leftCompanyId, "").Trim(), If(rightCompanyId, "").Trim(), StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' Tries Title, then Short_Name, then the parent connection's Short_Name, then Whole_Name, then
  ''' the fallback, and finally a fixed placeholder text.
  ''' </summary>
  Private Shared Function CompanyDisplayName(company As Company, fallback As String) As String
    If company Is Nothing Then
      Return If(String.IsNullOrWhiteSpace(fallback), "(без назив)", fallback)
    End If

    If Not String.IsNullOrWhiteSpace(company.Title) Then
      Return company.Title
    End If

    If Not String.IsNullOrWhiteSpace(company.Short_Name) Then
      Return company.Short_Name
    End If

    If Not String.IsNullOrWhiteSpace(company.Parent_Connection?.Short_Name) Then
      Return company.Parent_Connection.Short_Name
    End If

    If Not String.IsNullOrWhiteSpace(company.Whole_Name) Then
      Return company.Whole_Name
    End If

    If Not String.IsNullOrWhiteSpace(fallback) Then
      Return fallback
    End If

    Return "(без назив)"
  End Function

  Private Sub LoadSalaryStatuses()
    LoadSalaryStatuses(ParseYear())
  End Sub

  ''' <summary>
  ''' All databases are queried in one request, then each company looks up its own list by its
  ''' settings connection's trimmed database name. Months is cleared and refilled with exactly
  ''' twelve entries per company on every call.
  ''' </summary>
  Private Sub LoadSalaryStatuses(year As Integer)
    Dim settingsByDatabase = ReadSalaryStatusSettings(year)

    For Each company In Companies
      Dim salaryData As List(Of System_Setting) = Nothing
      Dim databaseName = If(CompanySettingsConnection(company?.Parent_Company)?.Database, "").Trim()

      If databaseName <> "" Then
        settingsByDatabase.TryGetValue(databaseName, salaryData)
      End If

      ' True whenever the response contained the company's database, even if that database
      ' returned no settings.
      Dim hasSalaryDataForCompany = salaryData IsNot Nothing

      company.Months.Clear()

      For month As Integer = 1 To 12
        Dim detailsKey = SalaryDetailsPeriodKey(company, year, month)
        Dim uploadKey = SalaryUploadPeriodKey(company, year, month)
        ' Only the details lookup permits the internal fallback; the upload lookup passes False.
        Dim detailsSetting = FindSalaryStatusSetting(salaryData, detailsKey, True)
        Dim uploadSetting = FindSalaryStatusSetting(salaryData, uploadKey, False)
        ' A details setting counts only if HasPreparedSalaryData accepts its value, while the
        ' upload status needs just a non-blank value.
        Dim hasSalaryStatus = detailsSetting IsNot Nothing AndAlso HasPreparedSalaryData(detailsSetting.Value)
        Dim hasMpinFileStatus = uploadSetting IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(uploadSetting.Value)
        company.Months.Add(CreateSalaryMonthStatus(month, year, hasSalaryDataForCompany, hasSalaryStatus, hasMpinFileStatus))
      Next
    Next
  End Sub

  ''' <summary>
  ''' Returns an empty dictionary when no company has a database, no user is available, or the
  ''' request fails. Keys are trimmed database names compared ignoring case, matching the lookup in
  ''' LoadSalaryStatuses.
  ''' </summary>
  Private Function ReadSalaryStatusSettings(year As Integer) As Dictionary(Of String, List(Of System_Setting))
    Dim result As New Dictionary(Of String, List(Of System_Setting))(StringComparer.OrdinalIgnoreCase)
    Dim connections = Companies.
      Select(Function(company) CompanySettingsConnection(company?.Parent_Company)).
      Where(Function(connection) connection IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(connection.Database)).
      ToList()

    Dim databases = connections.
      Select(Function(connection) connection.Database.Trim()).
      Distinct(StringComparer.OrdinalIgnoreCase).
      ToList()

    If databases.Count = 0 Then
      Return result
    End If

    ' SelectedConnection is preferred; otherwise the first company settings connection supplies
    ' the user for the request.
    Dim userConnection = If(SelectedConnection, connections.FirstOrDefault())

    If userConnection?.User Is Nothing Then
      Return result
    End If

    Dim data_in As New Data_In(userConnection.User, Operation_Type.Finmath_Salary_Status_List) With {
      .Salary_Status_Request = New Salary_Status_Request_In With {
        .Year = year,
        .Databases = databases
      }
    }
    ' Runs through ExecuteDataRequest with a Nothing second argument instead of the LoggedGetData
    ' path used for employee reads.
    Dim data_out As Data_Out = ExecuteDataRequest(data_in, Nothing)

    If data_out Is Nothing OrElse Not data_out.Success OrElse data_out.Salary_Status_Sources Is Nothing Then
      Return result
    End If

    For Each source In data_out.Salary_Status_Sources
      If source Is Nothing OrElse String.IsNullOrWhiteSpace(source.Database) Then Continue For

      Dim settings As New List(Of System_Setting)()
      If source.Settings IsNot Nothing Then
        For Each setting In source.Settings
          If setting Is Nothing Then Continue For
          settings.Add(New System_Setting With {
            .Section = setting.Section,
            .Key0 = setting.Key0,
            .Value = SalaryStatusSettingValue(setting.Value)
          })
        Next
      End If

      ' If two sources name the same database, ignoring case and surrounding spaces, the later one
      ' replaces the earlier.
      result(source.Database.Trim()) = settings
    Next

    Return result
  End Function

  ''' <summary>
  ''' A null token becomes "", a string token gives its raw text without quotes, and any other token
  ''' gives compact JSON, so the number 5 becomes "5" and an object becomes {"a":1}.
  ''' </summary>
  Private Shared Function SalaryStatusSettingValue(value As Newtonsoft.Json.Linq.JToken) As String
    If value Is Nothing OrElse value.Type = Newtonsoft.Json.Linq.JTokenType.Null Then
      Return ""
    End If

    If value.Type = Newtonsoft.Json.Linq.JTokenType.String Then
      Return value.ToString()
    End If

    Return value.ToString(Newtonsoft.Json.Formatting.None)
  End Function

  ''' <summary>
  ''' A null settings list or a blank key gives Nothing. Keys match ignoring case, and when several
  ''' settings share a key the one with the highest ID wins, so IDs 3 and 7 return the setting with
  ''' ID 7.
  ''' </summary>
  Private Shared Function FindSalaryStatusSetting(settings As IEnumerable(Of System_Setting), key As String, allowInternalFallback As Boolean) As System_Setting
    If settings Is Nothing OrElse String.IsNullOrWhiteSpace(key) Then
      Return Nothing
    End If

    Dim primary = settings.
      Where(Function(setting) setting IsNot Nothing AndAlso String.Equals(setting.Key0, key, StringComparison.OrdinalIgnoreCase)).
      OrderByDescending(Function(setting) setting.ID).
      FirstOrDefault()

    If primary IsNot Nothing OrElse Not allowInternalFallback Then
      Return primary
    End If

    Return settings.
      Where(Function(setting) setting IsNot Nothing AndAlso String.Equals(setting.Key0, key, StringComparison.OrdinalIgnoreCase)).
      OrderByDescending(Function(setting) setting.ID).
      FirstOrDefault()
  End Function

End Class
