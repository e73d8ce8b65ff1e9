''' <summary>
''' Carries one admin test record for a subject, with its questions kept as raw JSON text that
''' nothing here parses or checks.
''' </summary>
Public Class Almanac_Admin_Test
    Public Property ID As Integer
    Public Property Subject_ID As Integer
    Public Property Grade_Level As Integer?
    Public Property Title As String
    Public Property Description As String
    Public Property Questions_JSON As String
    Public Property Status As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
    Public Property Updated_At As String

    ''' <summary>
    ''' Shows the test by its Title wherever it is rendered as text, and returns Nothing when Title
    ''' is unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Title
    End Function
End Class
