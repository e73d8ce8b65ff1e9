''' <summary>
''' Records one student's attempt keyed by Quiz_ID, with question counts and a percentage score.
''' </summary>
Public Class Almanac_Quiz_Session
    Public Property ID As Integer
    Public Property Quiz_ID As Integer
    Public Property Student_ID As Integer
    Public Property Question_Count As Integer
    Public Property Correct_Count As Integer
    Public Property Score_Percent As Decimal
    ''' <summary>
    ''' Per-attempt detail, kept as unparsed JSON text.
    ''' </summary>
    Public Property Details_JSON As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
End Class
