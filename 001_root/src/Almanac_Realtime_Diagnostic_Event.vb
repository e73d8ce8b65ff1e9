''' <summary>
''' Captures a single answered question in a diagnostic run: the item, its difficulty, its
''' correctness and the student's score before and after.
''' </summary>
Public Class Almanac_Realtime_Diagnostic_Event
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Subject_ID As Integer
    Public Property Curriculum_Node_ID As Integer
    Public Property Question_ID As Integer
    Public Property Difficulty As Integer
    Public Property Correct As Boolean
    ''' <summary>
    ''' Both scores are stored as given, and nothing here derives Score_After from Score_Before,
    ''' Difficulty or Correct.
    ''' </summary>
    Public Property Score_Before As Integer
    Public Property Score_After As Integer
    Public Property Response_Text As String
    Public Property Duration_Seconds As Integer
    Public Property Created_By As Integer?
    Public Property Created_At As String
End Class
