''' <summary>
''' Three holders of string settings, one for each posting case: outgoing invoices, incoming
''' material invoices and leveling. Each property names one side of that case, such as buyer request
''' or stock in shop, and nothing here fixes their format.
''' </summary>
Public Class FinancialAccountent_Schemas_Outgoing_Invoices
    Public Property Request_From_Buyer As String
    Public Property Incoming_Amount As String
    Public Property Incomings_From_Sales As String
    Public Property Obligation_For_Tax As String
    Public Property Stocks_In_Shop As String
End Class
Public Class FinancialAccountent_Schemas_Incoming_Material_Invoices
    Public Property Incoming_Tax As String

    Public Property Stocks_In_Shop As String
    Public Property Outgoing_Tax As String

    Public Property Obligation_For_Client As String
    Public Property Price_Difference As String

End Class
Public Class FinancialAccounting_Schemas_Leveling
    Public Property On_Smaller_Whole_Difference As String
    Public Property On_Smaller_Stocks As String
    Public Property On_Higher_Stocks As String
    Public Property On_Higher_Whole_Diference As String
End Class
