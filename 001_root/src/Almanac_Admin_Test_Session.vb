''' <summary>
''' Records one student's result on an admin test, linked through Admin_Test_ID and Student_ID.
''' </summary>
Public Class Almanac_Admin_Test_Session
    Public Property ID As Integer
    Public Property Admin_Test_ID As Integer
    Public Property Student_ID As Integer
    Public Property Question_Count As Integer
    Public Property Correct_Count As Integer
    ''' <summary>
    ''' Stored on its own and never recomputed here from Correct_Count and Question_Count, so the
    ''' three can disagree.
    ''' </summary>
    Public Property Score_Percent As Decimal
    Public Property Details_JSON As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
End Class
