Imports Newtonsoft.Json

''' <summary>
''' One class in one academic year. ToString shows Name only, so two classes with the same name look
''' alike.
''' </summary>
Public Class Almanac_Class 

    Public Property ID As Integer
    Public Property Academic_Year_ID As Integer
    Public Property Academic_Year As String     ' joined from academic_year.name

    Public Property Grade_Level As Integer
    Public Property Section As String
    Public Property Name As String
    Public Property Sector_Code As String       ' "TKJ"
    Public Property Sector_Name As String       ' "Teknik Komputer dan Jaringan"
    Public Property Qualification_Code As String    ' "XII RPL 4"
    Public Property Qualification_Name As String    ' "Rekayasa Perangkat Lunak"
    Public Property Qualification_Level As String    ' "XII"
    ''' <summary>
    ''' Nothing means no homeroom teacher is assigned; check HasValue before reading Value.
    ''' </summary>
    Public Property Homeroom_Staff_ID As Integer? ' nullable
    Public Property Homeroom_Teacher As String  ' joined from staff
    ''' <summary>
    ''' Filled by the query, so setting it here changes no stored data.
    ''' </summary>
    Public Property Student_Count As Integer    ' computed, not a col

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
