''' <summary>
''' Describes one school resource with its code, name, type, quantity and condition, optionally
''' placed in a room by ID and name.
''' </summary>
Public Class Almanac_School_Resource
    Public Property ID As Integer
    Public Property Room_ID As Integer?
    Public Property Room_Name As String
    Public Property Resource_Code As String
    Public Property Name As String
    Public Property Resource_Type As String
    Public Property Quantity As Integer
    Public Property Condition_Status As String
    Public Property Note As String
End Class
