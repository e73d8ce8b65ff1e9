''' <summary>
''' Builds one user's report figures from a list of bus tickets and a list of MarkicaX items. Every
''' figure is recomputed on each read by filtering Tickets. Sales are tickets whose User_ID matches,
''' and cancellations are tickets flagged Deleted whose Deleted_By_ID matches; both are split into
''' the tax groups 0, 5 and 18. Totals subtract cancellations from sales, the Base and Tax
''' properties split those net amounts by dividing out the rate, and Promet adds the MarkicaX amount
''' to the net ticket amount. Callers fill Tickets and Markici and set User_ID before reading, and
''' most count and amount properties report a zero result as Nothing or DBNull.Value rather than 0.
''' </summary>
Public Class User_Report

    Private XX As Company

    Public Property [Date] As Date
    ''' <summary>
    ''' Leaves Date at its default and User_ID at 0, so every filter below matches User_ID 0 until a
    ''' value is assigned.
    ''' </summary>
    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Sub New(Company As Company, Specific_Date As Date, User_ID As Integer)
        XX = Company
        Me.Date = Specific_Date
        Me.User_ID = User_ID
    End Sub


    Public Property User_ID As Integer
    Public ReadOnly Property User As Staff_Unit
        Get

        End Get
    End Property

    Public ReadOnly Property User_Name As String
        Get
            Return User.Display_Name
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return User.Display_Name
        End Get
    End Property

    ''' <summary>
    ''' The list may hold tickets of several users, because each property filters by User_ID or
    ''' Deleted_By_ID itself; nothing is cached, so reads always reflect the current contents.
    ''' </summary>
    Public Property Tickets As New List(Of BusTicket)

    Public ReadOnly Property Sold_0 As Integer?
        Get
            ' A nonzero count converts to True and is returned; for zero the Get ends without a
            ' Return, which yields Nothing for an Integer? property, so an empty group reads as
            ' Nothing rather than 0.
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 0).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Sold_5 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 5).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property


    Public ReadOnly Property Sold_18 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 18).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Sold As Object
        Get
            ' Declared As Object so it can return either an Integer count or DBNull.Value when the
            ' user sold nothing.
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID).Count
            If _Count Then
                Return _Count
            Else
                Return DBNull.Value
            End If
        End Get
    End Property


    Public ReadOnly Property Sold_Amount_0 As Decimal?
        Get
            ' A Decimal sum converts to True only when nonzero, so a zero total, including one
            ' from an empty group, reads as Nothing.
            Dim _Sum = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 0).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Sold_Amount_5 As Decimal?
        Get
            Dim _Sum = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 5).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Sold_Amount_18 As Decimal?
        Get
            Dim _Sum = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 18).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Sold_Amount As Decimal?
        Get
            ' Has no zero check, so unlike the per-group amounts it returns 0 rather than Nothing
            ' when no tickets match.
            Return Tickets.FindAll(Function(x) x.User_ID = User_ID).Sum(Function(x) x.Amount)
        End Get
    End Property

    Public ReadOnly Property Canceled_0 As Integer?
        Get
            ' If(x.Deleted, False) treats a null Deleted as not cancelled. The match is on
            ' Deleted_By_ID, so this counts cancellations made by this user, whoever sold the
            ' ticket.
            Dim _Count = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 0).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled_5 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 5).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled_18 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 18).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled As Object
        Get
            Dim _Count = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID).Count
            If _Count Then
                Return _Count
            Else
                Return DBNull.Value
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled_Amount_0 As Decimal?
        Get
            Dim _Sum = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 0).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled_Amount_5 As Decimal?
        Get
            Dim _Sum = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 5).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled_Amount_18 As Decimal?
        Get
            Dim _Sum = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 18).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled_Amount As Object
        Get
            Dim _Sum = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID).Sum(Function(x) x.Amount)
            If _Sum Then
                Return _Sum
            Else
                Return DBNull.Value
            End If
        End Get
    End Property


    Public ReadOnly Property Total_0 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 0).Count
            ' Example: the user sold 10 tax-0 tickets and cancelled 3, so the result is 7. If the
            ' user sold 2 but cancelled 4 sold by others, the result is -2, which is nonzero and
            ' is returned.
            _Count -= Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 0).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Total_5 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 5).Count
            _Count -= Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 5).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property


    Public ReadOnly Property Total_18 As Integer?
        Get
            Dim _Count = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 18).Count
            _Count -= Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 18).Count
            If _Count Then
                Return _Count
            End If
        End Get
    End Property

    Public ReadOnly Property Total
        Get

        End Get
    End Property


    Public ReadOnly Property Total_Amount_0 As Decimal?
        Get
            Dim _Sold = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 0).Sum(Function(x) x.Amount)
            Dim _Canceled = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 0).Sum(Function(x) x.Amount)
            ' Example: tax-0 sales of 150 less cancellations of 45 give 105; a net of exactly 0
            ' falls through and reads as Nothing.
            Dim _Sum = _Sold - _Canceled
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Total_Amount_5 As Decimal?
        Get
            Dim _Sold = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 5).Sum(Function(x) x.Amount)
            Dim _Canceled = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 5).Sum(Function(x) x.Amount)
            Dim _Sum = _Sold - _Canceled
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Total_Amount_18 As Decimal?
        Get
            Dim _Sold = Tickets.FindAll(Function(x) x.User_ID = User_ID AndAlso x.Tax = 18).Sum(Function(x) x.Amount)
            Dim _Canceled = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID AndAlso x.Tax = 18).Sum(Function(x) x.Amount)
            Dim _Sum = _Sold - _Canceled
            If _Sum Then
                Return _Sum
            End If
        End Get
    End Property

    Public ReadOnly Property Total_Amount
        Get
            ' Total_Amount has no declared type, so it is Object and can carry either the Decimal
            ' net or DBNull.Value.
            Dim _Sold = Tickets.FindAll(Function(x) x.User_ID = User_ID).Sum(Function(x) x.Amount)
            Dim _Canceled = Tickets.FindAll(Function(x) If(x.Deleted, False) AndAlso x.Deleted_By_ID = User_ID).Sum(Function(x) x.Amount)
            Dim _Sum = _Sold - _Canceled
            If _Sum Then
                Return _Sum
            Else
                Return DBNull.Value
            End If
        End Get
    End Property


    Public ReadOnly Property All_Tickets As List(Of BusTicket)
        Get
            ' Copies the tickets into a new list before sorting, so the order of Tickets itself is
            ' left unchanged; the result is ascending by Systime.
            Dim list As New List(Of BusTicket)
            list.AddRange(Tickets)
            Return list.OrderBy(Function(x) x.Systime).ToList
        End Get
    End Property

    Public Property Markici As New List(Of MarkicaX)
    Public Readonly Property Markici_Count As Integer
        Get
            Return Markici.Count
        End Get
    End Property
    Public Readonly Property Markici_Base As Decimal
        Get
            ' Markici_Tax below is Markici_Amount minus this value, so base and tax always add
            ' back to Markici_Amount whatever BaseFromTotal returns.
            Return BaseFromTotal(Markici_Amount, 5, -1)
        End Get
    End Property
    Public Readonly Property Markici_Tax As Decimal
        Get
            Return Markici_Amount - Markici_Base
        End Get
    End Property
    Public Readonly Property Markici_Amount As Decimal
        Get
            Return Markici.Sum(Function(x) x.Amount)
        End Get
    End Property

    Public ReadOnly Property Base_0 As Decimal
        Get
            ' If(..., 0D) turns a Nothing total, meaning the net was zero, back into 0 before
            ' dividing.
            Return If(Total_Amount_0, 0D) / 1
        End Get
    End Property

    Public ReadOnly Property Base_5 As Decimal
        Get
            ' Removes the 5% tax from a gross amount: a net tax-5 total of 105 gives 105 / 1.05 =
            ' 100.
            Return If(Total_Amount_5, 0D) / 1.05
        End Get
    End Property

    Public ReadOnly Property Base_18 As Decimal
        Get
            ' A net tax-18 total of 118 gives 118 / 1.18 = 100.
            Return If(Total_Amount_18, 0D) / 1.18
        End Get
    End Property


    Public ReadOnly Property Base_Amount As Decimal
        Get
            Return Base_5 + Base_18
        End Get
    End Property

    Public ReadOnly Property Tax_5 As Decimal
        Get
            ' The tax is the gross amount minus its base; for a gross of 105 this is 105 - 100 =
            ' 5.
            Return If(Total_Amount_5, 0D) - Base_5
        End Get
    End Property
    Public ReadOnly Property Tax_18 As Decimal
        Get
            ' For a gross of 118 this is 118 - 100 = 18.
            Return If(Total_Amount_18, 0D) - Base_18
        End Get
    End Property

    Public ReadOnly Property Tax_Amount As Decimal
        Get
            Return Tax_5 + Tax_18
        End Get
    End Property
    Public ReadOnly Property Promet As Decimal
        Get
            Dim ts = Decimal.Zero
            Try
                ' When Total_Amount returns DBNull.Value, CDec throws; the empty Catch then leaves
                ' ts at zero, so Promet equals Markici_Amount alone.
                ts = CDec(Total_Amount)
            Catch ex As Exception

            End Try
            Return ts + Markici_Amount
        End Get
    End Property
    Public Property Percent

End Class
