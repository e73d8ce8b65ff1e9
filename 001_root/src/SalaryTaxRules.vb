''' <summary>
''' Computes one employee's contributions, personal tax and net pay from gross, using
''' SalarySettings. Calculate validates the settings, derives an hour factor and clamps gross
''' between a scaled minimum and maximum contribution base. Each rate is charged on the part of the
''' base that gross covers and, separately, on any shortfall up to the minimum. What is left after
''' contributions and the exemption is then taxed. A per-employee override replaces the computed
''' amount at its step and feeds the later steps. Every amount goes through RoundMoney, so each
''' intermediate is rounded before it is used.
''' </summary>
Public Class SalaryTaxRules

    Public Function Calculate(employee As SalaryEmployeeInput, settings As SalarySettings) As SalaryTaxRuleResult
        If employee Is Nothing Then Throw New ArgumentNullException(NameOf(employee))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))

        ' This runs on every call, so invalid settings throw InvalidOperationException before any
        ' amount is computed.
        settings.EnsureValid()

        Dim gross As Decimal = RoundMoney(employee.Gross_Sallary, settings)
        Dim hourFactor As Decimal = ResolveHourFactor(employee, settings)
        Dim minimumContributionBase As Decimal = RoundMoney(settings.ProsecnaMesecnaPlata * settings.MinimalnaOsnovicaRatio * hourFactor, settings)
        Dim maximumContributionBase As Decimal = RoundMoney(settings.ProsecnaMesecnaPlata * settings.NajvisokaOsnovicaMultiplier * hourFactor, settings)
        ' Example: ProsecnaMesecnaPlata 60000 and hour factor 0.5 give a minimum of 15000 and a
        ' maximum of 360000. Gross 10000 yields contribution base 15000, paid base 10000 and
        ' additional base 5000. Gross 400000 yields paid base 360000 and additional base 0.
        Dim contributionBase As Decimal = Math.Min(Math.Max(gross, minimumContributionBase), maximumContributionBase)
        Dim paidContributionBase As Decimal = Math.Min(gross, maximumContributionBase)
        Dim additionalContributionBase As Decimal = Math.Max(0D, contributionBase - paidContributionBase)

        Dim zadPIO As Decimal = ResolveAmount(employee.OverrideZadPIO, Percent(paidContributionBase, settings.StapkaZaZPIO, settings), settings)
        Dim dopPIO As Decimal = ResolveAmount(employee.OverrideDopPIO, Percent(additionalContributionBase, settings.StapkaZaZPIO, settings), settings)
        Dim zadFZO As Decimal = ResolveAmount(employee.OverrideZadFZO, Percent(paidContributionBase, settings.StapkaZaZZO, settings), settings)
        Dim dopFZO As Decimal = ResolveAmount(employee.OverrideDopFZO, Percent(additionalContributionBase, settings.StapkaZaZZO, settings), settings)
        Dim zadPovredaRab As Decimal = ResolveAmount(employee.OverrideZadPovredaRab, Percent(paidContributionBase, settings.StapkaZaZZODopolnitelno, settings), settings)
        Dim dopPovredaRab As Decimal = ResolveAmount(employee.OverrideDopPovredaRab, Percent(additionalContributionBase, settings.StapkaZaZZODopolnitelno, settings), settings)
        Dim zadVrabotuvanje As Decimal = ResolveAmount(employee.OverrideZadVrabotuvanje, Percent(paidContributionBase, settings.StapkaZaZOVoSlucajNaNevrabotenost, settings), settings)
        Dim dopVrabotuvanje As Decimal = ResolveAmount(employee.OverrideDopVrabotuvanje, Percent(additionalContributionBase, settings.StapkaZaZOVoSlucajNaNevrabotenost, settings), settings)
        ' No rate applies here, so these are zero unless the employee supplies an override.
        Dim zadBenefStaz As Decimal = ResolveAmount(employee.OverrideZadBenefStaz, 0D, settings)
        Dim dopBenefStaz As Decimal = ResolveAmount(employee.OverrideDopBenefStaz, 0D, settings)

        Dim totalEmployeePayroll As Decimal = zadPIO + dopPIO + zadFZO + dopFZO + zadPovredaRab + dopPovredaRab + zadVrabotuvanje + dopVrabotuvanje + zadBenefStaz + dopBenefStaz

        ' Contributions on the additional base are subtracted from gross as well, so a gross below
        ' the minimum base lowers both the tax base and net by both parts.
        Dim taxBaseBeforeExemption As Decimal = gross - totalEmployeePayroll
        Dim taxBase As Decimal = taxBaseBeforeExemption - settings.LicnoOsloboduvawe
        If settings.ClampNegativeTaxBase Then
            taxBase = Math.Max(0D, taxBase)
        End If
        ' An overridden contribution already changed totalEmployeePayroll and so this tax base.
        ' Overriding personal tax leaves taxBase as computed.
        Dim personalTax As Decimal = ResolveAmount(employee.OverridePersonalTax, Percent(taxBase, settings.StapkaNaPDDP, settings), settings)
        Dim net As Decimal = ResolveAmount(employee.OverrideNet, gross - totalEmployeePayroll - personalTax, settings)
        ' This defaults to net after any net override, so overriding only Net also changes
        ' EffectiveNet.
        Dim effectiveNet As Decimal = ResolveAmount(employee.OverrideEffectiveNet, net, settings)

        Return New SalaryTaxRuleResult With {
            .Gross = gross,
            .HourFactor = hourFactor,
            .MinimumContributionBase = minimumContributionBase,
            .MaximumContributionBase = maximumContributionBase,
            .PaidContributionBase = paidContributionBase,
            .AdditionalContributionBase = additionalContributionBase,
            .ZadPIO = zadPIO,
            .DopPIO = dopPIO,
            .ZadFZO = zadFZO,
            .DopFZO = dopFZO,
            .ZadPovredaRab = zadPovredaRab,
            .DopPovredaRab = dopPovredaRab,
            .ZadVrabotuvanje = zadVrabotuvanje,
            .DopVrabotuvanje = dopVrabotuvanje,
            .ZadBenefStaz = zadBenefStaz,
            .DopBenefStaz = dopBenefStaz,
            .TaxBaseBeforeExemption = taxBaseBeforeExemption,
            .TaxExemption = settings.LicnoOsloboduvawe,
            .TaxBase = taxBase,
            .PersonalTax = personalTax,
            .Net = net,
            .EffectiveNet = effectiveNet
        }
    End Function

    Private Shared Function ResolveHourFactor(employee As SalaryEmployeeInput, settings As SalarySettings) As Decimal
        ' Example: 80 hours with RabSati 160 gives 0.5, and 200 hours gives 1.25, since the factor
        ' has no cap at 1. Negative hours give 0, which makes both bases zero, and so every
        ' rate-based contribution is zero for a non-negative gross.
        If Not settings.ApplyContributionBaseByHours OrElse Not employee.Working_Hours.HasValue OrElse settings.RabSati <= 0 Then
            Return 1D
        End If

        Return Math.Max(0D, employee.Working_Hours.Value / CDec(settings.RabSati))
    End Function

    Private Shared Function Percent(baseAmount As Decimal, rate As Decimal, settings As SalarySettings) As Decimal
        ' Rates are percentages: a base of 10000 at rate 7.5 gives 750.00.
        Return RoundMoney((baseAmount * rate) / 100D, settings)
    End Function

    Private Shared Function ResolveAmount(overrideValue As Decimal?, calculatedValue As Decimal, settings As SalarySettings) As Decimal
        If overrideValue.HasValue Then Return RoundMoney(overrideValue.Value, settings)
        Return RoundMoney(calculatedValue, settings)
    End Function

    Private Shared Function RoundMoney(value As Decimal, settings As SalarySettings) As Decimal
        ' At 2 decimals, 2.345 becomes 2.35 and -2.345 becomes -2.35, where the default to-even
        ' rounding would give 2.34 and -2.34.
        Return Decimal.Round(value, settings.RoundToDecimals, MidpointRounding.AwayFromZero)
    End Function

End Class
