' Describes one client subject for Newtonsoft.Json, mapping snake_case JSON keys onto properties
' for type details, status, audit fields and free-form field values.
Imports Newtonsoft.Json

Public Class Client_Subject_Result
    ''' <summary>
    ''' Id, Active and Note carry no attribute and keep their own names, which Newtonsoft matches
    ''' case-insensitively when reading.
    ''' </summary>
    Public Property Id As Integer
    <JsonProperty("client_id")>
    Public Property Client_ID As Integer
    <JsonProperty("type_id")>
    Public Property Type_ID As Integer
    <JsonProperty("type_code")>
    Public Property Type_Code As String
    <JsonProperty("type_name")>
    Public Property Type_Name As String
    <JsonProperty("display_name")>
    Public Property Display_Name As String
    Public Property Active As Boolean
    Public Property Note As String
    <JsonProperty("created_by")>
    Public Property Created_By As Integer?
    <JsonProperty("created_at")>
    Public Property Created_At As String
    <JsonProperty("updated_at")>
    Public Property Updated_At As String
    ''' <summary>
    ''' Fields maps string keys to string values, so every field value travels as text.
    ''' </summary>
    Public Property Fields As Dictionary(Of String, String)
End Class
