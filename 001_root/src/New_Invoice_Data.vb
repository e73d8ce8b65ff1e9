''' <summary>
''' Wraps a batch of invoices for one database with shared lot settings. Each New_Invoice_Data names
''' its own base and items tables and carries header fields plus its item list.
''' </summary>
Public Class New_Invoices_Data
    Public Property Database As String

    ''' <summary>
    ''' List is created with New, so an unfilled batch has an empty list rather than Nothing.
    ''' </summary>
    Public Property List As New List(Of New_Invoice_Data)

    Public Property Lot_Settings As Company_Lot_Settings_Data_In
End Class


Public Class New_Invoice_Data

    ''' <summary>
    ''' Table names are given per invoice, so invoices in one batch can target different tables.
    ''' </summary>
    Public Property Base_Table As String
    Public Property Items_Table As String
    Public Property Invoice_Type As String
    Public Property Change_Stock As Boolean
    Public Property Client_ID As Integer
    Public Property Document_Date As Date
    Public Property Document_Number As String
    ''' <summary>
    ''' Brackets let the Visual Basic keyword Date be used as a property name.
    ''' </summary>
    Public Property [Date] As Date
    Public Property Expire_Date As Date
    Public Property Fiscal As Boolean
    Public Property Tax_Free As Boolean
    Public Property Warehouse_ID As Integer
    Public Property Currency_ID As Integer
    Public Property Currency_Rate As Decimal
    Public Property Note As String
    Public Property Ident As String
    Public Property Subject_ID As Integer
    Public Property Subject_Type As Integer
    Public Property PC_Name As String
    ''' <summary>
    ''' Items also starts as an empty list.
    ''' </summary>
    Public Property Items As New List(Of New_Invoice_Item_Data)

End Class
