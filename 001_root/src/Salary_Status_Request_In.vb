''' <summary>
''' Pairs a Year with a list of database names, and the list starts empty rather than Nothing.
''' </summary>
Public Class Salary_Status_Request_In
    Public Property Year As Integer
    Public Property Databases As New List(Of String)
End Class
