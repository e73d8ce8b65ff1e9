''' <summary>
''' Holds a warehouse's details and the connection it was created with, and fetches movement
''' quantities not yet covered by a census. Get_Uncensused sends a request through that connection's
''' user, database and server address. It then groups the returned rows by article and fiscal flag
''' into one stock item each, summing quantities per movement type into fiscal or gray totals.
''' </summary>
Public Class Warehouse
    Public Parent_Connection As User_Connection
    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public Property Articles As List(Of Article)


    Public Property ID As Integer
    Public Property Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property Country As String
    Public Property Source As String
    Public Property Target As String

    Public Property Last_Census_Date As DateTime?
    Public Property Last_Census_ID As Integer

    Public Sub GetArticles()

    End Sub

    ''' <summary>
    ''' Min_Date goes out as the request's From_Date. Returns Nothing when the server reports
    ''' failure, and an empty list when it succeeds without a result list.
    ''' </summary>
    Public Function Get_Uncensused(Min_Date As Date?) As List(Of Warehouse_Stock_Item)
        Dim Receive As Data_In = New Data_In(Parent_Connection.User, Operation_Type.Get_Uncensused_Quantities)
        Receive.Uncensused_Quantities = New Uncensused_Quantities_In With {.Database = Parent_Connection.Database, .From_Date = Min_Date}
        Dim Response As Data_Out = Zallavex_Module.Get_Data(Receive, Parent_Connection.Server_Address)
        If Response.Success = False Then Return Nothing


        Dim Qs As List(Of Uncensused_Quantities_Out) = If(Response.Uncensused_Quantities_Result, New List(Of Uncensused_Quantities_Out)())
        Dim Warehouse_Stock_Items As New List(Of Warehouse_Stock_Item)()
        For Each g In Qs.GroupBy(Function(x) New With {Key .ArticleID = x.I, Key .Fiscal = x.F})
            Dim Item As New Warehouse_Stock_Item With {
                    .Article_ID = g.Key.ArticleID,
                    .Fiscal = g.Key.Fiscal
                }
            For Each Q As Uncensused_Quantities_Out In g
                ' The type text is trimmed and lowercased, so " Sale " counts as sale. Unknown or
                ' empty types match no case and leave the totals untouched.
                Select Case (If(Q.T, String.Empty)).Trim.ToLowerInvariant
                    Case "incoming"
                        ' Every row in a group shares F, so each item fills only its fiscal fields
                        ' or only its gray fields. For example, incoming rows of 5 and 3 with F
                        ' False give Received_Gray 8.
                        If Q.F Then
                            Item.Received += Q.Q
                        Else
                            Item.Received_Gray += Q.Q
                        End If
                    Case "returned"
                        If Q.F Then
                            Item.Returned += Q.Q
                        Else
                            Item.Returned_Gray += Q.Q
                        End If
                    Case "sale"
                        If Q.F Then
                            Item.Sold += Q.Q
                        Else
                            Item.Sold_Gray += Q.Q
                        End If
                    Case "produced"
                        If Q.F Then
                            Item.Produced += Q.Q
                        Else
                            Item.Produced_Gray += Q.Q
                        End If
                    Case "spent"
                        If Q.F Then
                            Item.Spent += Q.Q
                        Else
                            Item.Spent_Gray += Q.Q
                        End If
                End Select
            Next
            Warehouse_Stock_Items.Add(Item)
        Next
        Return Warehouse_Stock_Items

    End Function

End Class
