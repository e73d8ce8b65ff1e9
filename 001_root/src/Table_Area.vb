''' <summary>
''' Table_Areas keeps a list of Table_Area records, each holding an ID, name, position and size, and
''' both classes store the Company passed to their constructor.
''' </summary>
Public Class Table_Areas
    Public XX As Company
    Public Property List As New List(Of Table_Area)
    Public Sub New(Company As Company)
        XX = Company
    End Sub
    Public Sub Read(Reload As Boolean)

    End Sub

End Class
Public Class Table_Area
    Public Property XX As Company
    Public Sub New(Company As Company)
        XX = Company
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property LocationX As Integer
    Public Property LocationY As Integer
    Public Property Width As Integer
    Public Property Height As Integer
End Class
