''' <summary>
''' Holds one foreign-currency calculation document as plain data: header fields, a list of item
''' rows, and two lists of expense rows split into before and after customs. Every property is an
''' automatic property and no class here computes anything, so each total, tax and price field holds
''' only what a caller stores. Each new document creates its three lists empty, so callers can add
''' rows straight away without assigning a list first.
''' </summary>
Public Class Forex_Calculation_Document_Data_In
    Public Property UID As Integer
    Public Property Number As Integer
    Public Property Base_Table As String
    Public Property Items_Table As String
    Public Property Client_ID As Integer
    ''' <summary>
    ''' Date is not nullable, so an unset value reads as the Date type's default rather than
    ''' Nothing; the same holds for Expire_Date.
    ''' </summary>
    Public Property Document_Date As Date
    Public Property Document_Number As String
    Public Property ECD_Number As String
    Public Property Expire_Date As Date
    Public Property Fiscal As Boolean
    Public Property Warehouse_ID As Integer
    Public Property Currency_ID As Integer
    Public Property Currency_Name As String
    Public Property Currency_Rate As Decimal
    Public Property Additional_Foreign As Decimal
    Public Property Distribution_Mode As String
    Public Property Note As String
    Public Property PC_Name As String
    ''' <summary>
    ''' Each instance gets its own new list, so two documents never share rows, and the list is not
    ''' Nothing unless a caller replaces it.
    ''' </summary>
    Public Property Items As New List(Of Forex_Calculation_Item_Data_In)
    Public Property Expenses_Before_Customs As New List(Of Forex_Calculation_Expense_Before_Customs_Data_In)
    Public Property Expenses_After_Customs As New List(Of Forex_Calculation_Expense_After_Customs_Data_In)
End Class
''' <summary>
''' One item row; each value and its _Total partner are stored separately, and nothing here ties a
''' total to Quantity times the unit value.
''' </summary>
Public Class Forex_Calculation_Item_Data_In
    Public Property Article_ID As Integer
    Public Property Name As String
    Public Property Unit As String
    Public Property Code As String
    Public Property Supplier_Code As String
    Public Property Barcode As String
    Public Property Client_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_In_Foreign As Decimal
    Public Property Price_In_Foreign_Total As Decimal
    Public Property Additionally As Decimal
    Public Property Additionally_Total As Decimal
    Public Property Price_In_Home_Currency As Decimal
    Public Property Price_In_Home_Currency_Total As Decimal
    Public Property Participation As Decimal
    Public Property Expenses As Decimal
    Public Property Price_In_With_Expenses As Decimal
    Public Property Price_In_With_Expenses_Total As Decimal
    Public Property Customs_Rate As Decimal
    Public Property Customs As Decimal
    Public Property Customs_Total As Decimal
    Public Property Excise_Tax As Decimal
    Public Property Price_In_With_Customs As Decimal
    Public Property Price_In_With_Customs_Total As Decimal
    Public Property Expenses_After_Customs As Decimal
    Public Property Price_In_Base As Decimal
    Public Property Price_In_Base_Total As Decimal
    ''' <summary>
    ''' Byte, so the tax value must be a whole number from 0 to 255; Tax_Out below has the same
    ''' limit.
    ''' </summary>
    Public Property Tax_In As Byte
    Public Property Tax_In_Amount As Decimal
    Public Property Tax_In_Amount_Total As Decimal
    Public Property Price_In As Decimal
    Public Property Price_In_Total As Decimal
    Public Property Margin As Decimal
    Public Property Price_Out_Base As Decimal
    Public Property Tax_Out As Byte
    Public Property Tax_Out_Amount As Decimal
    Public Property Tax_Out_Amount_Total As Decimal
    Public Property Price_Out As Decimal
    Public Property Price_Out_Total As Decimal
    Public Property Note As String
End Class
''' <summary>
''' One pre-customs expense that carries its own currency name and rate, apart from the document's
''' Currency_Name and Currency_Rate.
''' </summary>
Public Class Forex_Calculation_Expense_Before_Customs_Data_In
    Public Property Name As String
    Public Property Price_Foreign As Decimal
    Public Property Currency_Name As String
    Public Property Currency_Rate As Decimal
    Public Property Amount_Home As Decimal
End Class
Public Class Forex_Calculation_Expense_After_Customs_Data_In
    Public Property Name As String
    Public Property Price_Base As Decimal
    ''' <summary>
    ''' Unlike the item's Byte tax fields, this is Decimal, so it can hold a fractional rate.
    ''' </summary>
    Public Property Tax_Percent As Decimal
    Public Property Tax_Amount As Decimal
    Public Property Amount_With_Tax As Decimal
End Class
