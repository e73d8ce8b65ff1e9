' Handles the partial window's salary-detail rows: it builds, copies and stores per-employee
' detail lines for a company and month, and wires the editing rules for the details and employees
' grids. New rows come either from the employee's own fields or from the last stored detail
' rescaled to another month. Stored rows are read back from a JSON setting keyed by company and
' period. Every committed change in the details grid ends in SaveActiveSalaryDetails, and every
' action on the details grid targets the employee resolved by CurrentSalaryEmployee.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Newtonsoft.Json

Partial Public Class SalaryWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Company whose details are being edited; deleting a detail does nothing while this is
    ''' Nothing.
    ''' </summary>
    Private ActiveCompany As SalaryCompanyRow
    ''' <summary>
    ''' Last employee resolved from the employees grid, kept so detail actions still have a target
    ''' when the grid reports no selection.
    ''' </summary>
    Private ActiveEmployee As Emploeyee_Result
    ''' <summary>
    ''' While set, EmployeesGrid_CellEditEnding ignores commits.
    ''' </summary>
    Private IsCommittingEdit As Boolean

    ''' <summary>
    ''' Rejects months outside 1 to 12 and a missing company. Months is padded to twelve entries
    ''' before the target slot is replaced, so month 7 on a three-entry list first appends entries 4
    ''' through 12, each with False for both flags, then overwrites index 6. A list already longer
    ''' than twelve is not trimmed.
    ''' </summary>
    Private Sub UpdateSalaryMonthStatus(company As SalaryCompanyRow, year As Integer, month As Integer, isPrepared As Boolean, isUploaded As Boolean)
        If company Is Nothing OrElse month < 1 Then
            Return
        End If

        If month > 12 Then
            Return
        End If

        While company.Months.Count < 12
            company.Months.Add(CreateSalaryMonthStatus(company.Months.Count + 1, year, True, False, False))
        End While

        company.Months(month - 1) = CreateSalaryMonthStatus(month, year, True, isPrepared, isUploaded)
        If CompaniesGrid IsNot Nothing Then
            CompaniesGrid.Items.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Prefers ID and falls back to User_ID when ID is 0. A result of 0 means "no key", and
    ''' ReadLastEmployeeDetail treats that as nothing stored.
    ''' </summary>
    Private Shared Function EmployeeDetailKey(employee As Emploeyee_Result) As Integer
        If employee Is Nothing Then
            Return 0
        End If

        If employee.ID <> 0 Then
            Return employee.ID
        End If

        Return employee.User_ID
    End Function

    ''' <summary>
    ''' The start date is clamped up to the first of the period, so an employee who started years
    ''' earlier gets day 1, while one starting mid-month keeps that day. The end is always the
    ''' month's last day, written in invariant "d.MM.yyyy", so day 5 of March renders as 5.03
    ''' followed by the year. Worked hours use the employee's own value when positive, else the
    ''' full-month figure.
    ''' </summary>
    Private Function CreateDefaultSalaryDetail(employee As Emploeyee_Result, month As Integer, year As Integer) As SalaryDetailRow
        Dim daysInPeriod = DateTime.DaysInMonth(year, month)
        Dim detailFrom = If(employee.Start_Date.HasValue, employee.Start_Date.Value, New DateTime(year, month, 1))
        Dim periodStart = New DateTime(year, month, 1)
        Dim fullMonthHours = FullMonthWorkingHours(year, month)
        If detailFrom < periodStart Then
            detailFrom = periodStart
        End If

        Return New SalaryDetailRow() With {
            .Code = If(employee.Position, "").Trim(),
            .From_Date = detailFrom.ToString("d.MM.yyyy", CultureInfo.InvariantCulture),
            .To_Date = New DateTime(year, month, daysInPeriod).ToString("d.MM.yyyy", CultureInfo.InvariantCulture),
            .Hour_Type = If(employee.Sifra_Tip_Raboten_Cas, "").Trim(),
            .Moving = If(employee.Sifra_Dvizenje, "").Trim(),
            .Area_Unit = If(employee.Sifra_Podracno_Zdravstvo, "").Trim(),
            .Freeling = If(employee.Sifra_Osloboduvanje, "").Trim(),
            .Supervisor_Unit = If(employee.Nadlezen_Organ_Edb, "").Trim(),
            .Total_Hours = XmlValue(fullMonthHours),
            .Hours = XmlValue(If(Money(employee.Working_Hours) > 0, Money(employee.Working_Hours), fullMonthHours)),
            .Gross = XmlValue(Money(employee.Gross_Sallary))
        }
    End Function

    ''' <summary>
    ''' Looks up the period setting in the salary settings first and falls back to the internal
    ''' settings. It then deserializes the JSON, finds the entry whose EmployeeKey matches, and
    ''' returns its last non-null detail.
    ''' </summary>
    Private Function ReadLastEmployeeDetail(salaryCompany As SalaryCompanyRow, employee As Emploeyee_Result, year As Integer, month As Integer) As SalaryDetailRow
        Dim parentCompany As Company = salaryCompany?.Parent_Company
        Dim employeeKey As Integer = EmployeeDetailKey(employee)
        If parentCompany Is Nothing OrElse employeeKey = 0 Then
            Return Nothing
        End If

        Try
            Dim settingName = SalaryDetailsPeriodKey(salaryCompany, year, month)
            Dim setting = ReadSalarySetting(parentCompany, settingName)
            If setting Is Nothing Then
                setting = ReadInternalSetting(parentCompany, settingName)
            End If

            If setting Is Nothing OrElse String.IsNullOrWhiteSpace(setting.Value) Then
                Return Nothing
            End If

            Dim storage = JsonConvert.DeserializeObject(Of SalaryDetailsStorage)(setting.Value)
            Dim employeeDetails = storage?.Employees?.FirstOrDefault(Function(item) item.EmployeeKey = employeeKey)
            Return employeeDetails?.Details?.LastOrDefault(Function(detail) detail IsNot Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the codes and gross from a source row into a new manual row covering the whole target
    ''' month. Worked hours keep the source's worked-to-total ratio: a source with 80 of 160 hours
    ''' gives 0.5, and a 176-hour month then gets 88.
    ''' </summary>
    Private Shared Function CreateSalaryDetailForMonth(source As SalaryDetailRow, year As Integer, month As Integer) As SalaryDetailRow
        Dim detailFrom = New DateTime(year, month, 1)
        Dim detailTo = New DateTime(year, month, DateTime.DaysInMonth(year, month))
        Dim fullMonthHours = FullMonthWorkingHours(year, month)
        Dim totalHours = Money(source?.Total_Hours)
        Dim workedHours = Money(source?.Hours)
        ' The ratio is clamped to 0 to 1, so hours above the total cap at a full month. With no
        ' positive total, any positive worked hours count as a full month and anything else as
        ' zero.
        Dim proportion = If(totalHours > 0,
                            Math.Min(Math.Max(workedHours / totalHours, 0D), 1D),
                            If(workedHours > 0, 1D, 0D))
        Return New SalaryDetailRow() With {
            .IsManual = True,
            .PeriodYear = year,
            .PeriodMonth = month,
            .Code = If(source?.Code, ""),
            .Contract = If(source?.Contract, ""),
            .From_Date = detailFrom.ToString("d.MM.yyyy", CultureInfo.InvariantCulture),
            .To_Date = detailTo.ToString("d.MM.yyyy", CultureInfo.InvariantCulture),
            .Hour_Type = If(source?.Hour_Type, ""),
            .Moving = If(source?.Moving, ""),
            .Area_Unit = If(source?.Area_Unit, ""),
            .Freeling = If(source?.Freeling, ""),
            .Supervisor_Unit = If(source?.Supervisor_Unit, ""),
            .Total_Hours = XmlValue(fullMonthHours),
            .Hours = If(source Is Nothing, "", XmlValue(Math.Round(fullMonthHours * proportion, 0, MidpointRounding.AwayFromZero))),
            .Gross = If(source?.Gross, "")
        }
    End Function

    ''' <summary>
    ''' Cancels the menu when no employee can be resolved, so its commands never run without a
    ''' target. Otherwise the header shows the employee.
    ''' </summary>
    Private Sub DetailsGrid_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        Dim employee = CurrentSalaryEmployee()

        If employee Is Nothing Then
            e.Handled = True
            If DetailsGrid.ContextMenu IsNot Nothing Then
                DetailsGrid.ContextMenu.IsOpen = False
            End If
            Return
        End If

        SelectedEmployeeMenuHeader.Header = EmployeeLabel(employee)
    End Sub

    ''' <summary>
    ''' A live grid selection wins and is remembered. Without one, the previously remembered
    ''' employee is returned, which is Nothing until some selection has been seen.
    ''' </summary>
    Private Function CurrentSalaryEmployee() As Emploeyee_Result
        Dim gridEmployee = SelectedEmployeeFromGrid()
        If gridEmployee IsNot Nothing Then
            ActiveEmployee = gridEmployee
            Return gridEmployee
        End If

        Return ActiveEmployee
    End Function

    ''' <summary>
    ''' The first selected cell's row item is checked before SelectedItem, so cell-selection mode,
    ''' where SelectedItem may be empty, still resolves an employee.
    ''' </summary>
    Private Function SelectedEmployeeFromGrid() As Emploeyee_Result
        If EmployeesGrid.SelectedCells IsNot Nothing AndAlso EmployeesGrid.SelectedCells.Count > 0 Then
            Dim cellEmployee = TryCast(EmployeesGrid.SelectedCells(0).Item, Emploeyee_Result)
            If cellEmployee IsNot Nothing Then
                Return cellEmployee
            End If
        End If

        Return TryCast(EmployeesGrid.SelectedItem, Emploeyee_Result)
    End Function

    ''' <summary>
    ''' Removes the details grid's current row, not the right-clicked one if they differ, from the
    ''' employee's list and persists the result.
    ''' </summary>
    Private Sub DeleteDetailMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim employee = CurrentSalaryEmployee()
        Dim clickedDetail As SalaryDetailRow = TryCast(DetailsGrid.CurrentItem, SalaryDetailRow)
        If ActiveCompany Is Nothing OrElse employee Is Nothing OrElse clickedDetail Is Nothing Then
            Return
        End If

        GetEmployeeDetails(ActiveCompany, employee).Remove(clickedDetail)
        SaveActiveSalaryDetails()
    End Sub

    ''' <summary>
    ''' Tags every non-null row with the period. Rows without a positive total get the full-month
    ''' hours. Rows that already have one only raise a change notification so their proportional
    ''' values are recomputed.
    ''' </summary>
    Private Shared Sub StampSalaryDetailsPeriod(details As IEnumerable(Of SalaryDetailRow), year As Integer, month As Integer)
        If details Is Nothing Then
            Return
        End If

        For Each detail In details
            If detail Is Nothing Then
                Continue For
            End If

            detail.PeriodYear = year
            detail.PeriodMonth = month
            If Money(detail.Total_Hours) <= 0 Then
                detail.Total_Hours = XmlValue(FullMonthWorkingHours(year, month))
            Else
                detail.NotifyProportionalCalculationChanged()
            End If
        Next
    End Sub

    ''' <summary>
    ''' True for Nothing or when every code, hours and gross text is blank. The dates and
    ''' Total_Hours are not checked, so a row holding only those still counts as empty.
    ''' </summary>
    Private Shared Function IsEmptyAutoDetail(detail As SalaryDetailRow) As Boolean
        Return detail Is Nothing OrElse
               (String.IsNullOrWhiteSpace(detail.Code) AndAlso
                String.IsNullOrWhiteSpace(detail.Contract) AndAlso
                String.IsNullOrWhiteSpace(detail.Hour_Type) AndAlso
                String.IsNullOrWhiteSpace(detail.Moving) AndAlso
                String.IsNullOrWhiteSpace(detail.Area_Unit) AndAlso
                String.IsNullOrWhiteSpace(detail.Freeling) AndAlso
                String.IsNullOrWhiteSpace(detail.Supervisor_Unit) AndAlso
                String.IsNullOrWhiteSpace(detail.Hours) AndAlso
                String.IsNullOrWhiteSpace(detail.Gross))
    End Function

    ''' <summary>
    ''' Cancelled edits are ignored. Saving is queued on the dispatcher because CellEditEnding fires
    ''' before the edited value reaches the bound row, and saving immediately would store the old
    ''' value.
    ''' </summary>
    Private Sub DetailsGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If e.EditAction <> DataGridEditAction.Commit Then
            Return
        End If

        Dispatcher.BeginInvoke(Sub() SaveActiveSalaryDetails())
    End Sub

    ''' <summary>
    ''' Delete clears the single current cell instead of the row. Marking the event handled keeps
    ''' the DataGrid's own Delete handling from running.
    ''' </summary>
    Private Sub DetailsGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Delete Then
            Return
        End If

        Dim detail As SalaryDetailRow = TryCast(DetailsGrid.CurrentItem, SalaryDetailRow)
        If detail Is Nothing OrElse DetailsGrid.CurrentColumn Is Nothing Then
            Return
        End If

        ' The two date columns are matched by header and are never cleared this way.
        Dim header = TryCast(DetailsGrid.CurrentColumn.Header, String)
        If String.Equals(header, "од", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(header, "до", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim changed As Boolean
        ' The hour and gross columns are matched by column reference first. Any other column falls
        ' back to header-text matching.
        If Object.ReferenceEquals(DetailsGrid.CurrentColumn, TotalHoursColumn) Then
            detail.Total_Hours = ""
            changed = True
        ElseIf Object.ReferenceEquals(DetailsGrid.CurrentColumn, WorkedHoursColumn) Then
            detail.Hours = ""
            changed = True
        ElseIf Object.ReferenceEquals(DetailsGrid.CurrentColumn, BaseGrossColumn) Then
            detail.Gross = ""
            changed = True
        Else
            changed = ClearDetailsGridCell(detail, header)
        End If

        ' Nothing is committed or saved when no field was recognised.
        If Not changed Then
            Return
        End If

        ' The commit comes before the refresh so a cell still in edit mode does not write its old
        ' text back over the cleared value.
        DetailsGrid.CommitEdit(DataGridEditingUnit.Cell, True)
        DetailsGrid.Items.Refresh()
        SaveActiveSalaryDetails()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Headers are trimmed and lower-cased before matching, and several columns accept more than
    ''' one header spelling. An unknown header returns False and leaves the row untouched.
    ''' </summary>
    Private Shared Function ClearDetailsGridCell(detail As SalaryDetailRow, header As String) As Boolean
        Select Case If(header, "").Trim().ToLowerInvariant()
            Case "шифра"
                detail.Code = ""
                Return True
            Case "дог"
                detail.Contract = ""
                Return True
            Case "час"
                detail.Hour_Type = ""
                Return True
            Case "движ"
                detail.Moving = ""
                Return True
            Case "п. здр"
                detail.Area_Unit = ""
                Return True
            Case "осл."
                detail.Freeling = ""
                Return True
            Case "н. орг"
                detail.Supervisor_Unit = ""
                Return True
            Case "вкупно часови", "total hours"
                detail.Total_Hours = ""
                Return True
            Case "одработени часови", "hours worked", "часови"
                detail.Hours = ""
                Return True
            Case "бруто основа", "gross basis", "бруто"
                detail.Gross = ""
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Allows only digits and checks the text as it would look after the keystroke, with any
    ''' selected text replaced. A blank result is let through.
    ''' </summary>
    Private Sub DetailDayTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim box As TextBox = TryCast(sender, TextBox)
        If box Is Nothing OrElse Not e.Text.All(Function(ch) Char.IsDigit(ch)) Then
            e.Handled = True
            Return
        End If

        Dim futureText = box.Text.Remove(box.SelectionStart, box.SelectionLength).Insert(box.SelectionStart, e.Text)
        If String.IsNullOrWhiteSpace(futureText) Then
            Return
        End If

        Dim detail As SalaryDetailRow = TryCast(box.DataContext, SalaryDetailRow)
        Dim dayNumber As Integer
        If detail Is Nothing OrElse Not Integer.TryParse(futureText, dayNumber) Then
            e.Handled = True
            Return
        End If

        ' Values above the row's MaxPeriodDay are blocked, for example typing 5 after 3 when the
        ' maximum is 30. A two-character value below 1, such as 00, is also blocked, while a lone
        ' 0 is still allowed as a step toward 05.
        If dayNumber > detail.MaxPeriodDay() OrElse (futureText.Length = 2 AndAlso dayNumber < 1) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Blocks any typed text that is not all digits.
    ''' </summary>
    Private Sub DetailIntegerTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        If Not e.Text.All(Function(ch) Char.IsDigit(ch)) Then
            e.Handled = True
        End If
    End Sub

    Private Sub DetailDecimalTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim box As TextBox = TryCast(sender, TextBox)
        If box Is Nothing Then
            e.Handled = True
            Return
        End If

        ' A typed comma is turned into a dot before checking, so either key works as the
        ' separator.
        Dim inputText = e.Text.Replace(","c, "."c)
        If Not inputText.All(Function(ch) Char.IsDigit(ch) OrElse ch = "."c) Then
            e.Handled = True
            Return
        End If

        Dim futureText = box.Text.Remove(box.SelectionStart, box.SelectionLength).Insert(box.SelectionStart, inputText)
        ' Both separators are counted because the existing text may already hold a comma. Typing a
        ' separator after 12.5 is therefore refused, as is a leading dot.
        If futureText.Count(Function(ch) ch = "."c OrElse ch = ","c) > 1 OrElse futureText.StartsWith(".", StringComparison.Ordinal) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Resolves the clicked cell from the event's original source. By header, it opens the matching
    ''' code list sorted by code, with the current value preselected.
    ''' </summary>
    Private Sub DetailsGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        Dim detail As SalaryDetailRow = TryCast(cell?.DataContext, SalaryDetailRow)
        If cell Is Nothing OrElse detail Is Nothing Then
            Return
        End If

        Dim header = TryCast(cell.Column?.Header, String)
        Dim entries As List(Of SalaryCodeListEntry)
        Dim selected As SalaryCodeListEntry
        If String.Equals(header, "шифра", StringComparison.OrdinalIgnoreCase) Then
            entries = SalaryCodeLists.VidStaz.OrderBy(Function(entry) entry.Code).ToList()
            selected = ShowSalaryCodePicker("Вид на стаж", entries, detail.Code)
            ' Cancelling the picker returns Nothing and leaves the row and storage unchanged.
            If selected Is Nothing Then Return
            detail.Code = selected.Code
        ElseIf String.Equals(header, "час", StringComparison.OrdinalIgnoreCase) Then
            entries = SalaryCodeLists.RabotniCasovi.OrderBy(Function(entry) entry.Code).ToList()
            selected = ShowSalaryCodePicker("Работен час", entries, detail.Hour_Type)
            If selected Is Nothing Then Return
            detail.Hour_Type = selected.Code
        ElseIf String.Equals(header, "движ", StringComparison.OrdinalIgnoreCase) Then
            entries = SalaryCodeLists.SifriDvizenje.OrderBy(Function(entry) entry.Code).ToList()
            selected = ShowSalaryCodePicker("Шифра движење", entries, detail.Moving)
            If selected Is Nothing Then Return
            detail.Moving = selected.Code
        ElseIf String.Equals(header, "п. здр", StringComparison.OrdinalIgnoreCase) Then
            entries = SalaryCodeLists.PlaviKartoni.OrderBy(Function(entry) entry.Code).ToList()
            selected = ShowSalaryCodePicker("Подрачно здравство", entries, detail.Area_Unit)
            If selected Is Nothing Then Return
            detail.Area_Unit = selected.Code
        ElseIf String.Equals(header, "осл.", StringComparison.OrdinalIgnoreCase) Then
            entries = SalaryCodeLists.Osloboduvanja.OrderBy(Function(entry) entry.Code).ToList()
            selected = ShowSalaryCodePicker("Ослободување", entries, detail.Freeling)
            If selected Is Nothing Then Return
            detail.Freeling = selected.Code
        ElseIf String.Equals(header, "н. орг", StringComparison.OrdinalIgnoreCase) Then
            entries = SalaryCodeLists.NadlezniOrgani.OrderBy(Function(entry) entry.Code).ToList()
            selected = ShowSalaryCodePicker("Надлежен орган", entries, detail.Supervisor_Unit)
            If selected Is Nothing Then Return
            detail.Supervisor_Unit = selected.Code
        Else
            Return
        End If

        ' Reached only after a code was chosen, so the save and the Handled flag apply only to
        ' real changes.
        SaveActiveSalaryDetails()
        e.Handled = True
    End Sub

    Private Sub ImportPreviousMonthDetailsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Превземањето од минатиот месец ќе го поврземе откако detail ставките ќе ги зачувуваме во база.",
                        "Плата", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub EmployeesGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        ' Only commits outside an IsCommittingEdit pass are handled, and only for text-box columns
        ' with a simple binding path, whose path names the employee field.
        If IsCommittingEdit OrElse e.EditAction <> DataGridEditAction.Commit Then
            Return
        End If

        Dim employee = TryCast(e.Row.Item, Emploeyee_Result)
        Dim column = TryCast(e.Column, DataGridBoundColumn)
        Dim columnBinding = TryCast(column?.Binding, Binding)
        Dim field = columnBinding?.Path?.Path
        Dim editor = TryCast(e.EditingElement, TextBox)
        If employee Is Nothing OrElse String.IsNullOrWhiteSpace(field) OrElse editor Is Nothing Then
            Return
        End If

        ' Handling is queued until the edit has finished. The editor and field are captured now
        ' because the event arguments are not used afterwards.
        Dispatcher.BeginInvoke(Sub() HandleEmployeeCellEditEnded(employee, field, editor))
    End Sub

    ''' <summary>
    ''' Reacts only to the municipality column and offers municipalities sorted by description, then
    ''' by code.
    ''' </summary>
    Private Sub EmployeesGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim cell As DataGridCell = FindVisualParent(Of DataGridCell)(TryCast(e.OriginalSource, DependencyObject))
        Dim employee As Emploeyee_Result = TryCast(cell?.DataContext, Emploeyee_Result)
        If cell Is Nothing OrElse employee Is Nothing OrElse
           Not Object.ReferenceEquals(cell.Column, MunicipalityColumn) Then
            Return
        End If

        Dim entries = SalaryCodeLists.Opstini.OrderBy(Function(entry) entry.Description).ThenBy(Function(entry) entry.Code).ToList()
        Dim selected = ShowSalaryCodePicker("Изберете општина", entries, employee.Municipality_Code)
        If selected Is Nothing Then
            Return
        End If

        ' The in-memory employee and the grid change only when UpdateEmployeeField returns True,
        ' so a failed update leaves the shown value as it was.
        If UpdateEmployeeField(employee, "Municipality_Code", selected.Code) Then
            employee.Municipality_Code = selected.Code
            EmployeesGrid.Items.Refresh()
        End If

        e.Handled = True
    End Sub

End Class
