' Describes one room: its code, name, type, capacity, location, accessibility features and a
' free-text note.
Imports Newtonsoft.Json

Public Class Almanac_Room
    Public Property ID As Integer
    Public Property Room_Code As String
    Public Property Name As String
    Public Property Room_Type As String
    Public Property Capacity As Integer
    Public Property Location As String
    Public Property Accessibility_Features As String
    Public Property Note As String
End Class
