''' <summary>
''' Wraps a list of Educational_Direction records, each with an ID, name and description.
''' </summary>
Public Class Educational_Directions
    Public Property List As New List(Of Educational_Direction)
End Class
Public Class Educational_Direction
    Public Property ID As Integer
    Public Property Name As String
    Public Property Description As String
End Class
