''' <summary>
''' Carries a database name plus optional nullable warehouse, status and year values.
''' </summary>
Public Class Article_Reservation_List_Data_In
    Public Property Database As String

    Public Property Warehouse_ID As Integer?

    Public Property Status As Integer?

    Public Property Year As Integer?
End Class
