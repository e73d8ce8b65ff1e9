' Carries one registered stamp record: a prim number, an amount, a registration time, a
' transporter, two relation texts and a ticket ID, each kept in a private field behind a
' read-write property. DateRegistration reads and writes the _Date field. _Transporter has no
' property, so only code inside the class can set it. The constructor sets nothing, so every field
' starts at its default.
Partial Public Class Markica
    Private _Prim_Number As Integer
    Private _Amount As Decimal
    Private _Date As DateTime
    Private _Transporter As Transporter
    Private _Relation_DSP As String
    Private _Relation_TT As String
    Private _Ticket_ID As Integer
    Property Prim_Number As Integer
        Get
            Return _Prim_Number
        End Get
        Set(value As Integer)
            _Prim_Number = value
        End Set
    End Property
    Property Amount As Decimal
        Get
            Return _Amount
        End Get
        Set(value As Decimal)
            _Amount = value
        End Set
    End Property
    Property DateRegistration As DateTime
        Get
            Return _Date
        End Get
        Set(value As DateTime)
            _Date = value
        End Set
    End Property
    Property Relation_DSP As String
        Get
            Return _Relation_DSP
        End Get
        Set(value As String)
            _Relation_DSP = value
        End Set
    End Property
    Property Relation_TT As String
        Get
            Return _Relation_TT
        End Get
        Set(value As String)
            _Relation_TT = value
        End Set
    End Property
    Property Ticket_ID As Integer
        Get
            Return _Ticket_ID
        End Get
        Set(value As Integer)
            _Ticket_ID = value
        End Set
    End Property
    Public Sub New()

    End Sub
End Class
