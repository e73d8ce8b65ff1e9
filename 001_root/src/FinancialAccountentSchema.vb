Imports TranslateX

''' <summary>
''' Groups a named schema with four sub-schemas: outgoing invoices, incoming material invoices,
''' leveling and incoming documents.
''' </summary>
Public Class FinancialAccountentSchema

    Public Property Name As String
    Public Property Outgoing_Invoices As FinancialAccountent_Schemas_Outgoing_Invoices
    Public Property Incoming_Material_Invoices As FinancialAccountent_Schemas_Incoming_Material_Invoices
    Public Property Leveling As FinancialAccounting_Schemas_Leveling
    Public Property Incoming_Documents As FinancialAccounting_Schemas_Incoming_Documents

End Class
