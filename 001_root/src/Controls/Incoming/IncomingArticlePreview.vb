' Plain data holder describing one article for a preview: the source article plus its code,
' supplier code, name, barcode, unit, in and out prices, last-received text and lot text.
Namespace Controls.Incoming
Public Class IncomingArticlePreview
    Public Property Source As Article
    Public Property Code As String = String.Empty
    Public Property SupplierCode As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Barcode As String = String.Empty
    Public Property Unit As String = String.Empty
    Public Property Price_In As Decimal
    Public Property Price_Out As Decimal
    Public Property Last_Received As String = String.Empty
    Public Property Lot_Display As String = String.Empty
End Class
End Namespace
