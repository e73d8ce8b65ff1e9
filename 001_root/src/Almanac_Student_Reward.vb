''' <summary>
''' Records a reward given to a student: title, description, category, points, award time as text,
''' and an optional creator.
''' </summary>
Public Class Almanac_Student_Reward
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Student_Name As String
    Public Property Title As String
    Public Property Description As String
    Public Property Category As String
    Public Property Points As Integer
    Public Property Awarded_At As String
    Public Property Created_By As Integer?
End Class
