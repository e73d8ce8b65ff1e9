''' <summary>
''' Holds one timetable slot: a weekday number, start and end times as text, and the class, subject
''' and staff member, each as an optional ID plus a name.
''' </summary>
Public Class Almanac_Schedule_Entry
    Public Property ID As Integer
    Public Property Day_Of_Week As Integer
    Public Property Start_Time As String
    Public Property End_Time As String
    Public Property Class_ID As Integer?
    Public Property Class_Name As String
    Public Property Subject_ID As Integer?
    Public Property Subject_Name As String
    Public Property Staff_ID As Integer?
    Public Property Staff_Name As String
    Public Property Room_Name As String
    Public Property Note As String
End Class
