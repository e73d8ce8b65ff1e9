''' <summary>
''' Holds a guardian's contact details, and Display_Name joins first and last name with a space and
''' then trims it, so a missing part leaves no stray space.
''' </summary>
Public Class Almanac_Guardian
    Public Property ID As Integer
    Public Property First_Name As String
    Public Property Last_Name As String
    Public Property Email As String
    Public Property Phone As String

    Public ReadOnly Property Display_Name As String
        Get
            Return $"{First_Name} {Last_Name}".Trim()
        End Get
    End Property
End Class
