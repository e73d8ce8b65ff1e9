' Records whether grading for one named period, subject and class in an academic year is locked,
' carrying display names beside each ID.
Imports Newtonsoft.Json

Public Class Almanac_Grade_Period_Lock

    Public Property ID              As Integer
    Public Property Academic_Year_ID As Integer
    Public Property Academic_Year  As String
    Public Property Period_Name    As String

    Public Property Subject_ID     As Integer
    Public Property Subject_Title  As String

    Public Property Class_ID       As Integer
    Public Property Class_Name     As String

    Public Property Locked         As Boolean
    ''' <summary>
    ''' Nullable, so Nothing means no locking user ID is set.
    ''' </summary>
    Public Property Locked_By      As Integer?
    Public Property Locked_At      As String

End Class
