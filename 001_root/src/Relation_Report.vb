''' <summary>
''' Reports ticket counts and sums for one relation, taken from the Tickets list and filtered to
''' tickets whose Relation_ID equals Relation.ID. Counts and sums are split by tax rates of 0, 5 and
''' 18 percent, where a null Tax counts as 0. Each figure returns Nothing instead of zero, so an
''' empty cell shows blank.
''' </summary>
Public Class Relation_Report
    Public Property Relation As RelationX
    Public ReadOnly Property ID As Integer
        Get
            ' Relation must be set before ID, Name or any Sold figure is read, because each one
            ' dereferences it.
            Return Relation.ID
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return Relation.Name
        End Get
    End Property
    Public Property Tickets As New List(Of BusTicket)

    Public ReadOnly Property Sold_0 As Integer?
        Get
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID AndAlso x.Tax.GetValueOrDefault() = 0D).Count
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Sold_5 As Integer?
        Get
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID AndAlso x.Tax.GetValueOrDefault() = 5D).Count
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Sold_18 As Integer?
        Get
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID AndAlso x.Tax.GetValueOrDefault() = 18D).Count
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Sold As Integer?
        Get
            ' Counts every ticket on the relation whatever its rate, so tickets at a rate other
            ' than 0, 5 or 18 appear here but in no split column.
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID).Count
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Sold_Amount_0 As Decimal?
        Get
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID AndAlso x.Tax.GetValueOrDefault() = 0D).Sum(Function(x) x.Amount)
            ' A sum that nets to exactly zero also returns Nothing, just like an empty group.
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Sold_Amount_5 As Decimal?
        Get
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID AndAlso x.Tax.GetValueOrDefault() = 5D).Sum(Function(x) x.Amount)
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Sold_Amount_18 As Decimal?
        Get
            Dim value = Tickets.FindAll(Function(x) x.Relation_ID = Relation.ID AndAlso x.Tax.GetValueOrDefault() = 18D).Sum(Function(x) x.Amount)
            If value <> 0 Then Return value
            Return Nothing
        End Get
    End Property
    Private _Amount As Decimal
    Public ReadOnly Property Amount As Decimal
        Get
            Return _Amount
        End Get
    End Property
End Class
