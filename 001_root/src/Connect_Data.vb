''' <summary>
''' Carries only a database name for a connection request.
''' </summary>
Public Class Connect_Data
    Public Property Database As String
End Class
