''' <summary>
''' A result record filled by SalaryTaxRules.Calculate, with every amount already rounded to the
''' settings' precision. It carries the clamped contribution bases and the tax base next to the
''' final amounts, so each step can be checked.
''' </summary>
Public Class SalaryTaxRuleResult

    Public Property Gross As Decimal
    Public Property HourFactor As Decimal
    Public Property MinimumContributionBase As Decimal
    Public Property MaximumContributionBase As Decimal
    Public Property PaidContributionBase As Decimal
    Public Property AdditionalContributionBase As Decimal

    ''' <summary>
    ''' In each Zad/Dop pair, Zad is charged on PaidContributionBase and Dop on
    ''' AdditionalContributionBase, unless an override replaces it.
    ''' </summary>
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

    Public Property TaxBaseBeforeExemption As Decimal
    Public Property TaxExemption As Decimal
    Public Property TaxBase As Decimal

    Public Property PersonalTax As Decimal
    Public Property Net As Decimal
    Public Property EffectiveNet As Decimal

End Class
