' Data-transfer classes that Newtonsoft.Json reads and writes, grouped as container results that
' hold lists of item classes. JsonProperty attributes bind snake_case JSON keys to the underscored
' property names. Properties without an attribute bind under their own names. The classes carry no
' behaviour apart from one computed amount and two ToString overrides for display.
Imports Newtonsoft.Json

Public Class Ai_Number_List_Result
    Public Property Document_Base As String
    Public Property Year As Integer
    Public Property Items As List(Of Ai_Number_List_Item_Result)
End Class

Public Class Ai_Number_List_Item_Result
    Public Property Document_Name As String
    Public Property Number As Integer
End Class

Public Class Ai_Chat_Result
    Public Property Sessions As List(Of Ai_Chat_Session_Result)
    Public Property Messages As List(Of Ai_Chat_Message_Result)
End Class

Public Class Hadisen_Summary_Out
    ''' <summary>
    ''' Only the two totals are renamed for JSON; Balance has no attribute, so it travels as
    ''' "Balance" in the same object.
    ''' </summary>
    <JsonProperty("total_debit")>
    Public Property Total_Debit As Decimal

    <JsonProperty("total_credit")>
    Public Property Total_Credit As Decimal

    Public Property Balance As Decimal
End Class

Public Class Hadisen_Movement_Out
    Public Property Id As Integer
    Public Property Guid As String

    <JsonProperty("movement_date")>
    Public Property Movement_Date As String

    <JsonProperty("movement_type")>
    Public Property Movement_Type As Integer

    <JsonProperty("type_name")>
    Public Property Type_Name As String

    Public Property Description As String

    ''' <summary>
    ''' Debit and credit stay separate fields, so a consumer can tell which side a movement falls on
    ''' without checking signs.
    ''' </summary>
    <JsonProperty("debit_amount")>
    Public Property Debit_Amount As Decimal

    <JsonProperty("credit_amount")>
    Public Property Credit_Amount As Decimal

    Public Property Balance As Decimal

    <JsonProperty("created_at")>
    Public Property Created_At As String

    ''' <summary>
    ''' Nullable, so a JSON null or a missing creator becomes Nothing rather than a default of zero.
    ''' </summary>
    <JsonProperty("created_by")>
    Public Property Created_By As Integer?
End Class

Public Class Hadisen_Data_Out
    Public Property Database As String
    Public Property Summary As Hadisen_Summary_Out
    Public Property Movements As List(Of Hadisen_Movement_Out)
End Class

Public Class Client_Subject_Type_Result
    <JsonProperty("id")>
    Public Property Id As Integer

    <JsonProperty("code")>
    Public Property Code As String

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("active")>
    Public Property Active As Boolean

    <JsonProperty("sort_order")>
    Public Property Sort_Order As Integer
End Class

Public Class Client_Subject_Field_Result
    <JsonProperty("id")>
    Public Property Id As Integer

    <JsonProperty("type_id")>
    Public Property Type_ID As Integer

    <JsonProperty("field_key")>
    Public Property Field_Key As String

    ''' <summary>
    ''' Label is the only field in this class without a JsonProperty, so its JSON key is "Label"
    ''' rather than lower case.
    ''' </summary>
    Public Property Label As String

    <JsonProperty("data_type")>
    Public Property Data_Type As String

    <JsonProperty("required")>
    Public Property Required As Boolean

    <JsonProperty("sort_order")>
    Public Property Sort_Order As Integer

    <JsonProperty("active")>
    Public Property Active As Boolean
End Class

Public Class Remote_Support_Request_Out
    Public Property RequestId As String
    Public Property DeviceId As String
    Public Property RequestType As String
    Public Property Status As String
    Public Property ImageBase64 As String
    Public Property ErrorMessage As String
    Public Property CreatedAt As String
    Public Property PickedAt As String
    Public Property CompletedAt As String
End Class

Public Class Coffee_Monitor_Item
    Public Property Id As Integer
    Public Property Source As String
    Public Property Table_Number As Integer
    Public Property Number As Integer

    Public Property Article_ID As Integer

    Public Property Article_Name As String

    Public Property Quantity As Decimal

    ''' <summary>
    ''' Nullable, so an item can arrive without a price; Amount below relies on this.
    ''' </summary>
    Public Property Price_Out As Decimal?

    Public Property Note As String

    Public Property Client_ID As Integer?

    Public Property Client_Name As String

    Public Property Waiter_ID As Integer?

    Public Property Waiter_Name As String

    Public Property Created As DateTime?
    Public Property Prepared As DateTime?

    ''' <summary>
    ''' Read-only and derived on each read, with no stored value behind it; Newtonsoft writes it
    ''' when serializing but cannot set it when reading.
    ''' </summary>
    Public ReadOnly Property Amount As Decimal
        Get
            ' A missing price counts as zero: Quantity 2.5 with Price_Out 80 gives 200, and
            ' Quantity 3 with Price_Out Nothing gives 0.
            Return Quantity * If(Price_Out, 0D)
        End Get
    End Property
End Class

Public Class Coffee_Monitor_Data_Out
    Public Property Database As String
    ''' <summary>
    ''' Both lists hold the same item type, so an item's shape does not tell which list it came
    ''' from.
    ''' </summary>
    Public Property Open_Tables As List(Of Coffee_Monitor_Item)
    Public Property Unprepared_Items As List(Of Coffee_Monitor_Item)
End Class

Public Class Root_Country
    Public Property ID As Integer
    Public Property Code As String
    Public Property Name As String
    Public Property Name_MK As String
    Public Property Name_EN As String
    Public Property Name_SQ As String
    Public Property Active As Boolean
    Public Property Sort_Order As Integer

    ''' <summary>
    ''' Falls back to an empty string when Name is Nothing, so code that shows the object through
    ''' ToString never gets Nothing; the other name variants are not used here.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(Me.Name, String.Empty)
    End Function
End Class

Public Class Root_City
    Public Property ID As Integer
    Public Property Country_ID As Integer
    Public Property Country_Code As String
    Public Property Name As String
    Public Property Name_MK As String
    Public Property Name_EN As String
    Public Property Name_SQ As String
    Public Property Active As Boolean
    Public Property Sort_Order As Integer

    ''' <summary>
    ''' Same rule as Root_Country: Name, or an empty string when it is Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(Me.Name, String.Empty)
    End Function
End Class

''' <summary>
''' Countries and cities come as two flat lists; nothing in these classes checks that a city's
''' Country_ID matches a listed country.
''' </summary>
Public Class Country_City_Data_Out
    Public Property Countries As List(Of Root_Country)
    Public Property Cities As List(Of Root_City)
End Class
