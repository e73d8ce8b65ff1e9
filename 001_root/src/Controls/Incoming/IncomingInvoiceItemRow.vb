Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Controls.Incoming
Public Class IncomingInvoiceItemRow
    Implements INotifyPropertyChanged

    Public Property Article_ID As Integer
    Public Property Code As Integer
    Public Property Supplier_Code As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Barcode As String = String.Empty
    Public Property Unit As String = String.Empty
    Public Property Variations As String = String.Empty
    Public Property Is_Inventar As String = String.Empty
    Public Property Is_Inventar_Image As String = String.Empty
    Public Property Lot_Enabled As Boolean
    Public Property Lot_Code_Override As String = String.Empty

    Private _lotExpiryDate As Date?

    ''' <summary>
    ''' Only this setter skips notification when the value is unchanged; the expiry display and the
    ''' expired flag depend on it, so both are raised as well.
    ''' </summary>
    Public Property Lot_Expiry_Date As Date?
        Get
            Return _lotExpiryDate
        End Get
        Set(value As Date?)
            If Nullable.Equals(_lotExpiryDate, value) Then Return
            _lotExpiryDate = value
            NotifyChanged()
            NotifyChanged(NameOf(Lot_Expiry_Display))
            NotifyChanged(NameOf(Is_Lot_Expired))
        End Set
    End Property

    ''' <summary>
    ''' Returns a dash when lots are off, otherwise the override, or a fixed placeholder text when
    ''' the override is blank or whitespace.
    ''' </summary>
    Public ReadOnly Property Lot_Code_Display As String
        Get
            If Not Lot_Enabled Then Return "-"
            Return If(String.IsNullOrWhiteSpace(Lot_Code_Override), "автоматски", Lot_Code_Override)
        End Get
    End Property

    Public ReadOnly Property Lot_Expiry_Display As String
        Get
            If Not Lot_Expiry_Date.HasValue Then Return "-"
            Return Lot_Expiry_Date.Value.ToString("dd.MM.yyyy", Globalization.CultureInfo.CurrentCulture)
        End Get
    End Property

    ''' <summary>
    ''' Compares only the date part with today, so a lot expiring today is not yet expired; it is
    ''' always false when lots are disabled or there is no date.
    ''' </summary>
    Public ReadOnly Property Is_Lot_Expired As Boolean
        Get
            Return Lot_Enabled AndAlso Lot_Expiry_Date.HasValue AndAlso
                   Lot_Expiry_Date.Value.Date < Date.Today
        End Get
    End Property

    Private _quantity As Decimal

    ''' <summary>
    ''' Unlike the lot expiry setter, this one and the other price and tax setters raise events even
    ''' when the new value equals the old one.
    ''' </summary>
    Public Property Quantity As Decimal
        Get
            Return _quantity
        End Get
        Set(value As Decimal)
            _quantity = value
            NotifyChanged()
            NotifyComputedChanges()
        End Set
    End Property

    Private _priceIn As Decimal

    Public Property Price_In As Decimal
        Get
            Return _priceIn
        End Get
        Set(value As Decimal)
            _priceIn = value
            NotifyChanged()
            NotifyComputedChanges()
        End Set
    End Property

    Private _taxIn As Decimal

    Public Property Tax_In As Decimal
        Get
            Return _taxIn
        End Get
        Set(value As Decimal)
            _taxIn = value
            NotifyChanged()
            NotifyComputedChanges()
        End Set
    End Property

    Private _priceOut As Decimal

    Public Property Price_Out As Decimal
        Get
            Return _priceOut
        End Get
        Set(value As Decimal)
            _priceOut = value
            NotifyChanged()
            NotifyComputedChanges()
        End Set
    End Property

    Private _taxOut As Decimal

    Public Property Tax_Out As Decimal
        Get
            Return _taxOut
        End Get
        Set(value As Decimal)
            _taxOut = value
            NotifyChanged()
            NotifyComputedChanges()
        End Set
    End Property

    Public ReadOnly Property Price_In_Base As Decimal
        Get
            Return BaseFromTotal(Price_In, Tax_In, -1)
        End Get
    End Property

    ''' <summary>
    ''' With Quantity 3 and Price_In 10, Amount_In is 30.
    ''' </summary>
    Public ReadOnly Property Amount_In As Decimal
        Get
            Return Quantity * Price_In
        End Get
    End Property

    ''' <summary>
    ''' The tax share is the price minus its base; with Price_In 10 and a Price_In_Base of 8 this is
    ''' 2, and with Quantity 3 Tax_In_Amount becomes 6.
    ''' </summary>
    Public ReadOnly Property Tax_In_Value As Decimal
        Get
            Return Price_In - Price_In_Base
        End Get
    End Property

    Public ReadOnly Property Tax_In_Amount As Decimal
        Get
            Return Quantity * Tax_In_Value
        End Get
    End Property

    Public ReadOnly Property Price_Out_Base As Decimal
        Get
            Return BaseFromTotal(Price_Out, Tax_Out, -1)
        End Get
    End Property

    Public ReadOnly Property Amount_Out As Decimal
        Get
            Return Quantity * Price_Out
        End Get
    End Property

    Public ReadOnly Property Tax_Out_Value As Decimal
        Get
            Return Price_Out - Price_Out_Base
        End Get
    End Property

    Public ReadOnly Property Tax_Out_Amount As Decimal
        Get
            Return Quantity * Tax_Out_Value
        End Get
    End Property

    ''' <summary>
    ''' Lot_Code and Lot_Code_Override both take the override text; Supplier_Code, Name and the
    ''' inventory fields are not carried over.
    ''' </summary>
    Public Function ToDocumentItem(company As Company) As DocumentXItem
        Return New DocumentXItem(Nothing, company) With {
            .Article_ID = Article_ID,
            .Code = Code,
            .Barcode = Barcode,
            .Unit = Unit,
            .Quantity = Quantity,
            .Price_In = Price_In,
            .Tax_In = Tax_In,
            .Price_Out = Price_Out,
            .Tax_Out = Tax_Out,
            .Variations = Variations,
            .Lot_Enabled = Lot_Enabled,
            .Lot_Code = Lot_Code_Override,
            .Lot_Code_Override = Lot_Code_Override,
            .Lot_Expiry_Date = Lot_Expiry_Date
        }
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name when no name is passed, so a bare call
    ''' inside a setter reports that property.
    ''' </summary>
    Private Sub NotifyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Any new derived property that reads Quantity, a price or a tax must be added here, or bound
    ''' views will keep showing its old value.
    ''' </summary>
    Private Sub NotifyComputedChanges()
        NotifyChanged(NameOf(Price_In_Base))
        NotifyChanged(NameOf(Amount_In))
        NotifyChanged(NameOf(Tax_In_Value))
        NotifyChanged(NameOf(Tax_In_Amount))

        NotifyChanged(NameOf(Price_Out_Base))
        NotifyChanged(NameOf(Amount_Out))
        NotifyChanged(NameOf(Tax_Out_Value))
        NotifyChanged(NameOf(Tax_Out_Amount))
    End Sub
End Class
End Namespace
