Public Class New_User_Data_Out
    Public Property Code As String
End Class

Public Class Fixed_Asset_Depreciations_Data_Out
    Public Property List As List(Of Fixed_Asset_Depreciation_Item_Out)
End Class

''' <summary>
''' Stock of every article in warehouses 0 to 3.
''' </summary>
Public Class Warehouse_Article_Data_Out
    Public Property Success As Boolean
    Public Property Message As String
    Public Property List As List(Of Warehouse_Article_Stock_Out)
End Class

''' <summary>
''' Stock(i) is the quantity in warehouse i; a warehouse past the end of the list holds 0.
''' </summary>
Public Class Warehouse_Article_Stock_Out
    Public Property Article_ID As Integer
    Public Property Stock As List(Of Decimal)

    Default Public ReadOnly Property Item(Warehouse As Integer) As Decimal
        Get
            If Stock Is Nothing OrElse Warehouse < 0 OrElse Warehouse >= Stock.Count Then Return 0D
            Return Stock(Warehouse)
        End Get
    End Property
End Class
