''' <summary>
''' Carries one article's quantities per movement type, each split into a fiscal total and a gray
''' counterpart, plus a flag telling which side applies.
''' </summary>
Public Class Warehouse_Stock_Item
    Public Property Warehouse_ID As Integer
    Public Property Article_ID As Integer
    Public Property On_Census As Decimal
    Public Property On_Census_Gray As Decimal
    Public Property Received As Decimal
    Public Property Received_Gray As Decimal
    Public Property Sold As Decimal
    Public Property Sold_Gray As Decimal
    Public Property Produced As Decimal
    Public Property Produced_Gray As Decimal
    Public Property Spent As Decimal
    Public Property Spent_Gray As Decimal
    Public Property Returned As Decimal
    Public Property Returned_Gray As Decimal
    ''' <summary>
    ''' Get_Uncensused sets this from the group key and fills only the matching side of each pair.
    ''' </summary>
    Public Property Fiscal As Boolean
End Class
