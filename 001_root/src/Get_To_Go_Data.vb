''' <summary>
''' Carries a single integer Last_ID for a ToGo data request.
''' </summary>
Public Class Get_To_Go_Data
    Public Property Last_ID As Integer
End Class
