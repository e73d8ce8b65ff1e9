''' <summary>
''' Holds one article's census row, with identity, prices, taxes and nullable quantities (most
''' paired with a _Gray counterpart), plus two read-only totals that multiply Corrected by the
''' incoming or outgoing price.
''' </summary>
Public Class Census_Item

    Public Property ID As Integer
    Public Property Census_ID As Integer
    Public Property Article_ID As Integer
    Public Property Name As String
    Public Property Code As String
    Public Property Barcode As String
    Public Property Unit As String
    Public Property Price_In As Decimal?
    Public Property Price_Out As Decimal?
    Public Property Tax_In As Decimal?
    Public Property Tax_Out As Decimal?
    Public Property Census As Decimal?
    Public Property Census_Gray As Decimal?
    Public Property Countered As Decimal?
    Public Property Countered_Gray As Decimal?
    Public Property Corrected As Decimal?
    Public Property Corrected_Gray As Decimal?
    Public Property Previous As Decimal?
    Public Property Previous_Gray As Decimal?
    Public Property Received As Decimal?
    Public Property Received_Gray As Decimal?
    Public Property Sold As Decimal?
    Public Property Sold_Gray As Decimal?
    Public Property Produced As Decimal?
    Public Property Produced_Gray As Decimal?
    Public Property Spent As Decimal?
    Public Property Spent_Gray As Decimal?
    Public Property Internal As Decimal?
    Public Property Internal_Gray As Decimal?
    Public Property Imported As Decimal?
    Public Property Imported_Gray As Decimal?
    Public Property Exported As Decimal?
    Public Property Exported_Gray As Decimal?
    Public Property Manipulated As Decimal?
    Public Property Manipulated_Gray As Decimal?
    Public Property Variations As String
    Public Property Result_From As String
    Public Property Result_From_Gray As String

    ''' <summary>
    ''' Corrected quantity valued at Price_In; the getter returns 0 instead of Nothing.
    ''' </summary>
    Public ReadOnly Property Total_In As Decimal
        Get
            ' If either nullable operand is missing, the product is Nothing, so .Value throws and
            ' the catch returns Nothing, which as a Decimal is 0; e.g. Corrected 4 and Price_In
            ' 2.5 give 10, while an empty Corrected gives 0.
            Try : Return (Corrected * Price_In).Value : Catch ex As Exception : Return Nothing : End Try
        End Get
    End Property

    Public ReadOnly Property Total_Out As Decimal
        Get
            ' Same fallback as Total_In but uses Price_Out; an overflow is also caught and gives
            ' 0.
            Try : Return (Corrected * Price_Out).Value : Catch ex As Exception : Return Nothing : End Try
        End Get
    End Property

End Class
