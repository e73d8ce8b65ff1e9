''' <summary>
''' One employee's row of an MPIN calculation for a month, holding days, hours, gross, each Zad/Dop
''' contribution pair, personal tax, net, effective net and tax exemption, and a list of detail
''' rows.
''' </summary>
Public Class MpinCalculationSt
    Inherits BaseEntity

    Public Property RedenBroj As Integer
    Public Property VrabotenEmbg As String
    Public Property SifraOpstina As String
    Public Property TransakciskaSmetka As String
    Public Property DenoviStazVkVrab As Integer
    Public Property BrutoIznosVkVrab As Decimal
    Public Property ZadPIOIznosVkVrab As Decimal
    Public Property DopPIOIznosVkVrab As Decimal
    Public Property ZadFZOIznosVkVrab As Decimal
    Public Property DopFZOIznosVkVrab As Decimal
    Public Property ZadPovredaRabIznosVkVrab As Decimal
    Public Property DopPovredaRabIznosVkVrab As Decimal
    Public Property ZadVrabotuvanjeIznosVkVrab As Decimal
    Public Property DopVrabotuvanjeIznosVkVrab As Decimal
    Public Property ZadBenefStazIznosVkVrab As Decimal
    Public Property DopBenefStazIznosVkVrab As Decimal
    Public Property PersonalenDanokIznosVkVrab As Decimal
    Public Property NetoIznosVkVrab As Decimal
    Public Property EfektivnoNetoIznosVkVrab As Decimal
    Public Property DanocnoOslobIznosVkVrab As Decimal
    ''' <summary>
    ''' Keeps fractional hours, while the detail row's BrojCasovi holds them truncated to a whole
    ''' number.
    ''' </summary>
    Public Property RabotniCasoviVkVrab As Decimal
    ''' <summary>
    ''' XmlElement makes XmlSerializer write each detail as a repeated element directly inside this
    ''' row, with no wrapping list element.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("MpinCalculationStDetail")>
    Public Property MpinCalculationStDetail As List(Of MpinCalculationStDetail)
End Class
