''' <summary>
''' Holds one teacher-made quiz for a subject, with its questions kept as raw JSON text.
''' </summary>
Public Class Almanac_Teacher_Quiz
    Public Property ID As Integer
    Public Property Subject_ID As Integer
    Public Property Title As String
    Public Property Description As String
    Public Property Questions_JSON As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
    Public Property Updated_At As String

    ''' <summary>
    ''' Shows the quiz by its Title in text displays, and returns Nothing when Title is unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title
    End Function
End Class
