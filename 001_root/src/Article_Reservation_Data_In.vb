''' <summary>
''' Carries the inputs of one article reservation request as plain properties; the operator
''' warehouse and due date are nullable and may be left unset.
''' </summary>
Public Class Article_Reservation_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer
    Public Property Client_ID As Integer
    Public Property Warehouse_ID As Integer
    Public Property Operator_Warehouse_ID As Integer?
    Public Property Quantity As Decimal
    Public Property Price_Out As Decimal
    Public Property Due_Date As Date?
    Public Property Note As String
    Public Property Just_Checking As Boolean

End Class
