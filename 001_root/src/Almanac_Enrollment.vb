' Links one student to one class in one academic year, using IDs only.
Imports Newtonsoft.Json

Public Class Almanac_Enrollment

    Public Property ID As Integer
    Public Property Academic_Year_ID As Integer
    Public Property Class_ID As Integer
    Public Property Student_ID As Integer

End Class
