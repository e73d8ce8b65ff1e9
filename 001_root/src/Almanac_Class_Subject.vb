''' <summary>
''' Holds one subject assigned to a class, where the teacher staff ID and weekly hours are nullable
''' and so may be Nothing.
''' </summary>
Public Class Almanac_Class_Subject
    Public Property ID As Integer
    Public Property Class_ID As Integer
    Public Property Subject_ID As Integer
    Public Property Subject_Title As String
    Public Property Teacher_Staff_ID As Integer?
    Public Property Teacher_Name As String
    Public Property Weekly_Hours As Decimal?
End Class
