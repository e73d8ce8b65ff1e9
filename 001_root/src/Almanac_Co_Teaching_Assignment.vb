''' <summary>
''' Holds one co-teaching assignment that links an additional teacher to a class subject, with a
''' nullable primary staff ID, a plain Integer additional staff ID that is 0 when unset, a role,
''' permissions as JSON text and timestamps kept as strings.
''' </summary>
Public Class Almanac_Co_Teaching_Assignment
    Public Property ID As Integer
    Public Property Class_Subject_ID As Integer
    Public Property Class_ID As Integer
    Public Property Class_Name As String
    Public Property Subject_ID As Integer
    Public Property Subject_Title As String
    Public Property Primary_Staff_ID As Integer?
    Public Property Primary_Teacher_Name As String
    Public Property Additional_Staff_ID As Integer
    Public Property Additional_Teacher_Name As String
    Public Property Assignment_Role As String
    Public Property Permissions_JSON As String
    Public Property Note As String
    Public Property Created_At As String
    Public Property Updated_At As String
End Class
