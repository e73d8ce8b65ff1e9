''' <summary>
''' Главен фасадов пресметувач на плата. Ги апстрактира деталите за конкретни даночни закони и придонеси.
''' </summary>
Public Class SalaryCalculator

    ''' <summary>
    ''' Даночно законодавство
    ''' </summary>
    Private ReadOnly taxRules As SalaryTaxRules

    ''' <summary>
    ''' Креирај пресметувач на плата за една работна единица.
    ''' </summary>
    ''' <param name="taxRules">Даночно законодавство</param>
    Public Sub New(Optional taxRules As SalaryTaxRules = Nothing)
        ' Passing Nothing uses a new default SalaryTaxRules.
        Me.taxRules = If(taxRules, New SalaryTaxRules())
    End Sub


    ''' <summary>
    ''' Пресметај листа/група/екип на плата.
    ''' </summary>
    ''' <param name="employees">Листа на лица</param>
    ''' <param name="settings">Основни подесувања за плата</param>
    Public Function Calculate(employees As IEnumerable(Of SalaryEmployeeInput), settings As SalarySettings) As SalaryCalculationResult
        If employees Is Nothing Then Throw New ArgumentNullException(NameOf(employees))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        ' Validated once, before any person is calculated, so invalid settings throw before a
        ' partial result exists.
        settings.EnsureValid()

        Dim result As New SalaryCalculationResult()
        ' Row numbers start at 1 and follow the order of the input sequence.
        Dim rowNumber As Integer = 1

        For Each employee In employees
            ' Null entries are skipped without using up a row number, so RedenBroj stays
            ' consecutive.
            If employee Is Nothing Then Continue For

            result.Items.Add(CalculateEmployee(employee, settings, rowNumber))
            rowNumber += 1
        Next

        Return result
    End Function


    ''' <summary>
    ''' Пресметај плата за едно лице.
    ''' </summary>
    ''' <param name="employee">Лицето за кое ја пресметуваме платата.</param>
    ''' <param name="settings">Основни подесувања</param>
    ''' <param name="rowNumber">Во која линија е од образецот</param>
    Public Function CalculateEmployee(employee As SalaryEmployeeInput, settings As SalarySettings, Optional rowNumber As Integer = 1) As SalaryEmployeeResult
        If employee Is Nothing Then Throw New ArgumentNullException(NameOf(employee))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        ' This method is public and can be called on its own, so it validates the settings itself
        ' as well.
        settings.EnsureValid()

        ' Every money figure comes from the tax rules. This method only copies those figures and
        ' adds the row, hours and days.
        Dim taxResult = taxRules.Calculate(employee, settings)
        ' With no hours on the person, the hours from the settings (RabSati) are used.
        Dim workingHours As Decimal = If(employee.Working_Hours.HasValue, employee.Working_Hours.Value, CDec(settings.RabSati))
        ' With no days on the person, days are whole 8-hour blocks of the hours, truncated toward
        ' zero. For example, 172 hours gives 21.5, which becomes 21 days.
        Dim workingDays As Integer = If(employee.Working_Days.HasValue, employee.Working_Days.Value, CInt(Math.Truncate(workingHours / 8D)))

        Return New SalaryEmployeeResult With
               {
               .Input = employee,
               .RedenBroj = rowNumber,
               .Gross = taxResult.Gross,
               .MinimumBase = taxResult.MinimumContributionBase,
               .MaximumBase = taxResult.MaximumContributionBase,
               .PaidContributionBase = taxResult.PaidContributionBase,
               .AdditionalContributionBase = taxResult.AdditionalContributionBase,
               .ZadPIO = taxResult.ZadPIO,
               .DopPIO = taxResult.DopPIO,
               .ZadFZO = taxResult.ZadFZO,
               .DopFZO = taxResult.DopFZO,
               .ZadPovredaRab = taxResult.ZadPovredaRab,
               .DopPovredaRab = taxResult.DopPovredaRab,
               .ZadVrabotuvanje = taxResult.ZadVrabotuvanje,
               .DopVrabotuvanje = taxResult.DopVrabotuvanje,
               .ZadBenefStaz = taxResult.ZadBenefStaz,
               .DopBenefStaz = taxResult.DopBenefStaz,
               .TaxBaseBeforeExemption = taxResult.TaxBaseBeforeExemption,
               .TaxBase = taxResult.TaxBase,
               .PersonalTax = taxResult.PersonalTax,
               .Net = taxResult.Net,
               .EffectiveNet = taxResult.EffectiveNet,
               .TaxExemption = taxResult.TaxExemption,
               .WorkingHours = workingHours,
               .WorkingDays = workingDays
               }
    End Function
End Class
