''' <summary>
''' Describes an order for a company, holding a single items object rather than a list.
''' </summary>
Public Class Place_Order_Data
    Public Property Company_ID As Integer
    Public Property Items As Place_Order_Items_Data
    Public Property Address As String
    Public Property Phone As String
    Public Property Note As String
End Class
