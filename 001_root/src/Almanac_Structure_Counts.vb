' Carries totals of academic years, classes, subjects, students and staff, read from JSON.
Imports Newtonsoft.Json

Public Class Almanac_Structure_Counts

    ''' <summary>
    ''' Maps the snake_case key; the other names match Json.NET's default case-insensitive lookup.
    ''' </summary>
    <JsonProperty("academic_years")>
    Public Property Academic_Years As Integer

    Public Property Classes As Integer
    Public Property Subjects As Integer
    Public Property Students As Integer
    Public Property Staff As Integer

End Class
