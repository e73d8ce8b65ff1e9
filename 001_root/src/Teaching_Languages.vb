''' <summary>
''' Wraps a list of teaching languages with index access and lookup by ID, where each entry is a
''' plain record of ID, name and code.
''' </summary>
Public Class Teaching_Languages
    Public List As List(Of Teaching_Language)

    Public Sub New()
        List = New List(Of Teaching_Language)()
    End Sub

    Default Public Property Item(Index As Integer) As Teaching_Language
        Get
            ' Reads straight from List, so an index outside its range throws.
            Return List(Index)
        End Get
        Set(value As Teaching_Language)
            List(Index) = value
        End Set
    End Property

    Public Function FromID(ID As Integer) As Teaching_Language
        ' Returns the first entry whose ID matches, or Nothing when none does.
        Return List.Find(Function(x) x.ID = ID)
    End Function
End Class


Public Class Teaching_Language
    Public Property ID As Integer
    Public Property Name As String
    Public Property Code As String
End Class
