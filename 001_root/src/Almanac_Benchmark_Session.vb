''' <summary>
''' Stores one benchmark result for a student and subject over a period, with question counts,
''' percentage score and time taken.
''' </summary>
Public Class Almanac_Benchmark_Session
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Subject_ID As Integer
    ''' <summary>
    ''' The period bounds are plain strings, so no date format and no start-before-end order is
    ''' enforced here.
    ''' </summary>
    Public Property Period_Start As String
    Public Property Period_End As String
    Public Property Question_Count As Integer
    Public Property Correct_Count As Integer
    Public Property Score_Percent As Decimal
    Public Property Duration_Seconds As Integer
    Public Property Details_JSON As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
End Class
