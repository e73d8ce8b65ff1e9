''' <summary>
''' One fixed asset: purchase price with tax and its tax percentage, acquisition document and date,
''' annual depreciation, optional sale date, sale document and price, plus status and a system
''' timestamp.
''' </summary>
Public Class Fixed_Asset
    Public Property ID As Integer
    Public Property Name As String
    Public Property Price_In_With_Tax As Decimal
    Public Property Tax_In_Percent As Decimal
    Public Property In_Document_Number As Integer
    Public Property From_Date As Date?
    Public Property From_Document_Number As String
    Public Property Annual_Depreciation As Decimal
    Public Property Sale_Date As Date?
    Public Property Sale_Document_Number As String
    Public Property Sale_Price As Decimal
    Public Property Description As String
    Public Property Status As String
    Public Property Systime As Date
End Class
