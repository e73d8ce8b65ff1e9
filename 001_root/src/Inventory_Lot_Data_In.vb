''' <summary>
''' Holds plain data-carrier classes made only of auto-properties, with no methods, validation or
''' shared state. Each instance simply carries values between callers and whatever code reads them.
''' Nullable properties (Integer?, Boolean?, Date?, enum?) let a caller leave a value unset as
''' Nothing, which is distinct from zero or False. A few properties have initializers, so a fresh
''' instance starts with those defaults until a caller overwrites them.
''' </summary>
Public Class New_Invoice_Item_Data
    Public Property Article_ID As Integer
    Public Property Name As String
    Public Property Unit As String
    Public Property Code As String
    Public Property Supplier_Code As String
    Public Property Barcode As String
    Public Property Variations As String
    Public Property Client_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Base As Decimal
    Public Property Price_Out As Decimal
    Public Property Tax_In As Byte
    Public Property Tax_Out As Byte
    Public Property Tax_Percent As Byte
    Public Property [Date] As Date
    Public Property Warehouse_ID As Short
    Public Property PC_Name As String
    Public Property Note As String
    Public Property Currency_ID As Byte
    Public Property Currency_Rate As Decimal
    ''' <summary>
    ''' Nothing here means the flag was not supplied, which is separate from an explicit False;
    ''' Lot_Override_Used works the same way.
    ''' </summary>
    Public Property Lot_Enabled As Boolean?
    Public Property Lot_Code As String
    Public Property Lot_Code_Override As String
    ''' <summary>
    ''' Stays Nothing when no expiry date is given.
    ''' </summary>
    Public Property Lot_Expiry_Date As Date?
    Public Property Preferred_Lot_ID As Integer?
    Public Property Preferred_Lot_Code As String
    Public Property Lot_Override_Used As Boolean?
    ''' <summary>
    ''' Kept as raw text; nothing in this class parses or checks the JSON.
    ''' </summary>
    Public Property Lot_Allocation_JSON As String
End Class

Public Class Company_Lot_Settings_Data_In
    Public Property Database As String
    Public Property Company_ID As Integer?
    Public Property Issue_Mode As String
    ''' <summary>
    ''' Both flags start as True, so an instance whose flags are never set reads as enabled.
    ''' </summary>
    Public Property Expiry_Required As Boolean = True
    Public Property Allow_Lot_Override As Boolean = True
End Class

Public Class Article_Lot_Settings_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer?
    ''' <summary>
    ''' Starts as an empty list, so code can loop over it or add to it without a Nothing check
    ''' unless a caller assigns Nothing.
    ''' </summary>
    Public Property Article_IDs As List(Of Integer) = New List(Of Integer)()
    Public Property Lot_Enabled As Boolean?
End Class

Public Class Lot_Stock_Request_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer?
    Public Property Warehouse_ID As Integer?
    Public Property Include_Zero As Boolean
End Class

Public Class Lot_Trace_Request_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer?
    Public Property Lot_ID As Integer?
    Public Property Lot_Code As String
End Class

Public Class Lot_Overview_Request_Data_In
    Public Property Database As String
    Public Property Include_Zero As Boolean
    ''' <summary>
    ''' Defaults to 2000; no range check here, so zero or negative values are kept as given.
    ''' </summary>
    Public Property Movement_Limit As Integer = 2000
End Class

Public Class Lot_Preview_Request_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer?
    Public Property Warehouse_ID As Integer?
    ''' <summary>
    ''' A Decimal that defaults to 0 when not set.
    ''' </summary>
    Public Property Quantity As Decimal
    Public Property Preferred_Lot_ID As Integer?
    Public Property Issue_Mode As String
End Class

Public Class Lot_Adjustment_Request_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer?
    Public Property Lot_ID As Integer?
    Public Property Warehouse_ID As Integer?
    Public Property Quantity As Decimal
    Public Property Reason As String
End Class

Public Class Lot_User_Role_Request_Data_In
    Public Property Database As String
    Public Property Company_ID As String
    Public Property User_Connection_ID As Integer?
    Public Property User_ID As Integer?
    ''' <summary>
    ''' Nullable enum, so Nothing means no role was supplied.
    ''' </summary>
    Public Property Lot_Role As Lot_User_Role?
    Public Property Enabled As Boolean?
    Public Property Assigned_By_Connection_ID As Integer?
End Class

Public Class Forex_Calculation_Data_In
    Public Property Database As String
    Public Property Dry_Run As Boolean
    ''' <summary>
    ''' Starts as an empty list, like Article_IDs above.
    ''' </summary>
    Public Property List As List(Of Forex_Calculation_Document_Data_In) = New List(Of Forex_Calculation_Document_Data_In)()
End Class
