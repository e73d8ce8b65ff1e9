''' <summary>
''' Holds a lesson plan for a class and subject, optionally tied to a curriculum node through a
''' nullable ID, with the lesson date and status stored as plain strings and objectives, activities,
''' resources and assessment as separate text fields.
''' </summary>
Public Class Almanac_Lesson_Plan
    Public Property ID As Integer
    Public Property Class_ID As Integer
    Public Property Class_Name As String
    Public Property Subject_ID As Integer
    Public Property Subject_Title As String
    Public Property Curriculum_Node_ID As Integer?
    Public Property Skill_Title As String
    Public Property Lesson_Date As String
    Public Property Title As String
    Public Property Objectives As String
    Public Property Activities As String
    Public Property Resources As String
    Public Property Assessment As String
    Public Property Status As String
End Class
