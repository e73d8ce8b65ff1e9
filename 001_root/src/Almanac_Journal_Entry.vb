''' <summary>
''' Holds one journal entry for a class, where subject, student and grade are nullable so an entry
''' can omit any of them, and the entry date is kept as text.
''' </summary>
Public Class Almanac_Journal_Entry
    Public Property ID As Integer
    Public Property Class_ID As Integer
    Public Property Class_Name As String
    Public Property Subject_ID As Integer?
    Public Property Subject_Title As String
    Public Property Student_ID As Integer?
    Public Property Student_Name As String
    Public Property Entry_Date As String
    Public Property Entry_Type As String
    Public Property Title As String
    Public Property Description As String
    Public Property Grade_Value As Decimal?
End Class
