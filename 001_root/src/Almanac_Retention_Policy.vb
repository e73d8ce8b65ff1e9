' Sets how long, in months, one data category is kept, on what legal basis, and what happens at
' expiry.
Imports Newtonsoft.Json.Linq

Public Class Almanac_Retention_Policy
    Public Property ID As Long
    Public Property Data_Category As String
    Public Property Retention_Months As Integer
    Public Property Legal_Basis As String
    Public Property Action_On_Expiry As String
    Public Property Updated_By As Integer?
    Public Property Updated_At As String
End Class
