' Defines one response envelope: each operation reports Success, Message and Status and fills
' whichever typed result properties apply, while the rest stay Nothing. Newtonsoft.Json serializes
' it. Properties marked with JsonProperty are written under the lowercase key given in the
' attribute, and unmarked ones keep their property name under default settings. Clients must read
' each result under exactly the key chosen here, so renaming a property or an attribute changes
' the wire format.
Imports Newtonsoft.Json



Public Class Data_Out
    Public Property Success As Boolean
    Public Property Message As String
    Public Property Status As Get_Data_Result_Status
    Public Property Tables_Data As List(Of Table_Result)
    Public Property Documents_Result As Document_Result
    Public Property Employees_Data As List(Of Emploeyee_Result)
    ''' <summary>
    ''' These are nullable, so an unset value can be serialized distinctly from a real zero.
    ''' </summary>
    Public Property Last_Insert_ID As Integer?
    Public Property First_UID As Integer?
    Public Property GUID As String
    Public Property First_Number As Integer?
    ''' <summary>
    ''' The attribute fixes the JSON key as warrant_save_result whatever the property's casing, and
    ''' the same pattern holds for each attributed property below.
    ''' </summary>
    <JsonProperty("warrant_save_result")>
    Public Property Warrant_Save_Result As Warrant_Save_Data_Out
    Public Property Get_Number_Result As Get_Number_Data_Out
    Public Property States_Result As List(Of Get_Client_State_Out)
    Public Property Uncensused_Quantities_Result As List(Of Uncensused_Quantities_Out)

    Public Property Article_History_By_Year_Result As List(Of Article_History_By_Year_Data_Out_Item)
    Public Property Article_History_Details_Result As List(Of Article_History_Details_Data_Out_Item)
    Public Property Accountant_Client_States_Result As Accountant_Client_States_Out
    Public Property Warehouse_Article_Data_Result As Warehouse_Article_Data_Out
    <JsonProperty("new_company_result")>
    Public Property New_Company_Result As New_Company_Data_Out
    Public Property New_User_Result As New_User_Data_Out
    Public Property Coffee_Bill_Result As Coffee_Bill_Data_Out
    Public Property Article_Reservation_Result As Article_Reservation_Data_Out
    Public Property Article_Reservations_Result As Article_Reservations_Data_Out
    Public Property Fixed_Asset_Depreciations_Result As Fixed_Asset_Depreciations_Data_Out
    Public Property Owners_Report_Result As Owners_Report
    Public Property Financial_Report_Result As Financial_Report
    <JsonProperty("profit_report_result")>
    Public Property Profit_Report_Result As Profit_Report
    Public Property Ai_Chat_Result As Ai_Chat_Result
    Public Property Ai_Rules_Result As Ai_Rules_Result
    Public Property Ai_Number_List_Result As Ai_Number_List_Result
    ''' <summary>
    ''' Ticket, tickets and messages are raw Newtonsoft JSON nodes, so their contents pass through
    ''' without a typed model and keep whatever shape they were built with.
    ''' </summary>
    <JsonProperty("ticket")>
    Public Property Ticket As Newtonsoft.Json.Linq.JObject
    <JsonProperty("tickets")>
    Public Property Tickets As Newtonsoft.Json.Linq.JArray
    <JsonProperty("messages")>
    Public Property Messages As Newtonsoft.Json.Linq.JArray
    <JsonProperty("log")>
    Public Property Operator_Action_Log As Operator_Action_Log_Data_Out
    <JsonProperty("logs")>
    Public Property Operator_Action_Logs As List(Of Operator_Action_Log_Data_Out)
    ''' <summary>
    ''' This is a nullable Long, so the key can carry no value at all or an identifier wider than
    ''' Integer.
    ''' </summary>
    <JsonProperty("next_before_id")>
    Public Property Operator_Action_Log_Next_Before_ID As Long?
    <JsonProperty("country_city_result")>
    Public Property Country_City_Result As Country_City_Data_Out
    <JsonProperty("countries")>
    Public Property Countries As List(Of Root_Country)
    <JsonProperty("cities")>
    Public Property Cities As List(Of Root_City)
    Public Property Coffee_Monitor_Result As Coffee_Monitor_Data_Out
    <JsonProperty("hadisen_result")>
    Public Property Hadisen_Result As Hadisen_Data_Out
    <JsonProperty("client_subject_result")>
    Public Property Client_Subject_Result As Client_Subject_Data_Out
    <JsonProperty("almanac_structure_result")>
    Public Property Almanac_Structure_Result As Almanac_Structure_Data_Out
    <JsonProperty("salary_status_sources")>
    Public Property Salary_Status_Sources As List(Of Salary_Status_Source_Out)
    ''' <summary>
    ''' Request has no JsonProperty attribute, so by default it serializes under the key Request.
    ''' </summary>
    Public Property Request As Remote_Support_Request_Out
End Class
