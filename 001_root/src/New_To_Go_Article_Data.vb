''' <summary>
''' Describes a new ToGo article with its unit, decimal output price, tax and pieces per packet.
''' </summary>
Public Class New_To_Go_Article_Data
    Public Property Name As String
    Public Property Unit As String
    Public Property Price_Out As Decimal
    Public Property Tax_Out As Decimal
    Public Property Peaces_In_Packet As Integer
End Class
