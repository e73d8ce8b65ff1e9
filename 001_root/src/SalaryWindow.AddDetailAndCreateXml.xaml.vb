' Partial code-behind for the salary window with two asynchronous button and menu handlers. One
' adds a blank salary detail row for the current employee, building it on a background thread,
' then refreshing totals and saving. The other turns the active company's imported employees into
' MPIN XML. It refreshes and applies company settings, checks the source data and then the XML
' against a schema, and either hands the XML to an upload callback or shows it. Each handler
' guards against re-entry while its awaits are pending.
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows.Documents
Imports Newtonsoft.Json
Imports System.Xml

Partial Public Class SalaryWindow
    Inherits Window

    ''' <summary>
    ''' Fallback settings kept as Decimal literals, so arithmetic on them avoids binary
    ''' floating-point rounding.
    ''' </summary>
    Private Const DefaultPioRate As Decimal = 18.8D
    Private Const DefaultFzoRate As Decimal = 7.5D
    Private Const DefaultPovredaRate As Decimal = 0.5D
    Private Const DefaultVrabotuvanjeRate As Decimal = 1.2D
    Private Const DefaultPersonalTaxRate As Decimal = 10D
    Private Const DefaultMonthlyTaxExemption As Decimal = 10932D
    Private Const DefaultDailyWorkingHours As Decimal = 8D

    Private Async Sub AddBlankDetailMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' The handler is Async Sub, so a second click can arrive while the Await below is pending;
        ' this flag drops it, and Finally clears it even on the early Return.
        If IsAddingSalaryDetail Then
            Return
        End If

        IsAddingSalaryDetail = True
        Try
            Dim targetEmployee = CurrentSalaryEmployee()
            If ActiveCompany Is Nothing OrElse targetEmployee Is Nothing Then
                Return
            End If

            ' Company and employee are captured before the Await because ActiveCompany may change
            ' while the background build runs.
            Dim targetCompany As SalaryCompanyRow = ActiveCompany
            Dim targetMonth As Integer = SelectedMonthOrCurrent()
            Dim targetYear As Integer = ParseYear()
            Dim targetDate As New Date(targetYear, targetMonth, 1)
            ' targetDate is always the 1st, so for January 2024 this yields 1 December 2023.
            ' AddMonths handles the year rollover.
            Dim previousMonthDate As Date = targetDate.AddMonths(-1)
            Dim newDetail As SalaryDetailRow = Await Task.Run(Function() BuildBlankSalaryDetailForMonth(targetCompany, targetEmployee, previousMonthDate, _municipalitiesFromDb))

            Dim details = GetEmployeeDetails(targetCompany, targetEmployee)
            ' The row built from the previous month's date is re-dated to the selected year and
            ' month before it is appended.
            details.Add(CreateSalaryDetailForMonth(newDetail, targetYear, targetMonth))

            ' The employee is compared by key rather than by reference. The grid is updated only
            ' if the user still views the same company and employee, but totals and the save below
            ' always run.
            Dim targetIsCurrentView As Boolean = ReferenceEquals(ActiveCompany, targetCompany) AndAlso EmployeeDetailKey(ActiveEmployee) = EmployeeDetailKey(targetEmployee)
            RefreshEmployeeTotalsFromDetails(targetCompany, targetIsCurrentView)
            SaveSalaryDetails(targetCompany, targetYear, targetMonth)

            If targetIsCurrentView Then
                SetDetailsItemsSource(details)
                ' Puts the cursor on the new last row in the first column, so the user can start
                ' editing it.
                DetailsGrid.CurrentCell = New DataGridCellInfo(details.LastOrDefault(), DetailsGrid.Columns.FirstOrDefault())
            End If
        Finally
            IsAddingSalaryDetail = False
        End Try
    End Sub

    Private Async Sub CreateXmlButton_Click(sender As Object, e As RoutedEventArgs)
        ' Disabled against repeat clicks; every exit path, including the Finally, turns it back
        ' on.
        Dim button As Button = TryCast(sender, Button)
        If button IsNot Nothing Then
            button.IsEnabled = False
        End If

        If ActiveCompany Is Nothing Then
            MessageBox.Show("Избери фирма за која треба да се креира MPIN XML.", "Плата", MessageBoxButton.OK, MessageBoxImage.Information)
            If button IsNot Nothing Then
                button.IsEnabled = True
            End If
            Return
        End If

        ' Only employees flagged FromCSV = True go into the XML.
        Dim importedEmployees = ActiveCompany.Employees.Where(Function(item) item.FromCSV = True).ToList()
        If importedEmployees.Count = 0 Then
            MessageBox.Show("Избраната фирма нема вработени за MPIN XML.", "Плата", MessageBoxButton.OK, MessageBoxImage.Information)
            If button IsNot Nothing Then
                button.IsEnabled = True
            End If
            Return
        End If

        Try
            Dim year As Integer = ParseYear()
            Dim month As Integer = SelectedMonthOrCurrent()
            Dim targetCompany As SalaryCompanyRow = ActiveCompany
            ' Awaited first so that ApplyCompanySalarySettings works on the refreshed values.
            Await Task.Run(Sub() SalaryCompanySettingsWindow.RefreshPersistedValues(targetCompany))

            ApplyCompanySalarySettings(targetCompany, targetCompany.Parent_Company)

            Dim validationErrors = ValidateMpinSourceData(targetCompany, importedEmployees, year, month)
            If validationErrors.Count > 0 Then
                ' Lists at most 40 problems. With 55 errors, 40 lines are shown, followed by "...
                ' уште 15 ставки".
                MessageBox.Show("MPIN XML не е креиран бидејќи недостасуваат податоци:" & Environment.NewLine & Environment.NewLine &
                                String.Join(Environment.NewLine, validationErrors.Take(40)) &
                                If(validationErrors.Count > 40, Environment.NewLine & $"... уште {validationErrors.Count - 40} ставки", ""), "Плата", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return
            End If

            Dim xmlPayload As String = BuildMpinXml(targetCompany, importedEmployees, year, month)
            ' An empty or whitespace result means the XML passed the schema check.
            Dim xsdValidationMessage As String = ValidateMpinXml(xmlPayload)
            If String.IsNullOrWhiteSpace(xsdValidationMessage) Then
                If MpinXmlUploadAction IsNot Nothing Then
                    ' Falls back to PID only when Tax_Number is Nothing; an empty Tax_Number is
                    ' kept. DigitsOnly then filters the chosen value.
                    Dim authorizedPerson As String = targetCompany.Parent_Company?.Tax_Number
                    If authorizedPerson Is Nothing Then
                        authorizedPerson = targetCompany.Parent_Company?.PID
                    End If

                    ' The month is marked uploaded only when the callback reports True.
                    If Await MpinXmlUploadAction(xmlPayload, DigitsOnly(authorizedPerson), targetCompany.Short_Name) Then
                        MarkSalaryMonthUploaded(targetCompany, year, month)
                    End If
                Else
                    MessageBox.Show($"MPIN XML е креиран и XSD проверката помина успешно:{Environment.NewLine}{xmlPayload}", "Плата", MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            Else
                MessageBox.Show($"MPIN XML е креиран, но XSD проверката врати забелешки:{Environment.NewLine}{xsdValidationMessage}{Environment.NewLine}{xmlPayload}", "Плата", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            ' Any exception from building, validating or uploading ends up here as an error box.
            MessageBox.Show(ex.Message, "Плата", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            If button IsNot Nothing Then
                button.IsEnabled = True
            End If
        End Try
    End Sub

End Class
