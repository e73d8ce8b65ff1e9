''' <summary>
''' Carries only the integer ID of the ToGo card to delete.
''' </summary>
Public Class Delete_ToGo_Card
    Public Property ID As Integer
End Class
