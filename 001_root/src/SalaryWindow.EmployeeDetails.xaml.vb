' Code-behind for the salary window's company, employee and salary-detail panels. Picking a
' company through DisplayCompany loads that period's stored detail rows into the company's
' EmployeeDetails dictionary, recomputes each employee's totals and resets the employee selection.
' Picking an employee binds that employee's detail collection to DetailsGrid, and
' SetDetailsItemsSource watches those rows so that edits queue a totals refresh on the dispatcher.
' Saving serializes every employee's rows to JSON under a per-period settings key and updates the
' month's status. The IsChangingCompanySelection flag keeps the grid selection handlers quiet
' while the company switch rebuilds the grids.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class SalaryWindow
    Inherits Window

    ''' <summary>
    ''' Builds a flat Button style in code: a Border named ButtonBorder holds a centred
    ''' ContentPresenter, and triggers lighten the border's background on hover and press. isPrimary
    ''' only chooses between two fixed colour sets.
    ''' </summary>
    Private Shared Function CreatePickerButtonStyle(isPrimary As Boolean) As Style
        Dim backgroundColor As Color = If(isPrimary, Color.FromRgb(123, 227, 190), Color.FromRgb(86, 34, 38))
        Dim hoverColor As Color = If(isPrimary, Color.FromRgb(142, 238, 205), Color.FromRgb(104, 42, 47))
        Dim borderColor As Color = If(isPrimary, Color.FromRgb(123, 227, 190), Color.FromRgb(132, 57, 63))
        Dim textColor As Color = If(isPrimary, Color.FromRgb(10, 23, 32), Color.FromRgb(255, 235, 235))

        Dim buttonTemplate As New ControlTemplate(GetType(Button))
        Dim buttonBorder As New FrameworkElementFactory(GetType(Border))
        buttonBorder.Name = "ButtonBorder"
        ' The template uses fixed brushes instead of TemplateBinding, so a Background or
        ' BorderBrush set later on a button does not change how it looks.
        buttonBorder.SetValue(Border.BackgroundProperty, New SolidColorBrush(backgroundColor))
        buttonBorder.SetValue(Border.BorderBrushProperty, New SolidColorBrush(borderColor))
        buttonBorder.SetValue(Border.BorderThicknessProperty, New Thickness(1))
        buttonBorder.SetValue(Border.CornerRadiusProperty, New CornerRadius(0))

        Dim presenter As New FrameworkElementFactory(GetType(ContentPresenter))
        presenter.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
        presenter.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center)
        ' The foreground is set on the presenter directly, so the content text keeps this colour
        ' even if the button's Foreground is changed.
        presenter.SetValue(TextElement.ForegroundProperty, New SolidColorBrush(textColor))
        buttonBorder.AppendChild(presenter)
        buttonTemplate.VisualTree = buttonBorder

        Dim hoverTrigger As New Trigger With {.Property = UIElement.IsMouseOverProperty, .Value = True}
        ' The setter targets "ButtonBorder" by name, which has to match the Name given to the
        ' factory above.
        hoverTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(hoverColor), "ButtonBorder"))
        buttonTemplate.Triggers.Add(hoverTrigger)

        Dim pressedTrigger As New Trigger With {.Property = ButtonBase.IsPressedProperty, .Value = True}
        pressedTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(hoverColor), "ButtonBorder"))
        buttonTemplate.Triggers.Add(pressedTrigger)

        Dim buttonStyle As New Style(GetType(Button))
        buttonStyle.Setters.Add(New Setter(Control.TemplateProperty, buttonTemplate))
        buttonStyle.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(backgroundColor)))
        buttonStyle.Setters.Add(New Setter(Control.BorderBrushProperty, New SolidColorBrush(borderColor)))
        buttonStyle.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(textColor)))
        buttonStyle.Setters.Add(New Setter(Control.FontSizeProperty, 14.0R))
        buttonStyle.Setters.Add(New Setter(Control.FontWeightProperty, FontWeights.SemiBold))
        buttonStyle.Setters.Add(New Setter(FrameworkElement.CursorProperty, Cursors.Hand))
        buttonStyle.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(1)))
        Return buttonStyle
    End Function

    ''' <summary>
    ''' Checks source itself first, so it is returned when it is already a T; otherwise it walks up
    ''' VisualTreeHelper parents and returns Nothing at the root. VisualTreeHelper.GetParent expects
    ''' Visual or Visual3D elements.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(source As DependencyObject) As T
        Dim current As DependencyObject = source
        While Not current Is Nothing
            Dim result = TryCast(current, T)
            If Not result Is Nothing Then
                Return result
            End If
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the passed company, matched by reference, ends up with IsActive set; passing Nothing
    ''' clears every flag and empties both grids. With dataPrepared True the caller has already
    ''' loaded settings, details and totals, so that work is skipped.
    ''' </summary>
    Private Sub DisplayCompany(company As SalaryCompanyRow, Optional dataPrepared As Boolean = False)
        For Each item In Companies
            item.IsActive = ReferenceEquals(item, company)
        Next

        ActiveCompany = company
        If ActiveCompany Is Nothing Then
            ActiveEmployee = Nothing
            EmployeesGrid.ItemsSource = Nothing
            SetDetailsItemsSource(Nothing)
            UpdateDetailsTitle()
            SelectedCompanyText.Text = "Избери фирма"
            EmployeeMetaText.Text = "Вработените ќе се прикажат по избор на фирма"
            Return
        End If

        ' Suppresses the employee grid's selection handlers while ItemsSource is swapped and the
        ' selection is cleared, so those changes do not pick an employee by accident.
        IsChangingCompanySelection = True
        Try
            If Not dataPrepared Then
                LoadActiveSalarySettings()
                EnsureSalaryDetails(ActiveCompany)
                ' The grid is not refreshed here because its ItemsSource is replaced on the next
                ' line.
                RefreshEmployeeTotalsFromDetails(ActiveCompany, False)
            End If
            EmployeesGrid.ItemsSource = ActiveCompany.Employees
            ClearEmployeeSelection()
        Finally
            ' The flag is cleared later through the dispatcher instead of right away. Selection
            ' events raised synchronously, and dispatcher work queued ahead of this callback at
            ' the same or higher priority, still see it set.
            Dispatcher.BeginInvoke(Sub()
                                       IsChangingCompanySelection = False
                                   End Sub)
        End Try

        SelectedCompanyText.Text = ActiveCompany.Short_Name
        EmployeeMetaText.Text = $"{ActiveCompany.Employees_Count} вработени"
    End Sub

    ''' <summary>
    ''' Resets the current cell and the selected cells as well as SelectedItem on both grids,
    ''' because the employee grid also responds to cell selection changes.
    ''' </summary>
    Private Sub ClearEmployeeSelection()
        ActiveEmployee = Nothing
        EmployeesGrid.SelectedItem = Nothing
        EmployeesGrid.CurrentCell = New DataGridCellInfo
        EmployeesGrid.SelectedCells.Clear()
        SetDetailsItemsSource(Nothing)
        DetailsGrid.SelectedItem = Nothing
        DetailsGrid.CurrentCell = New DataGridCellInfo
        DetailsGrid.SelectedCells.Clear()
        UpdateDetailsTitle()
    End Sub

    ''' <summary>
    ''' This handler and the cell handler below share the same logic. A selection that resolves to
    ''' no employee leaves the previously active employee displayed.
    ''' </summary>
    Private Sub EmployeesGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If IsChangingCompanySelection Then
            Return
        End If

        Dim employee = SelectedEmployeeFromGrid()
        If Not employee Is Nothing Then
            ActiveEmployee = employee
            DisplayEmployeeDetails(ActiveEmployee)
        End If
    End Sub

    Private Sub EmployeesGrid_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs)
        If IsChangingCompanySelection Then
            Return
        End If

        Dim employee = SelectedEmployeeFromGrid()
        If Not employee Is Nothing Then
            ActiveEmployee = employee
            DisplayEmployeeDetails(ActiveEmployee)
        End If
    End Sub

    ''' <summary>
    ''' Binds the collection stored for the employee, not a copy, so edits in DetailsGrid go
    ''' straight into company.EmployeeDetails and are saved from there.
    ''' </summary>
    Private Sub DisplayEmployeeDetails(employee As Emploeyee_Result)
        If ActiveCompany Is Nothing OrElse employee Is Nothing Then
            SetDetailsItemsSource(Nothing)
            Return
        End If

        SetDetailsItemsSource(GetEmployeeDetails(ActiveCompany, employee))
        UpdateDetailsTitle()
    End Sub

    ''' <summary>
    ''' Moves the change subscriptions from the old collection and its rows to the new one. If this
    ''' were skipped, edits to rows of a previously shown employee would keep queuing refreshes.
    ''' Null rows are skipped, and passing Nothing only unsubscribes.
    ''' </summary>
    Private Sub SetDetailsItemsSource(rows As ObservableCollection(Of SalaryDetailRow))
        If Not ActiveDetailRows Is Nothing Then
            RemoveHandler ActiveDetailRows.CollectionChanged, AddressOf ActiveDetailRows_CollectionChanged
            For Each row In ActiveDetailRows
                If Not row Is Nothing Then
                    RemoveHandler row.PropertyChanged, AddressOf ActiveDetailRow_PropertyChanged
                End If
            Next
        End If

        ActiveDetailRows = rows

        If Not ActiveDetailRows Is Nothing Then
            AddHandler ActiveDetailRows.CollectionChanged, AddressOf ActiveDetailRows_CollectionChanged
            For Each row In ActiveDetailRows
                If Not row Is Nothing Then
                    AddHandler row.PropertyChanged, AddressOf ActiveDetailRow_PropertyChanged
                End If
            Next
        End If

        DetailsGrid.ItemsSource = rows
    End Sub

    ''' <summary>
    ''' Keeps row subscriptions in step with adds and removes, then queues a refresh because a row
    ''' count change alters the sums.
    ''' </summary>
    Private Sub ActiveDetailRows_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If Not e.OldItems Is Nothing Then
            For Each item In e.OldItems
                Dim row = TryCast(item, SalaryDetailRow)
                If Not row Is Nothing Then
                    RemoveHandler row.PropertyChanged, AddressOf ActiveDetailRow_PropertyChanged
                End If
            Next
        End If

        If Not e.NewItems Is Nothing Then
            For Each item In e.NewItems
                Dim row = TryCast(item, SalaryDetailRow)
                If Not row Is Nothing Then
                    AddHandler row.PropertyChanged, AddressOf ActiveDetailRow_PropertyChanged
                End If
            Next
        End If

        QueueEmployeeTotalsRefresh()
    End Sub

    ''' <summary>
    ''' Only properties that feed days, hours or gross trigger a refresh; other edits are ignored.
    ''' </summary>
    Private Sub ActiveDetailRow_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "From_Date", "To_Date", "From_Day", "To_Day", "Days_Of_Service", "Total_Hours", "Hours", "Gross"
                QueueEmployeeTotalsRefresh()
        End Select
    End Sub

    ''' <summary>
    ''' Deferring the refresh lets the current edit or collection change finish first. Each call
    ''' queues its own refresh, and ActiveCompany is read when the callback runs, not when it was
    ''' queued.
    ''' </summary>
    Private Sub QueueEmployeeTotalsRefresh()
        Dispatcher.BeginInvoke(Sub()
                                   If Not ActiveCompany Is Nothing Then
                                       RefreshEmployeeTotalsFromDetails(ActiveCompany, True)
                                   End If
                               End Sub)
    End Sub

    ''' <summary>
    ''' Returns early when the title text element is not available. The month is zero-padded, so
    ''' month 3 shows as "03." followed by the year, and the company and employee parts are left out
    ''' when they are blank.
    ''' </summary>
    Private Sub UpdateDetailsTitle()
        If DetailsTitleText Is Nothing Then Return

        Dim companyName As String = If(ActiveCompany?.Short_Name, "").Trim()
        Dim employeeName As String = If(ActiveEmployee Is Nothing, "", EmployeeLabel(ActiveEmployee)).Trim()
        Dim monthYearText As String = $"{SelectedMonthOrCurrent().ToString("00", CultureInfo.InvariantCulture)}.{ParseYear().ToString(CultureInfo.InvariantCulture)}"
        If companyName = "" Then
            DetailsTitleText.Text = $"Детали - {monthYearText}"
        ElseIf employeeName = "" Then
            DetailsTitleText.Text = $"Детали - {companyName} - {monthYearText}"
        Else
            DetailsTitleText.Text = $"Детали - {companyName} - {employeeName} - {monthYearText}"
        End If
    End Sub

    Private Sub EnsureSalaryDetails(company As SalaryCompanyRow)
        EnsureSalaryDetails(company, ParseYear(), SelectedMonthOrCurrent())
    End Sub

    ''' <summary>
    ''' Details are reloaded only when the period key differs from the one already stored on the
    ''' company, so calling this again for the same period keeps any unsaved edits. Every employee
    ''' with a nonzero key then gets at least an empty collection.
    ''' </summary>
    Private Sub EnsureSalaryDetails(company As SalaryCompanyRow, year As Integer, month As Integer)
        If company Is Nothing Then Return
        Dim periodKey = SalaryDetailsPeriodKey(company, year, month)
        If Not String.Equals(company.EmployeeDetailsPeriodKey, periodKey, StringComparison.Ordinal) Then
            ' Cleared before loading so rows from the previous period never stay, even when the
            ' load below finds nothing or fails.
            company.EmployeeDetails.Clear()
            LoadSalaryDetails(company, year, month)
            company.EmployeeDetailsPeriodKey = periodKey
        End If

        For Each employee In company.Employees
            Dim key = EmployeeDetailKey(employee)
            If key <> 0 AndAlso Not company.EmployeeDetails.ContainsKey(key) Then
                company.EmployeeDetails(key) = New ObservableCollection(Of SalaryDetailRow)()
            End If
        Next
    End Sub

    Private Function GetEmployeeDetails(company As SalaryCompanyRow, employee As Emploeyee_Result) As ObservableCollection(Of SalaryDetailRow)
        Dim key = EmployeeDetailKey(employee)
        ' An employee with key 0 gets a new collection that is not stored, so rows added to it are
        ' neither totalled nor saved.
        If key = 0 Then Return New ObservableCollection(Of SalaryDetailRow)()

        If Not company.EmployeeDetails.ContainsKey(key) Then
            company.EmployeeDetails(key) = New ObservableCollection(Of SalaryDetailRow)()
        End If
        Return company.EmployeeDetails(key)
    End Function

    ''' <summary>
    ''' Companies whose parent is not an internal login share one key per period, such as
    ''' "salary_details / &lt;year&gt; / 03". Internal ones add an owner segment: the parent ID when
    ''' it is positive, otherwise Company_ID.
    ''' </summary>
    Private Function SalaryDetailsPeriodKey(company As SalaryCompanyRow, year As Integer, month As Integer) As String
        If company Is Nothing OrElse company.Parent_Company Is Nothing OrElse company.Parent_Company.Login_Type Is Nothing OrElse Not company.Parent_Company.Login_Type.IsInternal Then
            Return $"salary_details / {year.ToString(CultureInfo.InvariantCulture)} / {month.ToString("00", CultureInfo.InvariantCulture)}"
        End If

        Dim ownerId As String = If(company?.Company_ID, "")
        If company.Parent_Company.ID > 0 Then
            ownerId = company.Parent_Company.ID.ToString(CultureInfo.InvariantCulture)
        End If
        Return $"salary_details / {ownerId} / {year.ToString(CultureInfo.InvariantCulture)} / {month.ToString("00", CultureInfo.InvariantCulture)}"
    End Function

    ''' <summary>
    ''' Builds the same key structure as SalaryDetailsPeriodKey but with the salary_upload_status
    ''' prefix, so both settings for a period are keyed alike.
    ''' </summary>
    Private Function SalaryUploadPeriodKey(company As SalaryCompanyRow, year As Integer, month As Integer) As String
        If company Is Nothing OrElse company.Parent_Company Is Nothing OrElse company.Parent_Company.Login_Type Is Nothing OrElse Not company.Parent_Company.Login_Type.IsInternal Then
            Return $"salary_upload_status / {year.ToString(CultureInfo.InvariantCulture)} / {month.ToString("00", CultureInfo.InvariantCulture)}"
        End If

        Dim ownerId As String = If(company?.Company_ID, "")
        If company.Parent_Company.ID > 0 Then
            ownerId = company.Parent_Company.ID.ToString(CultureInfo.InvariantCulture)
        End If
        Return $"salary_upload_status / {ownerId} / {year.ToString(CultureInfo.InvariantCulture)} / {month.ToString("00", CultureInfo.InvariantCulture)}"
    End Function

    Private Sub LoadSalaryDetails(company As SalaryCompanyRow, year As Integer, month As Integer)
        Dim parentCompany = company?.Parent_Company
        If parentCompany Is Nothing Then Return

        Dim periodKey = SalaryDetailsPeriodKey(company, year, month)
        ' Tries the salary setting first and falls back to the internal setting under the same
        ' key.
        Dim setting = ReadSalarySetting(parentCompany, periodKey)
        If setting Is Nothing Then
            setting = ReadInternalSetting(parentCompany, periodKey)
        End If
        If setting Is Nothing OrElse String.IsNullOrWhiteSpace(setting.Value) Then Return

        Dim storage As SalaryDetailsStorage = Nothing
        Try
            storage = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SalaryDetailsStorage)(setting.Value)
        Catch
            Return
        End Try
        If storage Is Nothing OrElse storage.Employees Is Nothing Then Return

        For Each employeeStorage In storage.Employees
            ' Rows are keyed by Employee_ID, or User_ID when that is 0; entries with both 0 are
            ' dropped, and a later entry with the same key replaces an earlier one.
            Dim key As Integer = If(employeeStorage.Employee_ID <> 0, employeeStorage.Employee_ID, employeeStorage.User_ID)
            If key = 0 Then Continue For
            Dim details = If(employeeStorage.Details, New List(Of SalaryDetailRow))
            ' Manual rows are always kept, but automatic rows that IsEmptyAutoDetail reports as
            ' empty are discarded on load.
            Dim cleanDetails = details.Where(Function(detail) detail IsNot Nothing AndAlso (detail.IsManual OrElse Not IsEmptyAutoDetail(detail))).ToList()
            StampSalaryDetailsPeriod(cleanDetails, year, month)
            company.EmployeeDetails(key) = New ObservableCollection(Of SalaryDetailRow)(cleanDetails)
        Next
    End Sub

    ''' <summary>
    ''' Totals are recomputed before saving so the month status written afterwards reflects the
    ''' current rows.
    ''' </summary>
    Private Sub SaveActiveSalaryDetails()
        If ActiveCompany Is Nothing Then Return
        RefreshEmployeeTotalsFromDetails(ActiveCompany, True)
        SaveSalaryDetails(ActiveCompany, ParseYear(), SelectedMonthOrCurrent())
    End Sub

    ''' <summary>
    ''' Employees with no rows only have Salary_Days cleared; their other amounts keep their
    ''' previous values.
    ''' </summary>
    Private Sub RefreshEmployeeTotalsFromDetails(company As SalaryCompanyRow, refreshGrid As Boolean)
        If company Is Nothing OrElse company.Employees Is Nothing Then Return

        For Each employee In company.Employees
            Dim key = EmployeeDetailKey(employee)
            If key = 0 Then Continue For

            Dim details As ObservableCollection(Of SalaryDetailRow) = Nothing
            If Not company.EmployeeDetails.TryGetValue(key, details) OrElse details Is Nothing OrElse details.Count = 0 Then
                employee.Salary_Days = Nothing
                Continue For
            End If

            Dim gross As Decimal = details.Sum(Function(detail) Money(detail?.Calculated_Gross))
            Dim hours As Decimal = details.Sum(Function(detail) Money(detail?.Hours))
            ' Total hours is the largest value among the rows, not the sum: rows with 160 and 168
            ' give 168.
            Dim totalHours As Decimal = details.Max(Function(detail) Money(detail?.Total_Hours))
            ' Days are added up only when every non-null row has a positive day count. Rows with
            ' 10 and 12 give 22, but 10 and 0 give 0, which is stored as an empty Salary_Days.
            Dim days As Integer = If(details.Any(Function(detail) detail IsNot Nothing AndAlso Not DetailDays(detail) > 0), 0, details.Sum(Function(detail) DetailDays(detail)))

            Dim mpinRow As New MpinEmployeeXmlRow With {
                .Gross = gross,
                .RabotniCasovi = hours,
                .TotalHours = totalHours
            }
            ' The contribution, tax and net amounts come from ApplyCalculatedMpinAmounts filling
            ' this row. It uses the window's selected year and month, not the company's loaded
            ' period.
            ApplyCalculatedMpinAmounts(mpinRow, ParseYear(), SelectedMonthOrCurrent())

            ' Rounds half away from zero, so 1234.5 becomes 1235 and 1234.4 becomes 1234.
            employee.Gross_Sallary = Convert.ToInt32(Math.Round(gross, 0, MidpointRounding.AwayFromZero))
            employee.Working_Hours = Convert.ToInt32(Math.Round(hours, 0, MidpointRounding.AwayFromZero))
            employee.Salary_Days = If(days <= 0, New Integer?(), days)
            employee.Zadolzitelno_PIO = mpinRow.ZadPio
            employee.Dopolnitelno_PIO = mpinRow.DopPio
            employee.Zadolzitelno_FZO = mpinRow.ZadFzo
            employee.Dopolnitelno_FZO = mpinRow.DopFzo
            employee.Zadolzitelno_Povreda = mpinRow.ZadPovreda
            employee.Dopolnitelno_Povreda = mpinRow.DopPovreda
            employee.Zadolzitelno_Vrabotuvanje = mpinRow.ZadVrabotuvanje
            employee.Dopolnitelno_Vrabotuvanje = mpinRow.DopVrabotuvanje
            employee.Zadolzitelno_Beneficiran = mpinRow.ZadBeneficiran
            employee.Dopolnitelno_Beneficiran = mpinRow.DopBeneficiran
            employee.Personalen_Danok = mpinRow.PersonalenDanok
            employee.Neto_Iznos = mpinRow.Neto
            employee.Efektivno_Neto_Iznos = mpinRow.EfektivnoNeto
            employee.Danocno_Oslob = mpinRow.DanocnoOslob
        Next

        ' Items.Refresh makes the grid re-read the employee rows so the updated amounts are
        ' displayed.
        If refreshGrid AndAlso Not EmployeesGrid Is Nothing Then
            EmployeesGrid.Items.Refresh()
        End If
    End Sub

    Private Sub SaveSalaryDetails(company As SalaryCompanyRow, year As Integer, month As Integer)
        Dim parentCompany = company?.Parent_Company
        If parentCompany Is Nothing Then Return

        Dim storage As New SalaryDetailsStorage With {
            .Year = year,
            .Month = month,
            .Company_ID = company.Company_ID,
            .Employees = New List(Of SalaryEmployeeDetailsStorage)()
        }

        ' Every employee with a nonzero key is written, with an empty list when no rows exist, so
        ' the stored JSON covers the whole staff list.
        For Each employee In company.Employees
            Dim key = EmployeeDetailKey(employee)
            If key = 0 Then Continue For
            Dim details As ObservableCollection(Of SalaryDetailRow) = Nothing
            If Not company.EmployeeDetails.TryGetValue(key, details) Then
                details = New ObservableCollection(Of SalaryDetailRow)()
            End If
            storage.Employees.Add(New SalaryEmployeeDetailsStorage With {
                .Employee_ID = employee.ID,
                .User_ID = employee.User_ID,
                .Details = details.ToList()
            })
        Next

        Dim storageValue = Newtonsoft.Json.JsonConvert.SerializeObject(storage, Newtonsoft.Json.Formatting.None)
        SaveSalarySetting(parentCompany, SalaryDetailsPeriodKey(company, year, month), storageValue)
        ' When the month was already marked uploaded, saving changed details resets the upload
        ' marker to an empty value.
        If company.Months.Count >= month AndAlso company.Months(month - 1).State = SalaryMonthState.Uploaded Then
            SaveSalarySetting(parentCompany, SalaryUploadPeriodKey(company, year, month), "")
        End If
        ' The month status follows HasPreparedSalaryData for the stored rows, with the uploaded
        ' flag passed as False.
        UpdateSalaryMonthStatus(company, year, month, HasPreparedSalaryData(storage), False)
    End Sub

    Private Sub MarkSalaryMonthUploaded(company As SalaryCompanyRow, year As Integer, month As Integer)
        Dim parentCompany = company?.Parent_Company
        If parentCompany Is Nothing Then Return
        ' The upload marker is the current UTC time in round-trip ("O") format, stored under the
        ' period's upload key.
        SaveSalarySetting(parentCompany, SalaryUploadPeriodKey(company, year, month), DateTime.UtcNow.ToString("O", CultureInfo.InvariantCulture))
        UpdateSalaryMonthStatus(company, year, month, True, True)
    End Sub

End Class
