''' <summary>
''' Holds one relation's one-way and return fares for adult, child and student, under an ID string
''' that RelationPrices.GetPrice matches as "from-to" in either order.
''' </summary>
Public Class RelationPrice

    Public Property ID As String

    Public Property Price As Decimal
    Public Property Relation_ID As Integer


    Public Property From_ID As Integer
    Public Property To_ID As Integer


    Public Property Price_Child As Decimal
    Public Property Price_Student As Decimal


    Public Property Returning As Decimal
    Public Property Returning_Child As Decimal
    Public Property Returning_Student As Decimal

    Public Property Service As Decimal
End Class
