''' <summary>
''' Wraps a list of Leson records with ID, name and Duration.
''' </summary>
Public Class Lesons
    Public Property List As New List(Of Leson)
End Class
Public Class Leson
    Public Property ID As Integer
    Public Property Name As String
    Public Property Duration As Integer
End Class
