''' <summary>
''' Holds two payroll data shapes: MpinCalculation, a set of payer-level codes and decimal totals
''' that carries its detail rows in the MpinCalculationSt list, and SalaryEmployeeInput, a
''' per-employee record. SalaryEmployeeInput.FromEmployee copies an Emploeyee_Result into the input
''' shape and passes each numeric source field through one of two private converters. A missing or
''' unparseable gross salary becomes 0, while working hours and every override stay Nothing. This
''' lets later code tell "no override" apart from an override of zero.
''' </summary>
Public Class MpinCalculation
    Inherits BaseEntity

    Public Property EdbIsplatitel As String
    Public Property SifraVidObvrznik As String
    Public Property VoImeNaObvrznikEdb As String
    Public Property SifraVidObvrska As String
    Public Property MesecPridonesi As String
    Public Property GodinaPridonesi As Integer
    Public Property BrojVraboteni As Integer
    Public Property BrutoIznosVk As Decimal
    Public Property ZadPIOIznosVk As Decimal
    Public Property DopPIOIznosVk As Decimal
    Public Property ZadFZOIznosVk As Decimal
    Public Property DopFZOIznosVk As Decimal
    Public Property ZadPovredaRabIznosVk As Decimal
    Public Property DopPovredaRabIznosVk As Decimal
    Public Property ZadVrabotuvanjeIznosVk As Decimal
    Public Property DopVrabotuvanjeIznosVk As Decimal
    Public Property ZadBenefStazIznosVk As Decimal
    Public Property DopBenefStazIznosVk As Decimal
    Public Property PersonalenDanokIznosVk As Decimal
    Public Property NetoIznosVk As Decimal
    Public Property EfektivnoNetoIznosVk As Decimal
    Public Property DanocnoOslobIznosVk As Decimal
    Public Property Zabeleska As String
    ''' <summary>
    ''' With XmlElement on a list, XmlSerializer writes each item as a repeated MpinCalculationSt
    ''' element directly inside the parent, without a wrapping collection element.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("MpinCalculationSt")>
    Public Property MpinCalculationSt As List(Of MpinCalculationSt)

End Class

Public Class SalaryEmployeeInput
    Public Property ID As Integer
    Public Property User_ID As Integer
    Public Property Company_ID As String
    Public Property Name As String
    Public Property Surname As String
    Public Property Embg As String
    Public Property Municipality_Code As String
    Public Property Bank_Account_Number As String
    Public Property Gross_Sallary As Decimal
    Public Property Working_Hours As Decimal?
    ''' <summary>
    ''' Nullable so that an unknown value stays Nothing; FromEmployee fills Working_Hours through
    ''' ToNullableDecimal but never assigns Working_Days.
    ''' </summary>
    Public Property Working_Days As Integer?

    ' Прилагодлив слој за работен однос.
    Public Property SifraRabotenOdnos As String = "0050"
    ''' <summary>
    ''' These two defaults apply to every instance, including those built by FromEmployee, which
    ''' assigns none of the fields from here through NadlezenOrganEdb.
    ''' </summary>
    Public Property SifraTipRabotenCas As String = "001"
    Public Property BrojDogovor As String
    Public Property DatumPocetok As Date?
    Public Property DatumZavrsuvanje As Date?
    Public Property SifraDvizenje As String
    Public Property SifraPodracnoZdravstvo As String
    Public Property SifraOsloboduvanje As String
    Public Property NadlezenOrganEdb As String

    ' Optional manual overrides per employee.
    Public Property OverrideZadPIO As Decimal?
    Public Property OverrideDopPIO As Decimal?
    Public Property OverrideZadFZO As Decimal?
    Public Property OverrideDopFZO As Decimal?
    Public Property OverrideZadPovredaRab As Decimal?
    Public Property OverrideDopPovredaRab As Decimal?
    Public Property OverrideZadVrabotuvanje As Decimal?
    Public Property OverrideDopVrabotuvanje As Decimal?
    Public Property OverrideZadBenefStaz As Decimal?
    Public Property OverrideDopBenefStaz As Decimal?
    Public Property OverridePersonalTax As Decimal?
    Public Property OverrideNet As Decimal?
    Public Property OverrideEffectiveNet As Decimal?

    ''' <summary>
    ''' Throws ArgumentNullException for a null employee; Embg takes the source PID, strings are
    ''' copied unchanged, and only numeric fields are converted.
    ''' </summary>
    Public Shared Function FromEmployee(employee As Emploeyee_Result) As SalaryEmployeeInput
        If employee Is Nothing Then Throw New ArgumentNullException(NameOf(employee))

        Return New SalaryEmployeeInput With {
            .ID = employee.ID,
            .User_ID = employee.User_ID,
            .Company_ID = employee.Company_ID,
            .Name = employee.Name,
            .Surname = employee.Surname,
            .Embg = employee.PID,
            .Municipality_Code = employee.Municipality_Code,
            .Bank_Account_Number = employee.Bank_Account_Number,
            .Gross_Sallary = ToDecimal(employee.Gross_Sallary),
            .Working_Hours = ToNullableDecimal(employee.Working_Hours),
            .OverrideZadPIO = ToNullableDecimal(employee.Zadolzitelno_PIO),
            .OverrideDopPIO = ToNullableDecimal(employee.Dopolnitelno_PIO),
            .OverrideZadFZO = ToNullableDecimal(employee.Zadolzitelno_FZO),
            .OverrideDopFZO = ToNullableDecimal(employee.Dopolnitelno_FZO),
            .OverrideZadPovredaRab = ToNullableDecimal(employee.Zadolzitelno_Povreda),
            .OverrideDopPovredaRab = ToNullableDecimal(employee.Dopolnitelno_Povreda),
            .OverrideZadVrabotuvanje = ToNullableDecimal(employee.Zadolzitelno_Vrabotuvanje),
            .OverrideDopVrabotuvanje = ToNullableDecimal(employee.Dopolnitelno_Vrabotuvanje),
            .OverrideZadBenefStaz = ToNullableDecimal(employee.Zadolzitelno_Beneficiran),
            .OverrideDopBenefStaz = ToNullableDecimal(employee.Dopolnitelno_Beneficiran),
            .OverridePersonalTax = ToNullableDecimal(employee.Personalen_Danok),
            .OverrideNet = ToNullableDecimal(employee.Neto_Iznos),
            .OverrideEffectiveNet = ToNullableDecimal(employee.Efektivno_Neto_Iznos)
        }
    End Function

    ''' <summary>
    ''' Example: a boxed Integer 45000 becomes "45000" and parses to 45000D, while Nothing, DBNull
    ''' or text such as "n/a" all give 0D. Decimal.TryParse here follows the current culture's
    ''' separators, so the same text can parse differently on another culture.
    ''' </summary>
    Private Shared Function ToDecimal(value As Object) As Decimal
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0D
        Dim parsed As Decimal
        If Decimal.TryParse(value.ToString(), parsed) Then Return parsed
        Return 0D
    End Function

    ''' <summary>
    ''' Converts the same way as ToDecimal, but null, DBNull and unparseable input return Nothing
    ''' instead of 0D, so an absent override stays distinct from an explicit zero.
    ''' </summary>
    Private Shared Function ToNullableDecimal(value As Object) As Decimal?
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        Dim parsed As Decimal
        If Decimal.TryParse(value.ToString(), parsed) Then Return parsed
        Return Nothing
    End Function
End Class
