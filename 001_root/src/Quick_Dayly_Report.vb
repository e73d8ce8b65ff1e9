''' <summary>
''' Summarises one day's list of Quick_Report entries into counts, amounts and tax totals, grouped
''' by each entry's Type text into "ticket" and "markica" sales and deletions. Every figure is
''' recomputed from Items on each read, with nothing cached. The count, amount and tax properties
''' return DBNull.Value instead of zero when nothing qualifies. The net properties catch the failed
''' conversion of that DBNull into a Decimal and treat it as 0. Promet and Tax then add the ticket
''' and markica nets into one Decimal that is never DBNull.
''' </summary>
Public Class Quick_Dayly_Report

    Public Property [Date] As Date
    ''' <summary>
    ''' Starts as an empty list, so every FindAll below runs on a non-null list, and a day with no
    ''' entries yields DBNull or 0.
    ''' </summary>
    Public Property Items As New List(Of Quick_Report)

    Public ReadOnly Property Sold_Count
        Get
            ' Ticket sales match any Type that begins with "ticket sold", while every other
            ' category here needs an exact Type match.
            Dim sale_list = _Items.FindAll(Function(x) x.Type.StartsWith("ticket sold"))
            If sale_list.Count > 0 Then
                Return sale_list.Count
            End If
            ' Returning DBNull.Value rather than 0 is why these properties are untyped Objects;
            ' callers converting to a number must expect a failed conversion.
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Sold_Amount
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type.StartsWith("ticket sold"))
            Dim amount = sale_list.Sum(Function(x) x.TotalAmount)
            ' Only a positive sum is returned, so a net-negative or zero sale total also comes
            ' back as DBNull.
            If amount > 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Sold_Tax
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type.StartsWith("ticket sold"))
            Dim amount = sale_list.Sum(Function(x) x.TotalTaxAmount)
            If amount > 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Canceled_Count
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "ticket deleted")
            If sale_list.Count > 0 Then
                Return sale_list.Count
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Canceled_Amount
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "ticket deleted")
            ' Deleted entries are summed as absolute values, so a deletion stored as -30 or as 30
            ' adds 30 to the cancellation total.
            Dim amount = sale_list.Sum(Function(x) Math.Abs(x.TotalAmount))
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Canceled_Tax
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "ticket deleted")
            Dim amount = sale_list.Sum(Function(x) Math.Abs(x.TotalTaxAmount))
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Active_Amount
        Get
            Dim soldAmount As Decimal
            Try
                ' When Sold_Amount is DBNull, converting it to Decimal throws, the catch leaves
                ' soldAmount at its default 0, and the subtraction below still runs.
                soldAmount = Sold_Amount
            Catch ex As Exception

            End Try
            Dim canceledAmount As Decimal
            Try
                canceledAmount = Canceled_Amount
            Catch ex As Exception

            End Try
            ' With sales of 100 and 50 and one deletion of -30, this gives 150 - 30 = 120. Equal
            ' sales and cancellations give 0, which is returned as DBNull.
            Dim amount As Decimal = soldAmount - canceledAmount
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Active_Tax
        Get
            Dim soldTax As Decimal
            Try
                soldTax = Sold_Tax
            Catch ex As Exception

            End Try
            Dim canceledTax As Decimal
            Try
                canceledTax = Canceled_Tax
            Catch ex As Exception

            End Try
            Dim amount As Decimal = soldTax - canceledTax
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Sold_Count
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "markica sold")
            If sale_list.Count > 0 Then
                Return sale_list.Count
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Sold_Amount
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "markica sold")
            Dim amount = sale_list.Sum(Function(x) x.TotalAmount)
            ' Unlike the ticket sale properties, markica sums use <> 0, so a negative total is
            ' returned as it is.
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Sold_Tax
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "markica sold")
            Dim amount = sale_list.Sum(Function(x) x.TotalTaxAmount)
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Canceled_Count
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "markica deleted")
            If sale_list.Count > 0 Then
                Return sale_list.Count
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Canceled_Amount
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "markica deleted")
            Dim amount = sale_list.Sum(Function(x) Math.Abs(x.TotalAmount))
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Canceled_Tax
        Get
            Dim sale_list = _Items.FindAll(Function(x) x.Type = "markica deleted")
            Dim amount = sale_list.Sum(Function(x) Math.Abs(x.TotalTaxAmount))
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Amount
        Get
            Dim sold_amount As Decimal
            Try
                sold_amount = Markici_Sold_Amount
            Catch ex As Exception

            End Try
            Dim canceled_amount As Decimal
            Try
                canceled_amount = Markici_Canceled_Amount
            Catch ex As Exception

            End Try
            Dim amount As Decimal = sold_amount - canceled_amount
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Amount_Value As Decimal
        Get
            Try
                ' The Decimal return type forces conversion; a DBNull from Markici_Amount throws
                ' here and is turned into 0.
                Return Markici_Amount
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Markici_Tax
        Get
            Dim sold_tax As Decimal
            Try
                sold_tax = Markici_Sold_Tax
            Catch ex As Exception

            End Try
            Dim canceled_tax As Decimal
            Try
                canceled_tax = Markici_Canceled_Tax
            Catch ex As Exception

            End Try
            Dim amount As Decimal = sold_tax - canceled_tax
            If amount <> 0 Then
                Return amount
            End If
            Return DBNull.Value
        End Get
    End Property

    Public ReadOnly Property Markici_Tax_Value As Decimal
        Get
            Try
                Return Markici_Tax
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Combines the ticket net (Active_Amount) with the markica net, taking either as 0 when it is
    ''' DBNull.
    ''' </summary>
    Public ReadOnly Property Promet
        Get
            Dim Karte_Amount As Decimal
            Try
                Karte_Amount = Active_Amount
            Catch ex As Exception

            End Try
            Dim markiciAmount As Decimal
            Try
                markiciAmount = Markici_Amount
            Catch ex As Exception

            End Try
            ' For example, a ticket net of 120 and a markica net that is DBNull gives 120 + 0 =
            ' 120. The result is 0, not DBNull, when both are missing.
            Return Karte_Amount + markiciAmount
        End Get
    End Property

    Public ReadOnly Property Tax
        Get
            Dim Karte_Tax As Decimal
            Try
                Karte_Tax = Active_Tax
            Catch ex As Exception

            End Try
            Dim markiciTax As Decimal
            Try
                markiciTax = Markici_Tax
            Catch ex As Exception

            End Try
            ' Same summing pattern as Promet, applied to Active_Tax and Markici_Tax.
            Return Karte_Tax + markiciTax
        End Get
    End Property

End Class
