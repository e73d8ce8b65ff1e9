' Builds an MpinCalculation from a company, employees and build options. The options are validated
' first, null employees are dropped and blank codes or missing hours and days are filled from
' option defaults. The SalaryCalculator then computes each employee's amounts. Each result becomes
' one MpinCalculationSt row with a single detail. Header codes come from the options first and the
' company second, and MpinHelper.CalculateTotals runs last on the finished calculation.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Class MpinSalaryBuilder
    Private ReadOnly calculator As SalaryCalculator

    ''' <summary>
    ''' With no calculator given, a SalaryCalculator constructed with Nothing is used.
    ''' </summary>
    Public Sub New(Optional calculator As SalaryCalculator = Nothing)
        Me.calculator = If(calculator, New SalaryCalculator(Nothing))
    End Sub

    ''' <summary>
    ''' Converts raw employee records through SalaryEmployeeInput.FromEmployee and delegates to the
    ''' input overload. The null check comes first because Select on Nothing would otherwise throw
    ''' with LINQ's own parameter name.
    ''' </summary>
    Public Function Build(company As Company,
                          employees As IEnumerable(Of Emploeyee_Result),
                          options As MpinSalaryBuildOptions) As MpinCalculation
        If employees Is Nothing Then
            Throw New ArgumentNullException(NameOf(employees))
        End If

        Dim items = employees.Select(Function(employee) SalaryEmployeeInput.FromEmployee(employee)).ToList()
        Return Build(company, items, options)
    End Function

    Public Function Build(company As Company,
                          employees As IEnumerable(Of SalaryEmployeeInput),
                          options As MpinSalaryBuildOptions) As MpinCalculation
        If options Is Nothing Then
            Throw New ArgumentNullException(NameOf(options))
        End If

        If options.Settings Is Nothing Then
            Throw New InvalidOperationException("Salary settings are required.")
        End If

        ' Only months 1 to 12 pass; 0 or 13 throws before any employee is read.
        If options.Month < 1 OrElse options.Month > 12 Then
            Throw New ArgumentOutOfRangeException(NameOf(options.Month))
        End If

        If employees Is Nothing Then
            Throw New ArgumentNullException(NameOf(employees))
        End If

        ' ToList enumerates the source once, so null entries are skipped and every later step
        ' works on the same list.
        Dim items = employees.Where(Function(employee) employee IsNot Nothing).ToList()
        ApplyDefaults(items, options)

        Dim result = calculator.Calculate(items, options.Settings)

        Dim calculation As New MpinCalculation() With {
            .EdbIsplatitel = ResolveEdb(company, options),
            .SifraVidObvrznik = ResolveSifraVidObvrznik(company, options),
            .VoImeNaObvrznikEdb = options.VoImeNaObvrznikEdb,
            .SifraVidObvrska = ResolveSifraVidObvrska(company, options),
            .MesecPridonesi = options.Month.ToString("00"),
            .GodinaPridonesi = options.Year,
            .Zabeleska = options.Zabeleska,
            .MpinCalculationSt = New List(Of MpinCalculationSt)()
        }

        ' Rows follow the order of result.Items as the calculator returns them.
        For Each item In result.Items
            calculation.MpinCalculationSt.Add(ToMpinItem(item))
        Next

        ' Runs only after every row is added, so it sees the complete set of employees.
        MpinHelper.CalculateTotals(calculation)
        Return calculation
    End Function

    ''' <summary>
    ''' Fills blank or whitespace-only codes from the options. Working hours and days are replaced
    ''' only when they are missing and the option actually has a default, so a missing default
    ''' leaves them unset for the calculator.
    ''' </summary>
    Private Shared Sub ApplyDefaults(employees As List(Of SalaryEmployeeInput),
                                     options As MpinSalaryBuildOptions)
        For Each employee In employees
            If String.IsNullOrWhiteSpace(employee.SifraRabotenOdnos) Then
                employee.SifraRabotenOdnos = options.DefaultSifraRabotenOdnos
            End If

            If String.IsNullOrWhiteSpace(employee.SifraTipRabotenCas) Then
                employee.SifraTipRabotenCas = options.DefaultSifraTipRabotenCas
            End If

            If Not employee.Working_Hours.HasValue AndAlso options.DefaultWorkingHours.HasValue Then
                employee.Working_Hours = options.DefaultWorkingHours
            End If

            If Not employee.Working_Days.HasValue AndAlso options.DefaultWorkingDays.HasValue Then
                employee.Working_Days = options.DefaultWorkingDays
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps one calculator result to a row and its single detail. Days, hours and gross come from
    ''' the calculated result, not the raw input, so the row and detail always agree.
    ''' </summary>
    Private Shared Function ToMpinItem(item As SalaryEmployeeResult) As MpinCalculationSt
        Dim input = item.Input
        Dim detail As New MpinCalculationStDetail() With {
            .RedenBroj = 1,
            .SifraRabotenOdnos = input.SifraRabotenOdnos,
            .BrojDogovor = input.BrojDogovor,
            .DatumPocetok = FormatOptionalDate(input.DatumPocetok),
            .DatumZavrsuvanje = FormatOptionalDate(input.DatumZavrsuvanje),
            .DenoviStaz = item.WorkingDays,
            .SifraTipRabotenCas = input.SifraTipRabotenCas,
            .SifraDvizenje = input.SifraDvizenje,
            .SifraPodracnoZdravstvo = input.SifraPodracnoZdravstvo,
            .SifraOsloboduvanje = input.SifraOsloboduvanje,
            .NadlezenOrganEdb = input.NadlezenOrganEdb,
            .BrojCasovi = Convert.ToInt32(Math.Truncate(item.WorkingHours)),
            .BrutoIznos = item.Gross
        }

        Return New MpinCalculationSt() With {
            .RedenBroj = item.RedenBroj,
            .VrabotenEmbg = input.Embg,
            .SifraOpstina = input.Municipality_Code,
            .TransakciskaSmetka = input.Bank_Account_Number,
            .DenoviStazVkVrab = item.WorkingDays,
            .BrutoIznosVkVrab = item.Gross,
            .ZadPIOIznosVkVrab = item.ZadPIO,
            .DopPIOIznosVkVrab = item.DopPIO,
            .ZadFZOIznosVkVrab = item.ZadFZO,
            .DopFZOIznosVkVrab = item.DopFZO,
            .ZadPovredaRabIznosVkVrab = item.ZadPovredaRab,
            .DopPovredaRabIznosVkVrab = item.DopPovredaRab,
            .ZadVrabotuvanjeIznosVkVrab = item.ZadVrabotuvanje,
            .DopVrabotuvanjeIznosVkVrab = item.DopVrabotuvanje,
            .ZadBenefStazIznosVkVrab = item.ZadBenefStaz,
            .DopBenefStazIznosVkVrab = item.DopBenefStaz,
            .PersonalenDanokIznosVkVrab = item.PersonalTax,
            .NetoIznosVkVrab = item.Net,
            .EfektivnoNetoIznosVkVrab = item.EffectiveNet,
            .DanocnoOslobIznosVkVrab = item.TaxExemption,
            .RabotniCasoviVkVrab = item.WorkingHours,
            .MpinCalculationStDetail = New List(Of MpinCalculationStDetail) From {detail}
        }
    End Function

    ''' <summary>
    ''' Resolves the payer EDB in order: options.EdbIsplatitel, then company Tax_Number, then
    ''' VATNumber, then PID. It returns "" when there is no company or when PID is Nothing.
    ''' </summary>
    Private Shared Function ResolveEdb(company As Company,
                                       options As MpinSalaryBuildOptions) As String
        If Not String.IsNullOrWhiteSpace(options.EdbIsplatitel) Then
            Return options.EdbIsplatitel
        End If

        If company Is Nothing Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(company.Tax_Number) Then
            Return company.Tax_Number
        End If

        If Not String.IsNullOrWhiteSpace(company.VATNumber) Then
            Return company.VATNumber
        End If

        ' PID is returned even if blank; only Nothing turns into "".
        Return If(company.PID, "")
    End Function

    ''' <summary>
    ''' Resolves the code from the option, then the company's string code, then the company's
    ''' numeric type. For example, with both strings blank and Type_of_Obligator_for_Settlement = 2
    ''' the result is "2", while zero or a negative value gives "".
    ''' </summary>
    Private Shared Function ResolveSifraVidObvrznik(company As Company,
                                                    options As MpinSalaryBuildOptions) As String
        If Not String.IsNullOrWhiteSpace(options.SifraVidObvrznik) Then
            Return options.SifraVidObvrznik
        End If

        If company IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(company.SifraVidObvrznik) Then
            Return company.SifraVidObvrznik
        End If

        If company IsNot Nothing AndAlso company.Type_of_Obligator_for_Settlement > 0 Then
            Return company.Type_of_Obligator_for_Settlement.ToString()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Same priority as ResolveSifraVidObvrznik, falling back to Type_of_Obligation when it is
    ''' above zero.
    ''' </summary>
    Private Shared Function ResolveSifraVidObvrska(company As Company,
                                                   options As MpinSalaryBuildOptions) As String
        If Not String.IsNullOrWhiteSpace(options.SifraVidObvrska) Then
            Return options.SifraVidObvrska
        End If

        If company IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(company.SifraVidObvrska) Then
            Return company.SifraVidObvrska
        End If

        If company IsNot Nothing AndAlso company.Type_of_Obligation > 0 Then
            Return company.Type_of_Obligation.ToString()
        End If

        Return ""
    End Function

    Private Shared Function FormatOptionalDate(value As DateTime?) As String
        ' Dates before 1900, such as DateTime.MinValue with year 1, count as absent and give
        ' Nothing rather than a formatted string.
        If Not value.HasValue OrElse value.Value.Year < 1900 Then
            Return Nothing
        End If

        Return MpinHelper.FormatDateForXml(value.Value)
    End Function
End Class
