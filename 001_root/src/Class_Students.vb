''' <summary>
''' Wraps a list of Class_Student records that link a student ID to a class ID; the default indexer
''' reads and writes that list by position.
''' </summary>
Public Class Class_Students
    Public Property List As New List(Of Class_Student)

    Default Public Property Item(index As Integer) As Class_Student
        Get
            Return Me.List(index)
        End Get
        Set(value As Class_Student)
            Me.List(index) = value
        End Set
    End Property
End Class

Public Class Class_Student
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Class_ID As Integer
    Public Property Student As Student
    Public Property Book_Number As Integer

End Class
