' Plain data holder for one academic year, with string dates and flags for whether it is current
' and active.
Imports Newtonsoft.Json

Public Class Almanac_Academic_Year

    Public Property ID As Integer
    Public Property Name As String
    Public Property Start_Date As String
    Public Property End_Date As String
    Public Property Is_Current As Boolean
    Public Property Active As Boolean

    ''' <summary>
    ''' Returns Name, so string conversion and list displays show the year's name instead of the
    ''' type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
