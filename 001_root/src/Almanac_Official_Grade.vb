' Holds one official grade for a student in a subject and class, for a named period of an academic
' year, with joined names for display and audit fields.
Imports Newtonsoft.Json

Public Class Almanac_Official_Grade

    Public Property ID              As Integer
    Public Property Academic_Year_ID As Integer
    Public Property Academic_Year  As String   ' joined from academic_year.name
    Public Property Period_Name    As String   ' e.g. "Nilai Raport 1"

    Public Property Student_ID     As Integer
    Public Property Student_Name   As String

    Public Property Subject_ID     As Integer
    Public Property Subject_Title  As String   ' joined from subject.title

    Public Property Class_ID       As Integer
    Public Property Class_Name     As String   ' joined from class.name

    ''' <summary>
    ''' Decimal keeps two-place values such as 87.55 exact, avoiding binary floating-point rounding.
    ''' </summary>
    Public Property Grade_Value    As Decimal  ' 0.00 – 100.00
    Public Property Note           As String
    ''' <summary>
    ''' Nullable, so Nothing means no creator ID is recorded.
    ''' </summary>
    Public Property Created_By     As Integer?
    Public Property Created_At     As String
    Public Property Updated_At     As String

End Class
