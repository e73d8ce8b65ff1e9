' Bundles subjects, subject types and type fields with an optional subject ID and display name,
' and uses Newtonsoft.Json attributes to give them snake_case keys.
Imports Newtonsoft.Json

Public Class Client_Subject_Data_Out
    ''' <summary>
    ''' Database has no JsonProperty attribute, so it serializes under its own name.
    ''' </summary>
    Public Property Database As String
    <JsonProperty("subjects")>
    Public Property Subjects As List(Of Client_Subject_Result)
    <JsonProperty("types")>
    Public Property Types As List(Of Client_Subject_Type_Result)
    <JsonProperty("type_fields")>
    Public Property Type_Fields As List(Of Client_Subject_Field_Result)
    <JsonProperty("subject_id")>
    Public Property Subject_ID As Integer?
    <JsonProperty("display_name")>
    Public Property Display_Name As String
End Class
