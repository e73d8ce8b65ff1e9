''' <summary>
''' Describes adding a quantity of an article to a client's cart, with a database and a note.
''' </summary>
Public Class ToGo_Add_To_Cart_Data
    Public Property Client_ID As Integer
    Public Property Article_ID As Integer
    Public Property Quantity As Decimal
    Public Property Database As String
    Public Property Note As String
End Class
