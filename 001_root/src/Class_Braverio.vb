''' <summary>
''' Two plain data classes, neither with logic, each describing a bill line with article ID,
''' quantity, in and out prices, in and out taxes, note and variations. Bill_Item_Out also carries
''' an article group ID and a base out price. Bill_Item_In also carries code, supplier code, name,
''' unit and barcode.
''' </summary>
Public Class Bill_Item_Out
    Public Property Article_ID As Integer
    Public Property Article_Group_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Out_Base As Decimal
    Public Property Price_Out As Decimal
    Public Property Tax_In As Decimal
    Public Property Tax_Out As Decimal
    Public Property Note As String
    Public Property Variations As String
End Class

Public Class Bill_Item_In
    Public Property Article_ID As Integer
    Public Property Code As String
    Public Property Supplier_Code As String
    Public Property Name As String
    Public Property Unit As String
    Public Property Barcode As String
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Out As Decimal
    Public Property Tax_In As Decimal
    Public Property Tax_Out As Decimal
    Public Property Note As String
    Public Property Variations As String
End Class
