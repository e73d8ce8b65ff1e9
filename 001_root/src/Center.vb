''' <summary>
''' Centers wraps a list of Center records, each with optional X and Y location values.
''' </summary>
Public Class Centers
    Public Property List As New List(Of Center)
End Class
Public Class Center
    Public Property ID As Integer
    Public Property Name As String
    Public Property Location_X As Integer?
    Public Property Location_Y As Integer?

End Class
