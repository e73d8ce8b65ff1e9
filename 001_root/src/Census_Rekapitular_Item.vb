''' <summary>
''' Holds three Decimal values and one Integer, with no logic of its own.
''' </summary>
Public Class Census_Rekapitular_Item

    Public Property Stapka As Decimal
    Public Property Brojnost As Integer
    Public Property Nabavna As Decimal
    Public Property Iznos As Decimal

End Class
