''' <summary>
''' Holds lot data: two named tables for stock and movements, and user role assignments.
''' </summary>
Public Class Lot_Overview_Result
    Property Stock As New DataTable("article_lot_stock")
    Property Movements As New DataTable("article_lot_movements")
End Class

Public Class Lot_User_Role_Assignment
    Property User_Connection_ID As Integer
    ''' <summary>
    ''' Nullable, so an assignment may exist without any user ID.
    ''' </summary>
    Property User_ID As Integer?
    Property Role As Lot_User_Role
End Class
