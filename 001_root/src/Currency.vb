''' <summary>
''' A foreign currency's id, name, description and decimal exchange rate.
''' </summary>
Public Class Currency
    Public Property ID As Integer
    Public Property Name As String
    Public Property Description As String

    Public Property Rate As Decimal

End Class
