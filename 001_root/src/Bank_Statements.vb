''' <summary>
''' Plain data holders. Bank_Statements wraps a list of statements. Each Bank_Statement carries its
''' header figures, such as start and end state, counts and sums of incomings and outgoings, and
''' warrant data, along with its item list.
''' </summary>
Public Class Bank_Statements
    Public Property List As New List(Of Bank_Statement)
End Class
Public Class Bank_Statement
    Public Property ID As Integer
    Public Property UID As Integer
    Public Property Bank_ID As Integer
    Public Property [Date] As Date
    Public Property Number As Integer

    Public Property Start_State As Decimal
    Public Property End_State As Decimal
    Public Property Outgoings As Short
    Public Property Incomings As Short
    Public Property Incoming As Decimal
    Public Property Outgoing As Decimal
    Public Property Warrant As Decimal
    Public Property Warrant_UID As Integer
    Public Property Systime As DateTime

    Public Property Items As List(Of Bank_Statement_Item)
End Class
