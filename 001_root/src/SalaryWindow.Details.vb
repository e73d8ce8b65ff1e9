' Models for salary detail rows, calculation settings, month status indicators and JSON trace
' records. SalaryDetailRow raises change notifications so that bound views refresh derived
' columns. Editing a day rewrites the full date and re-notifies the day, days-of-service and
' range-check values. Editing hours or gross re-notifies the prorated gross. Storage classes nest
' rows under employees under a company, year and month. Period and derived values are JsonIgnore,
' so after loading, PeriodYear and PeriodMonth must be set before day edits, or those edits
' resolve against the current month.
Imports System.Globalization
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

#Region "Salary Details Storage Model"

''' <summary>
''' One editable detail line. Most setters compare ordinally and return early, so rewriting an
''' identical value raises no PropertyChanged, while a change only in letter case does.
''' </summary>
Public Class SalaryDetailRow
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "System_Properties"
    Private _code As String
    Private _hourType As String
    Private _moving As String
    Private _areaUnit As String
    Private _freeling As String
    Private _supervisorUnit As String
    Private _totalHours As String
    Private _hours As String
    Private _gross As String
    Public Property IsManual As Boolean
    ''' <summary>
    ''' Not serialized. A zero year, or a month outside 1 to 12, falls back to today's year or month
    ''' in MaxPeriodDay and DateFromDayText.
    ''' </summary>
    <JsonIgnore>
    Public Property PeriodYear As Integer
    <JsonIgnore>
    Public Property PeriodMonth As Integer

    Public Property Code As String
        Get
            Return _code
        End Get
        Set(value As String)
            If String.Equals(_code, value, StringComparison.Ordinal) Then Return
            _code = value
            OnPropertyChanged(NameOf(Code))
        End Set
    End Property

    ''' <summary>
    ''' Plain auto-properties that raise no notifications. Assigning From_Date or To_Date directly
    ''' does not refresh From_Day, To_Day, Days_Of_Service or HasInvalidDateRange in a bound view.
    ''' </summary>
    Public Property Contract As String
    Public Property From_Date As String
    Public Property To_Date As String

    ''' <summary>
    ''' Shows the two-digit day of From_Date. The setter turns a day number into a full date in the
    ''' period month, and it notifies the dependent properties even when the date is unchanged.
    ''' </summary>
    <JsonIgnore>
    Public Property From_Day As String
        Get
            Return DateDayText(From_Date)
        End Get
        Set(value As String)
            From_Date = DateFromDayText(value, From_Date)
            NotifyDateDependentProperties()
        End Set
    End Property

    ''' <summary>
    ''' Same rules as From_Day, applied to To_Date.
    ''' </summary>
    <JsonIgnore>
    Public Property To_Day As String
        Get
            Return DateDayText(To_Date)
        End Get
        Set(value As String)
            To_Date = DateFromDayText(value, To_Date)
            NotifyDateDependentProperties()
        End Set
    End Property

    Public Property Hour_Type As String
        Get
            Return _hourType
        End Get
        Set(value As String)
            If String.Equals(_hourType, value, StringComparison.Ordinal) Then Return
            _hourType = value
            OnPropertyChanged(NameOf(Hour_Type))
        End Set
    End Property

    Public Property Moving As String
        Get
            Return _moving
        End Get
        Set(value As String)
            If String.Equals(_moving, value, StringComparison.Ordinal) Then Return
            _moving = value
            OnPropertyChanged(NameOf(Moving))
        End Set
    End Property

    Public Property Area_Unit As String
        Get
            Return _areaUnit
        End Get
        Set(value As String)
            If String.Equals(_areaUnit, value, StringComparison.Ordinal) Then Return
            _areaUnit = value
            OnPropertyChanged(NameOf(Area_Unit))
        End Set
    End Property

    Public Property Freeling As String
        Get
            Return _freeling
        End Get
        Set(value As String)
            If String.Equals(_freeling, value, StringComparison.Ordinal) Then Return
            _freeling = value
            OnPropertyChanged(NameOf(Freeling))
        End Set
    End Property

    Public Property Supervisor_Unit As String
        Get
            Return _supervisorUnit
        End Get
        Set(value As String)
            If String.Equals(_supervisorUnit, value, StringComparison.Ordinal) Then Return
            _supervisorUnit = value
            OnPropertyChanged(NameOf(Supervisor_Unit))
        End Set
    End Property

    Public Property Total_Hours As String
        Get
            Return _totalHours
        End Get
        Set(value As String)
            ' Keeps digits only, so null becomes empty and "7.5" becomes "75". Fractional hours
            ' cannot be stored here.
            Dim text = New String((If(value, "")).Where(Function(ch) Char.IsDigit(ch)).ToArray())
            If String.Equals(_totalHours, text, StringComparison.Ordinal) Then Return
            _totalHours = text
            OnPropertyChanged(NameOf(Total_Hours))
            NotifyProportionalCalculationChanged()
        End Set
    End Property

    Public Property Hours As String
        Get
            Return _hours
        End Get
        Set(value As String)
            ' Digit-only filtering, as for Total_Hours. Both feed the Calculated_Gross factor.
            Dim text = New String((If(value, "")).Where(Function(ch) Char.IsDigit(ch)).ToArray())
            If String.Equals(_hours, text, StringComparison.Ordinal) Then Return
            _hours = text
            OnPropertyChanged(NameOf(Hours))
            NotifyProportionalCalculationChanged()
        End Set
    End Property

    Public Property Gross As String
        Get
            Return _gross
        End Get
        Set(value As String)
            ' Trims the ends and turns a decimal comma into a period, so "1250,50" is stored as
            ' "1250.50" and ParseAmount reads it as an invariant number.
            Dim text = If(value, "").Trim().Replace(","c, "."c)
            If String.Equals(_gross, text, StringComparison.Ordinal) Then Return
            _gross = text
            OnPropertyChanged(NameOf(Gross))
            NotifyProportionalCalculationChanged()
        End Set
    End Property

    ''' <summary>
    ''' Prorates Gross by Hours over Total_Hours, with the factor clamped to 0..1. For example,
    ''' gross 1000, total 160 and hours 40 give factor 0.25, shown as "250". Hours 200 caps the
    ''' factor at 1, giving "1000". Empty total hours returns the whole gross. A gross that is zero
    ''' or unparseable returns "". The "0.##" format drops trailing zeros, so 250.50 shows as
    ''' "250.5".
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Calculated_Gross As String
        Get
            Dim grossAmount = ParseAmount(Gross)
            If grossAmount <= 0D Then Return ""
            Dim totalHours = ParseAmount(Total_Hours)
            If totalHours <= 0D Then Return Math.Round(grossAmount, 2, MidpointRounding.AwayFromZero).ToString("0.##", CultureInfo.InvariantCulture)
            Dim factor = Math.Min(Math.Max(0D, ParseAmount(Hours)) / totalHours, 1D)
            Return Math.Round(grossAmount * factor, 2, MidpointRounding.AwayFromZero).ToString("0.##", CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' Public so that callers can force a refresh of the prorated column.
    ''' </summary>
    Public Sub NotifyProportionalCalculationChanged()
        OnPropertyChanged(NameOf(Calculated_Gross))
    End Sub

    ''' <summary>
    ''' Returns 0 for null or unparseable text instead of throwing, so bad input makes
    ''' Calculated_Gross blank or treats the hours as zero.
    ''' </summary>
    Private Shared Function ParseAmount(value As Object) As Decimal
        If value Is Nothing Then Return 0D
        Dim amount As Decimal
        If Decimal.TryParse(value.ToString().Trim().Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, amount) Then
            Return amount
        End If
        Return 0D
    End Function

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Every date-derived property is re-announced, because each one is computed on read from
    ''' From_Date and To_Date.
    ''' </summary>
    Private Sub NotifyDateDependentProperties()
        OnPropertyChanged(NameOf(From_Day))
        OnPropertyChanged(NameOf(To_Day))
        OnPropertyChanged(NameOf(Days_Of_Service))
        OnPropertyChanged(NameOf(HasInvalidDateRange))
    End Sub

    ''' <summary>
    ''' Blank when CalculatedDaysOfService gives 0, that is, when a date is unparseable or the range
    ''' is reversed.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Days_Of_Service As String
        Get
            Dim days = CalculatedDaysOfService()
            If days <= 0 Then Return ""
            Return days.ToString(CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' True only when both dates parse and the start falls after the end. Missing or unreadable
    ''' dates are not flagged.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property HasInvalidDateRange As Boolean
        Get
            Dim fromDate As Date
            Dim toDate As Date
            Return SalaryWindow.TryParseMpinDateValue(From_Date, fromDate) _
                AndAlso SalaryWindow.TryParseMpinDateValue(To_Date, toDate) _
                AndAlso fromDate.Date > toDate.Date
        End Get
    End Property

    ''' <summary>
    ''' Days in the period month, using the same fallbacks as DateFromDayText. A leap-year February
    ''' gives 29. This value is the upper bound for day entry.
    ''' </summary>
    Public Function MaxPeriodDay() As Integer
        Dim year = If(PeriodYear > 0, PeriodYear, Date.Today.Year)
        Dim month = If(PeriodMonth >= 1 AndAlso PeriodMonth <= 12, PeriodMonth, Date.Today.Month)
        Return Date.DaysInMonth(year, month)
    End Function

    ''' <summary>
    ''' Counts both ends inclusively. The 1st to the 15th gives 14 days of difference plus 1, so 15.
    ''' The same day on both ends gives 1.
    ''' </summary>
    Public Function CalculatedDaysOfService() As Integer
        Dim fromDate As Date
        Dim toDate As Date
        If SalaryWindow.TryParseMpinDateValue(From_Date, fromDate) _
                AndAlso SalaryWindow.TryParseMpinDateValue(To_Date, toDate) _
                AndAlso toDate.Date >= fromDate.Date Then
            Return CInt((toDate.Date - fromDate.Date).TotalDays) + 1
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Blank input clears the date. Non-numeric input, or a day outside 1..MaxPeriodDay, returns
    ''' the current value, so the edit is silently ignored. A valid day 5 in month 3 produces
    ''' "5.03." followed by the year.
    ''' </summary>
    Private Function DateFromDayText(value As String, currentValue As String) As String
        Dim dayText = (If(value, "")).Trim()
        If dayText = "" Then Return ""

        Dim dayValue As Integer
        If Not Integer.TryParse(dayText, dayValue) Then Return If(currentValue, "")
        If dayValue < 1 OrElse dayValue > MaxPeriodDay() Then Return If(currentValue, "")

        Dim year = If(PeriodYear > 0, PeriodYear, Date.Today.Year)
        Dim month = If(PeriodMonth >= 1 AndAlso PeriodMonth <= 12, PeriodMonth, Date.Today.Month)
        Return New Date(year, month, dayValue).ToString("d.MM.yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the day zero-padded to two digits, or "" when the stored date cannot be parsed.
    ''' </summary>
    Private Shared Function DateDayText(value As String) As String
        Dim parsedDate As Date
        If SalaryWindow.TryParseMpinDateValue(value, parsedDate) Then
            Return parsedDate.Day.ToString("00", CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function
#End Region
End Class

#End Region

#Region "Calculation Settings Models"

''' <summary>
''' Rates and amounts for the salary calculation. The property initializers and Normalize repeat the
''' same default figures, so a change to one has to be made in both.
''' </summary>
Public Class SalaryActiveSettings
    Public Property PioRate As Decimal = 18.8D
    Public Property HealthRate As Decimal = 7.5D
    Public Property EmploymentRate As Decimal = 1.2D
    Public Property AdditionalHealthRate As Decimal = 0.5D
    Public Property MonthlyTaxExemption As Decimal = 10932D
    Public Property MinimumContributionBase As Decimal = 34570D
    Public Property PersonalTaxRate As Decimal = 10D

    ''' <summary>
    ''' Returns a new instance each call, so callers may modify it freely.
    ''' </summary>
    Public Shared Function Defaults() As SalaryActiveSettings
        Return New SalaryActiveSettings()
    End Function

    ''' <summary>
    ''' Copies each property, so editing the copy leaves the original settings unchanged.
    ''' </summary>
    Public Function Clone() As SalaryActiveSettings
        Return New SalaryActiveSettings() With {
            .PioRate = PioRate,
            .HealthRate = HealthRate,
            .EmploymentRate = EmploymentRate,
            .AdditionalHealthRate = AdditionalHealthRate,
            .MonthlyTaxExemption = MonthlyTaxExemption,
            .MinimumContributionBase = MinimumContributionBase,
            .PersonalTaxRate = PersonalTaxRate
        }
    End Function

    ''' <summary>
    ''' Resets only negative values to their defaults. Zero is kept as a valid setting.
    ''' </summary>
    Public Sub Normalize()
        If PioRate < 0D Then PioRate = 18.8D
        If HealthRate < 0D Then HealthRate = 7.5D
        If EmploymentRate < 0D Then EmploymentRate = 1.2D
        If AdditionalHealthRate < 0D Then AdditionalHealthRate = 0.5D
        If MonthlyTaxExemption < 0D Then MonthlyTaxExemption = 10932D
        If MinimumContributionBase < 0D Then MinimumContributionBase = 34570D
        If PersonalTaxRate < 0D Then PersonalTaxRate = 10D
    End Sub
End Class

''' <summary>
''' Root of the stored details for one company and period. The list is created on construction, so a
''' new instance starts empty rather than Nothing.
''' </summary>
Public Class SalaryDetailsStorage
    Public Property Company_ID As String
    Public Property Year As Integer
    Public Property Month As Integer
    Public Property Employees As New List(Of SalaryEmployeeDetailsStorage)
End Class

''' <summary>
''' Groups one employee's detail rows under both an employee and a user identifier.
''' </summary>
Public Class SalaryEmployeeDetailsStorage
    Public Property Employee_ID As Integer
    Public Property User_ID As Integer
    Public Property Details As New List(Of SalaryDetailRow)
End Class

#End Region

#Region "Month Status Models"

''' <summary>
''' One month's state for a month indicator. Nothing here raises change notifications, so a changed
''' State must be shown by replacing the object.
''' </summary>
Public Class SalaryMonthStatus
    Public Property Month As Integer
    Public Property State As SalaryMonthState

    ''' <summary>
    ''' Hides the indicator only for the None state.
    ''' </summary>
    Public ReadOnly Property IndicatorVisibility As Visibility
        Get
            Return If(State <> SalaryMonthState.None, Visibility.Visible, Visibility.Collapsed)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new brush on every read for the three coloured states. Any other state gets a
    ''' transparent brush.
    ''' </summary>
    Public ReadOnly Property IndicatorBrush As Brush
        Get
            Select Case State
                Case SalaryMonthState.Preparation
                    Return New SolidColorBrush(Color.FromRgb(117, 128, 139))
                Case SalaryMonthState.Uploaded
                    Return New SolidColorBrush(Color.FromRgb(47, 175, 122))
                Case SalaryMonthState.MissingPastMonth
                    Return New SolidColorBrush(Color.FromRgb(103, 35, 46))
                Case Else
                    Return Brushes.Transparent
            End Select
        End Get
    End Property
End Class

#End Region

#Region "Diagnostics Models"

''' <summary>
''' Root object of a diagnostic trace, holding the window name, the file path and the logged
''' entries.
''' </summary>
Public Class SalaryJsonTraceFile
    Public Property Generated_At As Date
    Public Property Window As String
    Public Property File_Path As String
    Public Property Entries As List(Of SalaryJsonTraceEntry)
End Class

''' <summary>
''' One logged exchange. Request and Response are kept as JToken, so any JSON shape can be recorded
''' without a fixed class.
''' </summary>
Public Class SalaryJsonTraceEntry
    Public Property Timestamp As Date
    Public Property Label As String
    Public Property Request As JToken
    Public Property Response As JToken
    ''' <summary>
    ''' Nullable, so an entry can record that no outcome was known.
    ''' </summary>
    Public Property Success As Boolean?
    Public Property Message As String
    Public Property Exception As String
End Class

#End Region
