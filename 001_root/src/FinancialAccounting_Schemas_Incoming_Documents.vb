Imports TranslateX

''' <summary>
''' Holds two plain settable strings, Base and Tax.
''' </summary>
Public Class FinancialAccounting_Schemas_Incoming_Documents
    Public Property Base As String
    Public Property Tax As String
End Class
