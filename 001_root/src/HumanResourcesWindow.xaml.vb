' Lists one company's employees as cards, narrows them by a typed search, shows the clicked card's
' details, and creates or edits employees through an embedded editor. Each constructor stores the
' company and connection, then calls PopulateUi, which fills the header and calls LoadUsers;
' LoadUsers reads the staff and hands them to ApplyEmployeeFilter, which binds the cards. A save
' from the editor goes to RegisterEmployee (two inserts) or UpdateEmployee (two updates), then
' switches back to the cards and reloads. The cards and the editor share one area, and
' ShowEmployeeCards and ShowStaffEditor switch which of them is visible.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Globalization
Imports System.Windows.Markup

Partial Public Class HumanResourcesWindow
    ''' <summary>
    ''' Fills StatusDropdown in PopulateUi, where the first item is preselected.
    ''' </summary>
    Private ReadOnly StatusItems() As String = {"Сите", "Активни", "Архивирани"}
    ''' <summary>
    ''' These three are set only by the constructors; the parameterless one leaves them Nothing, so
    ''' the header uses its fallback texts and LoadUsers produces an empty list.
    ''' </summary>
    Private ReadOnly SelectedConnection As User_Connection
    Private ReadOnly SelectedCompany As Company
    Private ReadOnly IsSelectionMode As Boolean
    ''' <summary>
    ''' The unfiltered list of employee-role staff; LoadUsers replaces it on every call and assigns
    ''' it in every branch, so it is never Nothing.
    ''' </summary>
    Private AllEmployees As New List(Of Staff_Unit)
    ''' <summary>
    ''' Remembered so that clicking another card can clear the highlight on this one, keeping at
    ''' most one card selected.
    ''' </summary>
    Private SelectedEmployeeCard As StaffCard
    Private SelectedEmployee As Staff_Unit

    Public Sub New()
        InitializeComponent()

        PopulateUi()
    End Sub

    Public Sub New(connection As User_Connection, Optional isSelecting As Boolean = False)
        InitializeComponent()

        SelectedConnection = connection
        ' The null-conditional lets a Nothing connection give a Nothing company instead of
        ' throwing.
        SelectedCompany = connection?.Company
        IsSelectionMode = isSelecting

        PopulateUi()
    End Sub

    Public Sub New(company As Company, Optional isSelecting As Boolean = False)
        InitializeComponent()

        SelectedCompany = company
        ' Same as the connection constructor, but the company is given and its Parent_Connection
        ' supplies the connection.
        SelectedConnection = company?.Parent_Connection
        IsSelectionMode = isSelecting

        PopulateUi()
    End Sub

    ''' <summary>
    ''' Each constructor calls this once, so each editor event handler is attached exactly once.
    ''' </summary>
    Private Sub PopulateUi()
        StatusDropdown.ItemsSource = StatusItems
        StatusDropdown.SelectedItem = StatusItems(0)
        AddHandler StaffEditor.CancelRequested, AddressOf StaffEditor_CancelRequested
        AddHandler StaffEditor.SaveRequested, AddressOf StaffEditor_SaveRequested

        ' Title falls back to Short_Name when Title is blank; for example, Title "" and Short_Name
        ' "ABC" give "ABC", and no company gives "".
        Dim companyTitle As String = If(SelectedCompany Is Nothing, "", If(String.IsNullOrWhiteSpace(SelectedCompany.Title), SelectedCompany.Short_Name, SelectedCompany.Title))
        ' If the company gives no name, the connection's Short_Name is used, and then a fixed
        ' default word.
        Dim companyShortName As String = If(String.IsNullOrWhiteSpace(companyTitle), If(String.IsNullOrWhiteSpace(SelectedConnection?.Short_Name), "Фирма", SelectedConnection.Short_Name), companyTitle)
        ' Database name priority: the company's, then the connection's, then "-".
        Dim databaseName As String = If(String.IsNullOrWhiteSpace(SelectedCompany?.Database), If(String.IsNullOrWhiteSpace(SelectedConnection?.Database), "-", SelectedConnection.Database), SelectedCompany.Database)

        WindowTitleText.Text = $"Finmath B - Човечки ресурси - {companyShortName}"
        CompanyNameText.Text = companyShortName
        CompanyMetaText.Text = $"База: {databaseName}"
        ModeText.Text = If(IsSelectionMode, "Избор", "Преглед")

        LoadUsers()
    End Sub

    Private Sub LoadUsers()
        ' Reset first so that a missing company or a failed read shows an empty list, not the
        ' previous one.
        AllEmployees = New List(Of Staff_Unit)()

        If SelectedCompany IsNot Nothing Then
            Try
                If SelectedCompany.Staff Is Nothing Then
                    ' The Staff object is created on first use and kept on the company, so later
                    ' loads reuse it.
                    SelectedCompany.Staff = New Staff(SelectedCompany, Nothing)
                End If

                SelectedCompany.Staff.ReadAllUsers()
                ' FindAll returns a new list with only the Employee role, so later filtering never
                ' changes the company's AllUsers.
                AllEmployees = SelectedCompany.Staff.AllUsers.FindAll(Function(x) x.Role = User_Role.Employee)
            Catch ex As Exception
                ' On failure the list is emptied and the error is shown; ApplyEmployeeFilter still
                ' runs below, so the empty-state text appears.
                AllEmployees = New List(Of Staff_Unit)()
                MessageBox.Show(ex.Message, "Човечки ресурси", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        ApplyEmployeeFilter()
    End Sub

    Private Sub ApplyEmployeeFilter()
        ' The ?. covers a Nothing text box. The text is trimmed and lowercased once, so each field
        ' test below is a lowercase substring check; for example, " Pet " becomes "pet" and
        ' matches a Name of "Petar".
        Dim filterText = (If(FilterTextBox?.Text, String.Empty)).Trim().ToLowerInvariant()
        ' With a blank filter, the full list itself is bound, without a copy.
        Dim filteredEmployees = AllEmployees

        If Not String.IsNullOrWhiteSpace(filterText) Then
            ' A record matches if any one of name, surname, PID or phone contains the text; for
            ' example, "070" matches every phone that contains it.
            filteredEmployees = AllEmployees.FindAll(Function(x)
                                                         Return ContainsSearchText(x.Name, filterText) OrElse
                                                                ContainsSearchText(x.Surname, filterText) OrElse
                                                                ContainsSearchText(x.PID, filterText) OrElse
                                                                ContainsSearchText(x.Phone, filterText)
                                                     End Function)
        End If

        EmployeeCardsControl.ItemsSource = filteredEmployees
        ' The count shows how many cards are displayed after filtering, not the total loaded.
        EmployeeCountText.Text = filteredEmployees.Count.ToString()
        EmptyStateText.Visibility = If(filteredEmployees.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Shared Function ContainsSearchText(value As String, searchText As String) As Boolean
        ' Blank values never match. Lowercasing the value makes the match case-insensitive because
        ' the search text is already lowercase.
        Return Not String.IsNullOrWhiteSpace(value) AndAlso value.ToLowerInvariant().Contains(searchText)
    End Function

    Private Sub FilterTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ApplyEmployeeFilter()
    End Sub

    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        ' Returns to the cards first, leaving the editor without saving, and then reloads from the
        ' server.
        ShowEmployeeCards()
        LoadUsers()
    End Sub

    Private Sub NewEmployeeButton_Click(sender As Object, e As RoutedEventArgs)
        ' A new unit with only the Employee role set; StaffEditor_SaveRequested registers anything
        ' whose ID is not above zero.
        StaffEditor.StaffUnit = New Staff_Unit() With {
            .Role = User_Role.Employee
        }

        ShowStaffEditor()
        ' Set after ShowStaffEditor because that method does not touch ModeText, while
        ' ShowEmployeeCards later restores it.
        ModeText.Text = "Нов"
    End Sub

    Private Sub StaffEditor_CancelRequested(sender As Object, e As RoutedEventArgs)
        ShowEmployeeCards()
    End Sub

    Private Sub StaffCard_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim card = TryCast(sender, StaffCard)

        ' Ignores senders that are not StaffCard and cards that have no StaffUnit.
        If card?.StaffUnit Is Nothing Then
            Return
        End If

        ' The editor gets a copy, so cancelling leaves the card's own object unchanged; saved
        ' changes appear only after the reload.
        StaffEditor.StaffUnit = CloneStaffUnit(card.StaffUnit)

        ShowStaffEditor()
        ModeText.Text = "Едит"
    End Sub

    Private Sub StaffCard_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim card = TryCast(sender, StaffCard)

        If card?.StaffUnit Is Nothing Then
            Return
        End If

        ' Clears the old highlight only when a different card is clicked, so clicking the selected
        ' card again keeps it highlighted.
        If SelectedEmployeeCard IsNot Nothing AndAlso SelectedEmployeeCard IsNot card Then
            SelectedEmployeeCard.IsSelected = False
        End If

        SelectedEmployeeCard = card
        SelectedEmployee = card.StaffUnit
        card.IsSelected = True
        ShowEmployeeDetails(SelectedEmployee)
    End Sub

    Private Sub ShowEmployeeDetails(employee As Staff_Unit)
        If employee Is Nothing Then
            ClearEmployeeDetails()
            Return
        End If

        DetailsNameText.Text = DisplayOrDash(employee.Display_Name)
        DetailsPidText.Text = DisplayOrDash(employee.PID)
        DetailsContactText.Text = DisplayOrDash(employee.Phone)
        ' Salary uses the current culture with two decimals, for example 12345.5 shows as
        ' "12,345.50" under en-US. Work hours drop trailing zeros: 40 shows as "40" and 7.5 as
        ' "7.5". Missing values show the same placeholders that ClearEmployeeDetails uses.
        DetailsGrossSalaryText.Text = If(employee.Gross_Sallary.HasValue, employee.Gross_Sallary.Value.ToString("N2", CultureInfo.CurrentCulture), "0.00")
        DetailsWorkHoursText.Text = If(employee.Work_Hours.HasValue, employee.Work_Hours.Value.ToString("0.##", CultureInfo.CurrentCulture), "0")
        DetailsBankAccountText.Text = DisplayOrDash(employee.Bank_Account_Number)
    End Sub

    Private Sub ClearEmployeeDetails()
        DetailsNameText.Text = "-"
        DetailsPidText.Text = "-"
        DetailsContactText.Text = "-"
        DetailsGrossSalaryText.Text = "0.00"
        DetailsWorkHoursText.Text = "0"
        DetailsBankAccountText.Text = "-"
    End Sub

    ''' <summary>
    ''' Returns the trimmed value, or "-" when it is Nothing, empty or only whitespace.
    ''' </summary>
    Private Shared Function DisplayOrDash(value As String) As String
        If Not String.IsNullOrWhiteSpace(value) Then
            Return value.Trim()
        End If

        Return "-"
    End Function

    Private Sub StaffEditor_SaveRequested(sender As Object, e As RoutedEventArgs)
        ' Any exception from building, validating or the server is shown here, and because
        ' ShowEmployeeCards comes after the save, the editor stays open with its input on failure.
        Try
            Dim employee = StaffEditor.BuildStaffUnit()

            ' A positive ID marks an existing user row, so it is updated; otherwise a new one is
            ' registered.
            If employee.ID > 0 Then
                UpdateEmployee(employee)
            Else
                RegisterEmployee(employee)
            End If

            ShowEmployeeCards()
            LoadUsers()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Нов вработен", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Two inserts in order: the users row first, because its Last_Insert_ID becomes user_id in the
    ''' user_connection row that links the person to the company. If the second insert fails, the
    ''' users row is already stored, and the error text says so.
    ''' </summary>
    Private Sub RegisterEmployee(employee As Staff_Unit)
        If SelectedCompany Is Nothing OrElse SelectedCompany.Parent_Connection Is Nothing Then
            Throw New InvalidOperationException("Нема избрана фирма за регистрација на вработен.")
        End If

        Dim connection = SelectedCompany.Parent_Connection

        If connection.User Is Nothing Then
            Throw New InvalidOperationException("Нема активен корисник за повик кон сервер.")
        End If

        ' At least one of name or surname is required; the other identity fields are optional.
        If String.IsNullOrWhiteSpace(employee.Name) AndAlso String.IsNullOrWhiteSpace(employee.Surname) Then
            Throw New InvalidOperationException("Внеси име или презиме за вработениот.")
        End If

        ' Blank fields are left out of the insert entirely rather than sent as empty strings.
        Dim userColumns As New List(Of Insert_Pair)()
        AddIfNotEmpty(userColumns, "name", employee.Name)
        AddIfNotEmpty(userColumns, "surname", employee.Surname)
        AddIfNotEmpty(userColumns, "pid", employee.PID)
        AddIfNotEmpty(userColumns, "phone", employee.Phone)

        Dim userInsert As New Insert_Data() With {
            .Database = "main_base",
            .Table = "users",
            .List = userColumns
        }

        Dim userResult = Zallavex_Module.Get_Data(New Data_In(connection.User, Operation_Type.Insert) With {.Insert_Data = userInsert}, "")

        ' A success without Last_Insert_ID is treated as a failure, because the link row cannot be
        ' built without it.
        If userResult Is Nothing OrElse Not userResult.Success OrElse Not userResult.Last_Insert_ID.HasValue Then
            Throw New InvalidOperationException(BuildServerError("Неуспешна регистрација на корисник.", userResult))
        End If

        ' company_id comes from the connection, not from SelectedCompany, and the role is sent as
        ' its integer value in invariant culture.
        Dim employeeColumns As New List(Of Insert_Pair) From {
            New Insert_Pair("company_id", connection.Company_ID),
            New Insert_Pair("role", CInt(User_Role.Employee).ToString(CultureInfo.InvariantCulture)),
            New Insert_Pair("user_id", userResult.Last_Insert_ID.Value.ToString(CultureInfo.InvariantCulture))
        }

        If employee.Gross_Sallary.HasValue Then
            ' Invariant culture keeps "." as the decimal separator whatever the UI culture is; for
            ' example, 1234.5 is sent as "1234.5".
            employeeColumns.Add(New Insert_Pair("gross_sallary", employee.Gross_Sallary.Value.ToString(CultureInfo.InvariantCulture)))
        End If

        If employee.Work_Hours.HasValue Then
            employeeColumns.Add(New Insert_Pair("working_hours", employee.Work_Hours.Value.ToString(CultureInfo.InvariantCulture)))
        End If

        AddIfNotEmpty(employeeColumns, "municipality_code", employee.Municipality_Code)
        AddIfNotEmpty(employeeColumns, "bank_account_number", employee.Bank_Account_Number)
        AddIfNotEmpty(employeeColumns, "position", employee.Position)

        If employee.Employed_From.HasValue Then
            employeeColumns.Add(New Insert_Pair("start_date", FormatDateForDatabase(employee.Employed_From.Value)))
        End If

        Dim employeeInsert As New Insert_Data() With {
            .Database = "main_base",
            .Table = "user_connection",
            .List = employeeColumns
        }

        Dim employeeResult = Zallavex_Module.Get_Data(New Data_In(connection.User, Operation_Type.Insert) With {.Insert_Data = employeeInsert}, "")

        If employeeResult Is Nothing OrElse Not employeeResult.Success Then
            Throw New InvalidOperationException(BuildServerError("Корисникот е креиран, но не е поврзан како вработен.", employeeResult))
        End If
    End Sub

    ''' <summary>
    ''' Updates the users row by ID and then the user_connection row by Connection_ID, so both IDs
    ''' must be positive. If the first update fails, the second is not attempted.
    ''' </summary>
    Private Sub UpdateEmployee(employee As Staff_Unit)
        If SelectedCompany Is Nothing OrElse SelectedCompany.Parent_Connection Is Nothing Then
            Throw New InvalidOperationException("Нема избрана фирма за ажурирање на вработен.")
        End If

        Dim connection = SelectedCompany.Parent_Connection

        If connection.User Is Nothing Then
            Throw New InvalidOperationException("Нема активен корисник за повик кон сервер.")
        End If

        If employee.ID <= 0 OrElse employee.Connection_ID <= 0 Then
            Throw New InvalidOperationException("Недостасува ID за ажурирање на вработен.")
        End If

        ' Unlike the insert path, every text field is sent, with Nothing turned into "", so
        ' clearing a field in the editor clears it in the database.
        Dim userColumns As New List(Of Insert_Pair) From {
            New Insert_Pair("name", (If(employee.Name, "")).Trim()),
            New Insert_Pair("surname", (If(employee.Surname, "")).Trim()),
            New Insert_Pair("pid", (If(employee.PID, "")).Trim()),
            New Insert_Pair("phone", (If(employee.Phone, "")).Trim())
        }

        Dim userResult = UpdateMainBase(connection.User, "users", employee.ID, userColumns)

        If userResult Is Nothing OrElse Not userResult.Success Then
            Throw New InvalidOperationException(BuildServerError("Неуспешно ажурирање на корисник.", userResult))
        End If

        ' Text fields here are always sent, but salary, hours and start date are added only when
        ' they have a value, so an empty one leaves the stored value as it is.
        Dim employeeColumns As New List(Of Insert_Pair) From {
            New Insert_Pair("municipality_code", (If(employee.Municipality_Code, "")).Trim()),
            New Insert_Pair("bank_account_number", (If(employee.Bank_Account_Number, "")).Trim()),
            New Insert_Pair("position", (If(employee.Position, "")).Trim())
        }

        If employee.Gross_Sallary.HasValue Then
            employeeColumns.Add(New Insert_Pair("gross_sallary", employee.Gross_Sallary.Value.ToString(CultureInfo.InvariantCulture)))
        End If

        If employee.Work_Hours.HasValue Then
            employeeColumns.Add(New Insert_Pair("working_hours", employee.Work_Hours.Value.ToString(CultureInfo.InvariantCulture)))
        End If

        If employee.Employed_From.HasValue Then
            employeeColumns.Add(New Insert_Pair("start_date", FormatDateForDatabase(employee.Employed_From.Value)))
        End If

        Dim employeeResult = UpdateMainBase(connection.User, "user_connection", employee.Connection_ID, employeeColumns)

        If employeeResult Is Nothing OrElse Not employeeResult.Success Then
            Throw New InvalidOperationException(BuildServerError("Неуспешно ажурирање на вработен.", employeeResult))
        End If
    End Sub

    ''' <summary>
    ''' Builds an update for one table in main_base, with the row chosen by id, and returns the
    ''' server result; it may be Nothing, which callers check.
    ''' </summary>
    Private Shared Function UpdateMainBase(user As User, tableName As String, id As Integer, columns As List(Of Insert_Pair)) As Data_Out
        Dim updateData As New Update_Data() With {
            .Database = "main_base",
            .Tables = New List(Of String) From {tableName},
            .ID = id,
            .Columns = columns
        }

        Return Zallavex_Module.Get_Data(New Data_In(user, Operation_Type.Update) With {.Update_Data = updateData}, "")
    End Function

    Private Shared Function CloneStaffUnit(source As Staff_Unit) As Staff_Unit
        ' A new object with each listed property copied across; edits to it do not touch the
        ' source's own property values.
        Return New Staff_Unit() With {
            .ID = source.ID,
            .Name = source.Name,
            .Surname = source.Surname,
            .PID = source.PID,
            .Phone = source.Phone,
            .Position = source.Position,
            .Connection_ID = source.Connection_ID,
            .Role = source.Role,
            .Gross_Sallary = source.Gross_Sallary,
            .Work_Hours = source.Work_Hours,
            .Municipality_Code = source.Municipality_Code,
            .Bank_Account_Number = source.Bank_Account_Number,
            .Employed_From = source.Employed_From
        }
    End Function

    Private Shared Function FormatDateForDatabase(value As Date) As String
        ' Year, two-digit month and two-digit day joined by hyphens, independent of the UI
        ' culture.
        Return value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AddIfNotEmpty(columns As List(Of Insert_Pair), column As String, value As String)
        ' Whitespace-only values are skipped, and kept values are stored trimmed.
        If Not String.IsNullOrWhiteSpace(value) Then
            columns.Add(New Insert_Pair(column, value.Trim()))
        End If
    End Sub

    Private Shared Function BuildServerError(defaultMessage As String, result As Data_Out) As String
        ' Appends the server's message on a new line when there is one; otherwise only the default
        ' text is returned.
        If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.Message) Then
            Return $"{defaultMessage}{Environment.NewLine}{result.Message}"
        End If

        Return defaultMessage
    End Function

    Private Sub ShowEmployeeCards()
        StaffEditor.Visibility = Visibility.Collapsed
        EmployeeCardsView.Visibility = Visibility.Visible
        ' Restores the mode label that the new and edit paths changed.
        ModeText.Text = If(IsSelectionMode, "Избор", "Преглед")
    End Sub

    Private Sub ShowStaffEditor()
        EmployeeCardsView.Visibility = Visibility.Collapsed
        StaffEditor.Visibility = Visibility.Visible
        ' Moves focus into the editor so the user can type at once.
        StaffEditor.FocusFirstField()
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove is called only on a single press, while the left button is still down as
        ' DragMove needs; double-clicks are not handled here.
        If e.ClickCount <> 2 Then
            DragMove()
        End If
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
