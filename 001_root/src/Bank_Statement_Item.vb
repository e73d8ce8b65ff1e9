''' <summary>
''' Plain record for one bank statement line, carrying its statement and client IDs, account, bill,
''' description, outgoing and incoming amounts, codes and both timestamps.
''' </summary>
Public Class Bank_Statement_Item

    Public Property ID As Integer
    Public Property Bank_Statement_ID As Integer
    Public Property Client_ID As Integer
    Public Property Bank_Account As String
    Public Property Bank_Bill As String
    Public Property Description As String
    Public Property Outgoing As Decimal
    Public Property Incoming As Decimal
    Public Property Code As String
    Public Property Reclamation As String
    Public Property [Date] As Date
    Public Property Systime As Date

End Class
