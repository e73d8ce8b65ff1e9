''' <summary>
''' Data classes that carry a profit report as JSON through Newtonsoft.Json. Profit_Report is the
''' root: it holds a success flag with a message, the database and date range, one
''' Profit_Report_Summary, several breakdown lists of Profit_Report_Row, and a list of
''' Profit_Report_Warning. The JsonProperty attributes give multi-word members snake_case JSON
''' names. Owner_Report_Metric is a separate key, title and value triple, with Value typed As Object
''' so it can hold any value.
''' </summary>
Public Class Owner_Report_Metric
    Public Property Key As String
    Public Property Title As String
    Public Property Value As Object
End Class

''' <summary>
''' Root object of the report. If Success is False, Message presumably carries the reason.
''' </summary>
Public Class Profit_Report
    Public Property Success As Boolean
    Public Property Message As String
    Public Property Database As String
    ''' <summary>
    ''' The dates are plain strings, so no date parsing or format checking happens in this class.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("from_date")>
    Public Property From_Date As String
    <Newtonsoft.Json.JsonProperty("to_date")>
    Public Property To_Date As String
    ''' <summary>
    ''' Summary and every list are created with New, so a new report never holds Nothing in them,
    ''' and an unfilled breakdown is written as an empty JSON array rather than null.
    ''' </summary>
    Public Property Summary As New Profit_Report_Summary
    <Newtonsoft.Json.JsonProperty("by_year")>
    Public Property By_Year As New List(Of Profit_Report_Row)
    <Newtonsoft.Json.JsonProperty("by_month")>
    Public Property By_Month As New List(Of Profit_Report_Row)
    <Newtonsoft.Json.JsonProperty("by_day")>
    Public Property By_Day As New List(Of Profit_Report_Row)
    <Newtonsoft.Json.JsonProperty("by_group")>
    Public Property By_Group As New List(Of Profit_Report_Row)
    <Newtonsoft.Json.JsonProperty("by_article")>
    Public Property By_Article As New List(Of Profit_Report_Row)
    <Newtonsoft.Json.JsonProperty("by_client")>
    Public Property By_Client As New List(Of Profit_Report_Row)
    <Newtonsoft.Json.JsonProperty("by_user")>
    Public Property By_User As New List(Of Profit_Report_Row)
    Public Property Warnings As New List(Of Profit_Report_Warning)
End Class

''' <summary>
''' Adds up the whole report, then splits the same figures into material and service subtotals with
''' matching field names.
''' </summary>
Public Class Profit_Report_Summary
    Public Property Count As Integer
    <Newtonsoft.Json.JsonProperty("document_count")>
    Public Property Document_Count As Integer
    Public Property Quantity As Decimal
    Public Property Turnover As Decimal
    Public Property Cost As Decimal
    Public Property Profit As Decimal
    <Newtonsoft.Json.JsonProperty("margin_percent")>
    Public Property Margin_Percent As Decimal
    ''' <summary>
    ''' Each subtotal block repeats the count, turnover, cost, profit and margin set, so adding a
    ''' measure means adding it to all three blocks and to Profit_Report_Row.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("material_count")>
    Public Property Material_Count As Integer
    <Newtonsoft.Json.JsonProperty("material_turnover")>
    Public Property Material_Turnover As Decimal
    <Newtonsoft.Json.JsonProperty("material_cost")>
    Public Property Material_Cost As Decimal
    <Newtonsoft.Json.JsonProperty("material_profit")>
    Public Property Material_Profit As Decimal
    <Newtonsoft.Json.JsonProperty("material_margin_percent")>
    Public Property Material_Margin_Percent As Decimal
    <Newtonsoft.Json.JsonProperty("service_count")>
    Public Property Service_Count As Integer
    <Newtonsoft.Json.JsonProperty("service_turnover")>
    Public Property Service_Turnover As Decimal
    <Newtonsoft.Json.JsonProperty("service_cost")>
    Public Property Service_Cost As Decimal
    <Newtonsoft.Json.JsonProperty("service_profit")>
    Public Property Service_Profit As Decimal
    <Newtonsoft.Json.JsonProperty("service_margin_percent")>
    Public Property Service_Margin_Percent As Decimal
End Class

''' <summary>
''' One row type is shared by every breakdown list in Profit_Report, so most key fields stay empty
''' for any given list.
''' </summary>
Public Class Profit_Report_Row
    Public Property Key As String
    Public Property Name As String
    ''' <summary>
    ''' The key fields are nullable Integer, so a row can leave unused keys unset, and Newtonsoft
    ''' writes those as null under default settings.
    ''' </summary>
    Public Property Year As Integer?
    Public Property Month As Integer?
    Public Property Day As Integer?
    <Newtonsoft.Json.JsonProperty("group_id")>
    Public Property Group_ID As Integer?
    <Newtonsoft.Json.JsonProperty("group_name")>
    Public Property Group_Name As String
    <Newtonsoft.Json.JsonProperty("article_id")>
    Public Property Article_ID As Integer?
    <Newtonsoft.Json.JsonProperty("client_id")>
    Public Property Client_ID As Integer?
    <Newtonsoft.Json.JsonProperty("user_id")>
    Public Property User_ID As Integer?
    ''' <summary>
    ''' Is_Service is a plain Boolean, so it is always written, as false when not set.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("is_service")>
    Public Property Is_Service As Boolean
    Public Property Count As Integer
    <Newtonsoft.Json.JsonProperty("document_count")>
    Public Property Document_Count As Integer
    Public Property Quantity As Decimal
    Public Property Turnover As Decimal
    Public Property Cost As Decimal
    Public Property Profit As Decimal
    <Newtonsoft.Json.JsonProperty("margin_percent")>
    Public Property Margin_Percent As Decimal
End Class

''' <summary>
''' Describes one report issue, with a code, a message, how many rows it affects and an amount.
''' </summary>
Public Class Profit_Report_Warning
    Public Property Code As String
    Public Property Message As String
    <Newtonsoft.Json.JsonProperty("row_count")>
    Public Property Row_Count As Integer
    Public Property Amount As Decimal
End Class
