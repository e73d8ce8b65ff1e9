''' <summary>
''' Holds counts for one curriculum node's skill, covering attempts, students, incorrect answers and
''' risk students, together with an average score kept as a Decimal.
''' </summary>
Public Class Almanac_Trouble_Spot
    Public Property Curriculum_Node_ID As Integer
    Public Property Subject_ID As Integer
    Public Property Skill_Code As String
    Public Property Skill_Title As String
    Public Property Attempt_Count As Integer
    Public Property Student_Count As Integer
    Public Property Incorrect_Count As Integer
    Public Property Average_Score As Decimal
    Public Property Risk_Student_Count As Integer
End Class
