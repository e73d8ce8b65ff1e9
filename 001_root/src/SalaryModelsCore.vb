''' <summary>
''' Резултат од пресметка на плата за една работна единица.
''' </summary>
Public Class SalaryEmployeeResult
    Public Property Input As SalaryEmployeeInput
    ''' <summary>
    ''' RedenBroj is the row number passed in by the calculator; Calculate counts from 1 and skips
    ''' null employees without advancing it, so rows stay consecutive.
    ''' </summary>
    Public Property RedenBroj As Integer

    Public Property Gross As Decimal
    ''' <summary>
    ''' MinimumBase and MaximumBase are copied from the tax rules' minimum and maximum contribution
    ''' bases for this person.
    ''' </summary>
    Public Property MinimumBase As Decimal
    Public Property MaximumBase As Decimal


    Public Property PaidContributionBase As Decimal
    Public Property AdditionalContributionBase As Decimal

#Region "Придонеси Работодавач"
    Public Property ZadPIO As Decimal
    Public Property DopPIO As Decimal

    Public Property ZadFZO As Decimal
    Public Property DopFZO As Decimal

    Public Property ZadPovredaRab As Decimal
    Public Property DopPovredaRab As Decimal

    Public Property ZadVrabotuvanje As Decimal
    Public Property DopVrabotuvanje As Decimal

    Public Property ZadBenefStaz As Decimal
    Public Property DopBenefStaz As Decimal


#End Region

#Region "Придонеси Работник"
    ''' <summary>
    ''' Вкупно придонеси
    ''' </summary>
    Public ReadOnly Property ContributionsTotal As Decimal
        Get
            ' Adds the five Zad/Dop pairs from the stored properties on every read, so a later
            ' change to any single contribution shows up here; for example PIO 100 + 20 and FZO 50
            ' + 0 with the rest zero give 170.
            Return ZadPIO + DopPIO +
                ZadFZO + DopFZO +
                ZadPovredaRab + DopPovredaRab +
                ZadVrabotuvanje + DopVrabotuvanje +
                ZadBenefStaz + DopBenefStaz
        End Get
    End Property
#End Region

    Public Property TaxBaseBeforeExemption As Decimal
    Public Property TaxBase As Decimal
    Public Property PersonalTax As Decimal
    Public Property Net As Decimal
    Public Property EffectiveNet As Decimal
    Public Property TaxExemption As Decimal

    ''' <summary>
    ''' CalculateEmployee uses the input's hours if present, else the settings' RabSati; days, if
    ''' not given, are hours divided by 8 and truncated, so 170 hours give 21 days.
    ''' </summary>
    Public Property WorkingHours As Decimal
    Public Property WorkingDays As Integer
End Class

''' <summary>
''' Агрегиран резултат за една група лица.
''' </summary>
Public Class SalaryCalculationResult
    ''' <summary>
    ''' The count and totals below are LINQ sums over Items, recomputed on each access; an empty
    ''' list gives a count of 0 and totals of 0.
    ''' </summary>
    Public Property Items As New List(Of SalaryEmployeeResult)

    ''' <summary>
    ''' Број на лица
    ''' </summary>
    Public ReadOnly Property EmployeesCount As Integer
        Get
            Return Items.Count
        End Get
    End Property

#Region "Крајни суми на работник"

    Public ReadOnly Property GrossTotal As Decimal
        Get
            Return Items.Sum(Function(item) item.Gross)
        End Get
    End Property


    Public ReadOnly Property NetTotal As Decimal
        Get
            Return Items.Sum(Function(item) item.Net)
        End Get
    End Property


#Region "Уплаќачки (работодавач)"

    Public ReadOnly Property PersonalTaxTotal As Decimal
        Get
            Return Items.Sum(Function(item) item.PersonalTax)
        End Get
    End Property

#End Region

#End Region

End Class

''' <summary>
''' Подесувања за креирање MPIN партија/СРУ од веќе пресметани резултати по лица.
''' </summary>
Public Class MpinSalaryBuildOptions
    ''' <summary>
    ''' Year and Month take the clock's value when the options object is created, not when a build
    ''' later runs.
    ''' </summary>
    Public Property Year As Integer = DateTime.Now.Year
    Public Property Month As Integer = DateTime.Now.Month

    Public Property Settings As SalarySettings

    Public Property EdbIsplatitel As String
    Public Property SifraVidObvrznik As String
    Public Property VoImeNaObvrznikEdb As String
    Public Property SifraVidObvrska As String
    Public Property Zabeleska As String

    Public Property DefaultWorkingHours As Decimal?
    Public Property DefaultWorkingDays As Integer?
    ''' <summary>
    ''' Kept as strings so the leading zeros of these codes are preserved.
    ''' </summary>
    Public Property DefaultSifraRabotenOdnos As String = "0050"
    Public Property DefaultSifraTipRabotenCas As String = "001"

    Public Property KorisnickoIme As String
End Class
