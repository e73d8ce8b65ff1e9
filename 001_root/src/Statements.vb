Public Class Accountant_Client_State
    Public Property C() As Integer
    Public Property I() As Decimal
    Public Property O() As Decimal
End Class

Public Class Warehouse_Article_Result_Item
    Public Property ID() As Integer
    Public Property Name() As String
    Public Property I() As Decimal
    Public Property O() As Decimal
    Public Property WI As List(Of Warehouse_Article_Warehouse_Quantity)
    Public Property WO As List(Of Warehouse_Article_Warehouse_Quantity)
    Public Property F As Boolean

    ''' <summary>
    ''' Gets available Quantity of Item in Warehouse
    ''' </summary>
    Public ReadOnly Property T(Optional W As Integer = 0) As Decimal
        Get
            Dim _Result As Decimal
            If (WI IsNot Nothing AndAlso WI.Count > 0 OrElse WO IsNot Nothing AndAlso WO.Count > 0) Then
                _Result = WarehouseIncoming(W) - WarehouseOutgoing(W)
            ElseIf W = 0 Then
                _Result = I - O
            Else
                _Result = 0
            End If
            ' Transfers adjust the base amount: a transfer out of W (F = W) subtracts Q, a
            ' transfer into W (T = W) adds Q, and a transfer whose F and T both equal W cancels
            ' out.
            If L IsNot Nothing Then
                For Each Transfer As Warehouse_Article_Transfer_Result In L
                    If Transfer.F = W Then
                        _Result -= Transfer.Q
                    End If
                    If Transfer.T = W Then
                        _Result += Transfer.Q
                    End If
                Next
            End If
            ' Reservations for W are taken off last. For example, with no warehouse lists, W = 0,
            ' I = 10, O = 3, one transfer out of 0 with Q = 2 and a reservation of 1, the result
            ' is 10 - 3 - 2 - 1 = 4.
            Return _Result - Reserved(W)
        End Get
    End Property

    ''' <summary>
    ''' Sums Q over the WI entries whose W matches; a missing list, or a list with no match, gives
    ''' 0.
    ''' </summary>
    Private Function WarehouseIncoming(W As Integer) As Decimal
        If WI Is Nothing Then Return 0
        Return WI.Where(Function(x) x.W = W).Sum(Function(x) x.Q)
    End Function

    ''' <summary>
    ''' Works like WarehouseIncoming but reads WO.
    ''' </summary>
    Private Function WarehouseOutgoing(W As Integer) As Decimal
        If WO Is Nothing Then Return 0
        Return WO.Where(Function(x) x.W = W).Sum(Function(x) x.Q)
    End Function

    ''' <summary>
    ''' Adds up the Q of every reservation in R for warehouse W, giving 0 when R is not set or has
    ''' no matching entry.
    ''' </summary>
    ReadOnly Property Reserved(Optional W As Integer = 0) As Decimal
        Get
            If R Is Nothing Then Return 0
            Dim _Reserved As Decimal = 0
            For Each Reservation As Warehouse_Article_Reservation_Result In R
                If Reservation.W = W Then
                    _Reserved += Reservation.Q
                End If
            Next
            Return _Reserved
        End Get
    End Property

    ''' <summary>
    ''' True only when the net amount from T is strictly above zero, so exactly 0 or a negative
    ''' result fails.
    ''' </summary>
    ReadOnly Property Passes(W As Integer) As Boolean
        Get
            Return T(W) > 0
        End Get
    End Property

    Public Property L As List(Of Warehouse_Article_Transfer_Result)
    Public Property R As List(Of Warehouse_Article_Reservation_Result)
End Class

Public Class Warehouse_Article_Warehouse_Quantity
    Public Property W As Integer
    Public Property Q As Decimal
End Class

Public Class Warehouse_Article_Transfer_Result
    Public Property ID As Integer
    Public Property F As Integer
    Public Property T As Integer
    Public Property Q As Decimal
End Class

Public Class Warehouse_Article_Reservation_Result
    Public Property W As Integer
    Public Property Q As Decimal
End Class


Public Class New_Company_Data_Out
    ''' <summary>
    ''' The JsonProperty attributes make Newtonsoft.Json read and write these properties under the
    ''' lower-case keys given here instead of the property names.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("id")>
    Public Property ID As Integer
    <Newtonsoft.Json.JsonProperty("guid")>
    Public Property GUID As String
    <Newtonsoft.Json.JsonProperty("database")>
    Public Property Database As String
    <Newtonsoft.Json.JsonProperty("expire_date")>
    Public Property Expire_Date As Date
End Class

Public Class Coffee_Bill_Data_Out
    Public Property Success As Boolean
    Public Property Message As String
    ''' <summary>
    ''' These are nullable so they can stay Nothing while Success and Message are still filled in.
    ''' </summary>
    Public Property Bill_Number As Integer?
    Public Property UID As Integer?
End Class

Public Class Article_Reservation_Data_Out
    ''' <summary>
    ''' Both IDs are nullable and may stay Nothing, while the warehouse IDs and Available_Before,
    ''' being value types, always hold a value (0 by default).
    ''' </summary>
    Public Property Reservation_ID As Integer?
    Public Property Transfer_ID As Integer?
    Public Property Source_Warehouse_ID As Integer
    Public Property Reserved_Warehouse_ID As Integer
    Public Property Available_Before As Decimal
End Class

Public Class Article_Reservations_Data_Out
    Public Property List As List(Of Article_Reservation_List_Item)
End Class


Public Class Fixed_Asset_Depreciation_Item_Out
    Public Property ID As Integer
    Public Property UID As Integer
    Public Property Number As Integer
    Public Property Sub_Account_Type As Integer
    Public Property Sub_Account_ID As Integer
    Public Property Year As Integer
    Public Property Warrant_UID As Integer
    Public Property Warrant_Number As Integer
    ''' <summary>
    ''' The date fields are nullable so an item can leave them unset, unlike the numeric fields,
    ''' which default to 0.
    ''' </summary>
    Public Property Warrant_Date As Date?
    Public Property Account_X As String
    Public Property Document_Number As String
    Public Property Document_Description As String
    Public Property Document_Date As Date?
    Public Property Incoming As Decimal
    Public Property Outgoing As Decimal
    Public Property Note As String
    Public Property User_ID As Integer
    Public Property Systime As Date?
    Public Property Last_Edit As Date?
End Class
