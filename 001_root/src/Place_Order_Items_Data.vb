''' <summary>
''' Holds one order line as a card ID with decimal quantity and price.
''' </summary>
Public Class Place_Order_Items_Data
    Public Property Card_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price As Decimal
End Class
