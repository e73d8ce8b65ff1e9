' Plain data holder for one term within an academic year, with its dates kept as strings rather
' than parsed dates.
Imports Newtonsoft.Json

Public Class Almanac_Academic_Term

    Public Property ID As Integer
    Public Property Academic_Year_ID As Integer
    Public Property Academic_Year As String
    Public Property Name As String
    Public Property Start_Date As String
    Public Property End_Date As String
    Public Property Sequence_No As Integer

End Class
