''' <summary>
''' Wraps two warehouse requests sent through Get_Data with the parent connection's user and the
''' company database. GetOnStock asks for warehouse articles with Single_Article_ID 0 and returns
''' only the Warehouse_Article_Data_Result part of the reply. Make_Transfer sends a list of units
''' with From and To IDs and returns the whole reply. Warehouse_Article pairs an article with its
''' stock. In Article_Transfer_Unit, T0 is F0 minus Transfer and T1 is F1 plus Transfer, so F0 8, F1
''' 2 and Transfer 3 give T0 5 and T1 5.
''' </summary>
Public Class Warehouse_Articles
    Dim XX As Company
    Dim list As New List(Of Warehouse_Article)
    Sub New(Company As Company)
        XX = Company
    End Sub

    Public Function GetOnStock() As Warehouse_Article_Data_Out
        Dim Data_In As New Warehouse_Articles_Data_In With {.Database = XX.Database, .Single_Article_ID = 0}
        Dim Data_Out = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Get_Warehouse_Articles) With {.Warehouse_Articles = Data_In})
        Return Data_Out.Warehouse_Article_Data_Result
    End Function

    Public Function Make_Transfer(List As List(Of Transfer_Article_Unit), From As Integer, [To] As Integer) As Data_Out
        Dim Data_In As New Transfer_Articles_Data_In With {.Database = XX.Database, .List = List, .From = From, .To = [To]}
        Return Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Transfer_Articles) With {.Transfer_Articles = Data_In})
    End Function


End Class

Public Class Warehouse_Article
    Public Article As Article
    Public OnStock As Double
End Class


Public Class Article_Transfer_Unit
    Public Property ID As Integer
    Public Property Name As String
    Public Property T As Decimal
    Public Property F0 As Decimal
    Public Property F1 As Decimal
    Public Property Transfer As Decimal
    Public ReadOnly Property T0 As Decimal
        Get
            Return F0 - Transfer
        End Get
    End Property
    Public ReadOnly Property T1 As Decimal
        Get
            Return F1 + Transfer
        End Get
    End Property
    Public Property W0 As Integer
    Public Property W1 As Integer
End Class
