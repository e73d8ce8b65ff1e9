' Plain data classes with no methods or shared state, whose JsonProperty attributes bind lowercase
' snake_case JSON keys to the properties when Json.NET serializes or deserializes them.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Salary_Status_Setting_Out
    <JsonProperty("section")>
    Public Property Section As String
    <JsonProperty("key0")>
    Public Property Key0 As String
    <JsonProperty("value")>
    Public Property Value As JToken
End Class

Public Class Warrant_Save_Data_Out
    <JsonProperty("request_id")>
    Public Property Request_ID As String
    <JsonProperty("save_mode")>
    Public Property Save_Mode As String
    <JsonProperty("warrant_uid")>
    Public Property Warrant_UID As Integer
    <JsonProperty("warrant_number")>
    Public Property Warrant_Number As Integer
    <JsonProperty("items_received")>
    Public Property Items_Received As Integer
    <JsonProperty("items_saved")>
    Public Property Items_Saved As Integer
    ''' <summary>
    ''' Nullable, so an absent or null index stays Nothing instead of 0, which would look like the
    ''' first item.
    ''' </summary>
    <JsonProperty("failed_item_index")>
    Public Property Failed_Item_Index As Integer?
    <JsonProperty("retryable")>
    Public Property Retryable As Boolean
    <JsonProperty("already_completed")>
    Public Property Already_Completed As Boolean
    <JsonProperty("sql_state")>
    Public Property Sql_State As String
    <JsonProperty("error_number")>
    Public Property Error_Number As Integer?
    ''' <summary>
    ''' Has no initializer, so it stays Nothing when the key is missing; check it before iterating.
    ''' </summary>
    <JsonProperty("item_ids")>
    Public Property Item_IDs As List(Of Integer)
End Class
