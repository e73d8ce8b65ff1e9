''' <summary>
''' Holds one link between a student and a guardian, with relationship text and a flag marking the
''' primary contact.
''' </summary>
Public Class Almanac_Student_Guardian
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Guardian_ID As Integer
    Public Property Student_Name As String
    Public Property Guardian_Name As String
    Public Property Relationship As String
    Public Property Primary_Contact As Boolean
End Class
