''' <summary>
''' One employee of the MPIN XML: the amounts written for MpinCalculationSt and the salary details
''' written as its MpinCalculationStDetail rows.
''' </summary>
Public Class MpinEmployeeXmlRow
    Public Property Employee As Emploeyee_Result
    Public Property RedenBroj As Integer
    Public Property DenoviStaz As Integer
    Public Property Gross As Decimal
    Public Property RabotniCasovi As Decimal
    Public Property TotalHours As Decimal
    Public Property ZadPio As Decimal
    Public Property DopPio As Decimal
    Public Property ZadFzo As Decimal
    Public Property DopFzo As Decimal
    Public Property ZadPovreda As Decimal
    Public Property DopPovreda As Decimal
    Public Property ZadVrabotuvanje As Decimal
    Public Property DopVrabotuvanje As Decimal
    Public Property ZadBeneficiran As Decimal
    Public Property DopBeneficiran As Decimal
    Public Property PersonalenDanok As Decimal
    Public Property Neto As Decimal
    Public Property EfektivnoNeto As Decimal
    Public Property DanocnoOslob As Decimal
    Public Property Details As List(Of SalaryDetailRow) = New List(Of SalaryDetailRow)
End Class
