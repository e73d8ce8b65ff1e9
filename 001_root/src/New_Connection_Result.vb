''' <summary>
''' Holds a success flag and a message string for a connection result.
''' </summary>
Public Class New_Connection_Result
    Public Property Success As Boolean
    Public Property Message As String
End Class
