''' <summary>
''' Builds a tax recapitulation. AddItem multiplies the in and out unit prices by the quantity and
''' stores these totals with their tax rates. Datatable merges stored items that share the same
''' TaxIn and TaxOut pair, summing their totals into copies so the stored items stay unchanged. It
''' emits one row per pair in first-seen order, and each base is derived through
''' Main_Modul.BaseFromTotal. For example, 2 × 10 and 1 × 5, both at 20/20, give one row with
''' price_in 25, and an item at 10/20 adds a second row. With no items, the table has columns but no
''' rows.
''' </summary>
Public Class Rekapitular
    Dim lst As New List(Of RekapitularItem)
    Sub AddItem(Quantity As Decimal, Price_In As Decimal, Tax_In As Decimal, Price_Out As Decimal, Tax_Out As Decimal)

        lst.Add(New RekapitularItem(Price_In * Quantity, Tax_In, Price_Out * Quantity, Tax_Out))


    End Sub

    Public Function Datatable() As DataTable
        Dim DT As New DataTable
        DT.Columns.Add("price_in_base", GetType(Decimal))
        DT.Columns.Add("tax_in", GetType(Decimal))
        DT.Columns.Add("price_in", GetType(Decimal))
        DT.Columns.Add("price_out_base", GetType(Decimal))
        DT.Columns.Add("tax_out", GetType(Decimal))
        DT.Columns.Add("price_out", GetType(Decimal))

        Dim List As New List(Of RekapitularItem)
        For Each item In lst
            Dim _DoAdd As Boolean = True
            For Each RIt In List
                If item.TaxIn = RIt.TaxIn AndAlso item.TaxOut = RIt.TaxOut Then
                    _DoAdd = False
                    RIt.TotalIn += item.TotalIn
                    RIt.TotalOut += item.TotalOut
                End If
            Next
            If _DoAdd Then
                Dim Pom As New RekapitularItem(item.TotalIn, item.TaxIn, item.TotalOut, item.TaxOut)
                List.Add(Pom)
            End If


        Next

        For Each item In List
            DT.Rows.Add(item.TotalBaseIn, item.TaxIn, item.TotalIn, item.TotalBaseOut, item.TaxOut, item.TotalOut)
        Next


        Return DT
    End Function

End Class

Public Class RekapitularItem


    Sub New(Total_In As Decimal, Tax_In As Decimal, Total_Out As Decimal, Tax_Out As Decimal)
        TotalIn = Total_In
        TaxIn = Tax_In

        TotalOut = Total_Out
        TaxOut = Tax_Out
    End Sub

    Public Property TaxIn As Decimal
    Public Property TaxOut As Decimal

    Public ReadOnly Property TotalBaseIn As Decimal
        Get

            Return Main_Modul.BaseFromTotal(TotalIn, TaxIn)
        End Get
    End Property
    Public Property TotalIn As Decimal
    Public ReadOnly Property TotalBaseOut As Decimal
        Get

            Return Main_Modul.BaseFromTotal(TotalOut, TaxOut)
        End Get
    End Property
    Public Property TotalOut As Decimal

End Class
