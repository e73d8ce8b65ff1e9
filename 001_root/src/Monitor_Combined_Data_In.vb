''' <summary>
''' Max_Items keeps its default of 240 when the caller omits it.
''' </summary>
Public Class Monitor_Combined_Data_In
    Public Property Database As String
    Public Property From_Date As String
    Public Property Max_Items As Integer = 240
End Class
