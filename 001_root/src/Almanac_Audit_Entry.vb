' Holds one audit record: an action by an optional user on an optional entity.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Almanac_Audit_Entry
    Public Property ID As Long
    Public Property User_ID As Integer?
    Public Property Action_Name As String
    Public Property Entity_Type As String
    Public Property Entity_ID As Long?
    ''' <summary>
    ''' JToken accepts any JSON shape: object, array or scalar.
    ''' </summary>
    Public Property Details_JSON As JToken
    Public Property Created_At As String
End Class
