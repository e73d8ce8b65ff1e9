''' <summary>
''' Stores one screening result for a student and subject over a period, with a risk band alongside
''' the count-based score.
''' </summary>
Public Class Almanac_Screener_Session
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Subject_ID As Integer
    Public Property Period_Start As String
    Public Property Period_End As String
    Public Property Question_Count As Integer
    Public Property Correct_Count As Integer
    Public Property Score_Percent As Decimal
    ''' <summary>
    ''' Free text with no fixed set of values enforced here, and nothing ties it to Score_Percent.
    ''' </summary>
    Public Property Risk_Band As String
    Public Property Duration_Seconds As Integer
    Public Property Details_JSON As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
End Class
