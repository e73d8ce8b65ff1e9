''' <summary>
''' Holds one student's action plan as plain auto-properties, with no behaviour or validation of its
''' own.
''' </summary>
Public Class Almanac_Action_Plan
    Public Property ID As Integer
    Public Property Student_ID As Integer
    ''' <summary>
    ''' Nullable, so a plan can exist without a subject attached.
    ''' </summary>
    Public Property Subject_ID As Integer?
    Public Property Plan_Title As String
    Public Property Risk_Band As String
    Public Property Priority_JSON As String
    Public Property Actions_JSON As String
    Public Property Status As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
    Public Property Updated_At As String
End Class
