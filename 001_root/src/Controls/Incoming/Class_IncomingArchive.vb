' Presents one line item of an archived incoming document as an editable row that raises change
' notifications, copying its fields from a DocumentXItem and, when given, foreign-currency and
' customs figures from a JSON object. Five editable values (quantity, purchase and sale price, and
' their taxes) write straight back into the wrapped item, raise their own change event, recompute
' the derived per-unit and total figures, and then ask the owning document row to recalculate from
' its items. The constructor fills backing fields directly and computes the derived figures once,
' without raising events. A helper module reads strings and decimals out of JSON tokens, falling
' back to an empty string or zero.
Imports root.Cls_DocumentX
Imports root.Main_Modul
Imports System.Globalization
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

Namespace Controls.Incoming

    Public Class IncomingArchiveItemRow
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Owning document row, told to recalculate after every effective edit; when Nothing, edits
        ''' only update this row.
        ''' </summary>
        Private ReadOnly _parent As IncomingArchiveDocumentRow
        ''' <summary>
        ''' Item that edits are written back to, so the row and the underlying document item stay in
        ''' step; each setter checks it for Nothing first.
        ''' </summary>
        Private ReadOnly _sourceItem As DocumentXItem
        Private _quantity As Decimal
        Private _priceIn As Decimal
        Private _taxIn As Decimal
        Private _priceOut As Decimal
        Private _taxOut As Decimal
        ''' <summary>
        ''' True only while the constructor runs; while set, RecalculateAfterEditableChange returns
        ''' at once, so a half-built row never raises events or triggers a parent recalculation.
        ''' </summary>
        Private _isInitializing As Boolean

        Public Sub New(parent As IncomingArchiveDocumentRow, item As DocumentXItem, forexItem As JObject)
            _parent = parent
            _sourceItem = item
            _isInitializing = True

            ID = item.ID
            Code = item.Code
            Supplier_Code = item.Supplier_Code
            Barcode = item.Barcode
            Name = item.Name
            Unit = item.Unit
            _quantity = item.Quantity
            ' Missing nullable values become 0, so an absent tax rate is treated as zero in every
            ' later calculation.
            _priceIn = item.Price_In.GetValueOrDefault()
            _taxIn = item.Tax_In.GetValueOrDefault()
            _priceOut = item.Price_Out.GetValueOrDefault()
            _taxOut = item.Tax_Out.GetValueOrDefault()
            ' These copied amounts survive only until RecalculateDerivedValues runs at the end of
            ' the constructor, which replaces them with quantity times price.
            Amount_In = item.Amount_In
            Amount_Out = item.Amount_Out
            Note = item.Note

            ' With no forexItem, or a key missing from it, these figures stay 0. The recalculation
            ' below overwrites the home-currency, with-expenses, with-customs, base, tax-amount,
            ' out and foreign-total values read here. Participation, Expenses, Customs_Rate,
            ' Customs, Customs_Total, Excise_Tax, Expenses_After_Customs, Margin, Price_In_Foreign
            ' and Additionally keep their JSON values.
            If forexItem IsNot Nothing Then
                Price_In_Foreign = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Foreign")
                Price_In_Foreign_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Foreign_Total")
                Additionally = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Additionally")
                Additionally_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Additionally_Total")
                Price_In_Home_Currency = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Home_Currency")
                Price_In_Home_Currency_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Home_Currency_Total")
                Participation = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Participation")
                Expenses = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Expenses")
                Price_In_With_Expenses = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_With_Expenses")
                Price_In_With_Expenses_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_With_Expenses_Total")
                Customs_Rate = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Customs_Rate")
                Customs = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Customs")
                Customs_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Customs_Total")
                Excise_Tax = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Excise_Tax")
                Price_In_With_Customs = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_With_Customs")
                Price_In_With_Customs_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_With_Customs_Total")
                Expenses_After_Customs = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Expenses_After_Customs")
                Price_In_Base = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Base")
                Price_In_Base_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Base_Total")
                Tax_In_Amount = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Tax_In_Amount")
                Tax_In_Amount_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Tax_In_Amount_Total")
                Price_In_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_In_Total")
                Margin = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Margin")
                Price_Out_Base = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_Out_Base")
                Tax_Out_Amount = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Tax_Out_Amount")
                Tax_Out_Amount_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Tax_Out_Amount_Total")
                Price_Out_Total = IncomingArchiveJsonHelpers.DecimalValue(forexItem, "Price_Out_Total")
            End If

            ' Called directly instead of through RecalculateAfterEditableChange, so building many
            ' rows does not make the parent recalculate once per item.
            RecalculateDerivedValues()
            _isInitializing = False
        End Sub

        Public Property ID As Integer
        Public Property Code As Integer
        Public Property Supplier_Code As String
        Public Property Barcode As String
        Public Property Name As String
        Public Property Unit As String

        Public Property Quantity As Decimal
            Get
                Return _quantity
            End Get
            Set(value As Decimal)
                ' Assigning the current value, as a binding writing back the same number would,
                ' does nothing: no write-back, no events and no parent recalculation. The other
                ' four editable setters follow the same steps.
                If _quantity <> value Then
                    _quantity = value
                    If _sourceItem IsNot Nothing Then _sourceItem.Quantity = value
                    ' The edited property's own event goes out first, with its name supplied by
                    ' CallerMemberName. The derived-value events follow from
                    ' RecalculateAfterEditableChange.
                    NotifyChanged()
                    RecalculateAfterEditableChange()
                End If
            End Set
        End Property

        Public Property Price_In As Decimal
            Get
                Return _priceIn
            End Get
            Set(value As Decimal)
                If _priceIn <> value Then
                    _priceIn = value
                    If _sourceItem IsNot Nothing Then _sourceItem.Price_In = value
                    NotifyChanged()
                    RecalculateAfterEditableChange()
                End If
            End Set
        End Property

        Public Property Tax_In As Decimal
            Get
                Return _taxIn
            End Get
            Set(value As Decimal)
                If _taxIn <> value Then
                    _taxIn = value
                    If _sourceItem IsNot Nothing Then _sourceItem.Tax_In = value
                    NotifyChanged()
                    RecalculateAfterEditableChange()
                End If
            End Set
        End Property

        Public Property Price_Out As Decimal
            Get
                Return _priceOut
            End Get
            Set(value As Decimal)
                If _priceOut <> value Then
                    _priceOut = value
                    If _sourceItem IsNot Nothing Then _sourceItem.Price_Out = value
                    NotifyChanged()
                    RecalculateAfterEditableChange()
                End If
            End Set
        End Property

        Public Property Tax_Out As Decimal
            Get
                Return _taxOut
            End Get
            Set(value As Decimal)
                If _taxOut <> value Then
                    _taxOut = value
                    If _sourceItem IsNot Nothing Then _sourceItem.Tax_Out = value
                    NotifyChanged()
                    RecalculateAfterEditableChange()
                End If
            End Set
        End Property

        Public Property Price_In_Foreign As Decimal
        Public Property Price_In_Foreign_Total As Decimal
        Public Property Additionally As Decimal
        Public Property Additionally_Total As Decimal
        Public Property Price_In_Home_Currency As Decimal
        Public Property Price_In_Home_Currency_Total As Decimal
        Public Property Participation As Decimal
        Public Property Expenses As Decimal
        Public Property Price_In_With_Expenses As Decimal
        Public Property Price_In_With_Expenses_Total As Decimal
        Public Property Customs_Rate As Decimal
        Public Property Customs As Decimal
        Public Property Customs_Total As Decimal
        Public Property Excise_Tax As Decimal
        Public Property Price_In_With_Customs As Decimal
        Public Property Price_In_With_Customs_Total As Decimal
        Public Property Expenses_After_Customs As Decimal
        Public Property Price_In_Base As Decimal
        Public Property Price_In_Base_Total As Decimal
        Public Property Tax_In_Amount As Decimal
        Public Property Tax_In_Amount_Total As Decimal
        Public Property Price_In_Total As Decimal
        Public Property Margin As Decimal
        Public Property Price_Out_Base As Decimal
        Public Property Tax_Out_Amount As Decimal
        Public Property Tax_Out_Amount_Total As Decimal
        Public Property Price_Out_Total As Decimal
        Public Property Amount_In As Decimal
        Public Property Amount_Out As Decimal
        Public Property Note As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Returns one of the five editable values as text for storage. Any other property name,
        ''' including a derived one, yields "0".
        ''' </summary>
        Friend Function GetDatabaseValue(propertyName As String) As String
            Dim value As Decimal
            Select Case propertyName
                Case NameOf(Quantity) : value = Quantity
                Case NameOf(Price_In) : value = Price_In
                Case NameOf(Price_Out) : value = Price_Out
                Case NameOf(Tax_In) : value = Tax_In
                Case NameOf(Tax_Out) : value = Tax_Out
                Case Else : value = 0D
            End Select
            ' Invariant formatting keeps a dot as the decimal mark whatever the user's culture, so
            ' 12.5 becomes "12.5" rather than "12,5".
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Order matters: derived values are recomputed before their events are raised, so
        ''' listeners read fresh numbers, and the parent runs last so document totals sum already
        ''' updated items.
        ''' </summary>
        Private Sub RecalculateAfterEditableChange()
            If _isInitializing Then Exit Sub
            RecalculateDerivedValues()
            NotifyComputedChanges()
            _parent?.RecalculateFromItems()
        End Sub

        ''' <summary>
        ''' Example: Price_In 12, Quantity 3, and BaseFromTotal returning 10 give Tax_In_Amount 2,
        ''' Tax_In_Amount_Total 6, Price_In_Total 36, Price_In_Base_Total 30 and Amount_In 36. The
        ''' sale side is worked out the same way from Price_Out and Tax_Out.
        ''' </summary>
        Private Sub RecalculateDerivedValues()
            Price_In_Base = BaseFromTotal(Price_In, Tax_In, -1)
            Tax_In_Amount = Price_In - Price_In_Base
            Tax_In_Amount_Total = Quantity * Tax_In_Amount
            Price_In_Total = Quantity * Price_In
            Price_In_Base_Total = Quantity * Price_In_Base
            Amount_In = Price_In_Total

            Price_Out_Base = BaseFromTotal(Price_Out, Tax_Out, -1)
            Tax_Out_Amount = Price_Out - Price_Out_Base
            Tax_Out_Amount_Total = Quantity * Tax_Out_Amount
            Price_Out_Total = Quantity * Price_Out
            Amount_Out = Price_Out_Total

            ' These figures are set equal to the domestic purchase price and amount, so Expenses,
            ' Customs and Excise_Tax have no effect on them.
            Price_In_Home_Currency = Price_In
            Price_In_Home_Currency_Total = Amount_In
            Price_In_With_Expenses = Price_In
            Price_In_With_Expenses_Total = Amount_In
            Price_In_With_Customs = Price_In
            Price_In_With_Customs_Total = Amount_In

            ' Foreign totals use the stored unit values and the current quantity, so
            ' Price_In_Foreign 4 with Quantity 3 gives 12, and a quantity edit updates them.
            Price_In_Foreign_Total = Quantity * Price_In_Foreign
            Additionally_Total = Quantity * Additionally
        End Sub

        ''' <summary>
        ''' Raises one event for each value RecalculateDerivedValues assigns. A newly derived
        ''' property must be added here too, or bound views keep showing its old value after an
        ''' edit.
        ''' </summary>
        Private Sub NotifyComputedChanges()
            NotifyChanged(NameOf(Price_In_Base))
            NotifyChanged(NameOf(Price_In_Base_Total))
            NotifyChanged(NameOf(Tax_In_Amount))
            NotifyChanged(NameOf(Tax_In_Amount_Total))
            NotifyChanged(NameOf(Price_In_Total))
            NotifyChanged(NameOf(Amount_In))
            NotifyChanged(NameOf(Price_Out_Base))
            NotifyChanged(NameOf(Tax_Out_Amount))
            NotifyChanged(NameOf(Tax_Out_Amount_Total))
            NotifyChanged(NameOf(Price_Out_Total))
            NotifyChanged(NameOf(Amount_Out))
            NotifyChanged(NameOf(Price_In_Home_Currency))
            NotifyChanged(NameOf(Price_In_Home_Currency_Total))
            NotifyChanged(NameOf(Price_In_With_Expenses))
            NotifyChanged(NameOf(Price_In_With_Expenses_Total))
            NotifyChanged(NameOf(Price_In_With_Customs))
            NotifyChanged(NameOf(Price_In_With_Customs_Total))
            NotifyChanged(NameOf(Price_In_Foreign_Total))
            NotifyChanged(NameOf(Additionally_Total))
        End Sub

        ''' <summary>
        ''' With no argument, CallerMemberName fills in the calling property's name, so setters need
        ''' not pass a string.
        ''' </summary>
        Private Sub NotifyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

    Friend Module IncomingArchiveJsonHelpers

        ''' <summary>
        ''' Yields an empty string rather than Nothing when the token or the property is missing.
        ''' </summary>
        Friend Function StringValue(token As JToken, propertyName As String) As String
            Return If(token?(propertyName)?.ToString(), "")
        End Function

        ''' <summary>
        ''' A missing token or property passes Nothing to ToDecimal, which gives 0.
        ''' </summary>
        Friend Function DecimalValue(token As JToken, propertyName As String) As Decimal
            Return ToDecimal(token?(propertyName))
        End Function

        Friend Function ToDecimal(value As Object) As Decimal
            ' Absent values count as zero, so callers never have to handle a missing number.
            If value Is Nothing Then Return 0D
            Dim result As Decimal
            Dim textValue = Convert.ToString(value, CultureInfo.InvariantCulture)
            ' The invariant culture is tried first, so text that parses in both cultures takes the
            ' invariant reading. The invariant attempt accepts no group separators, so a comma
            ' falls through to the current culture. NumberStyles.Any also accepts currency symbols
            ' and parentheses.
            If Decimal.TryParse(textValue, NumberStyles.Any And Not NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then Return result
            ' Reached for text such as "1,5". Where the current culture uses a comma as its
            ' decimal mark, this reads 1.5. Where the comma is a group separator, AllowThousands
            ' lets the same text read as 15.
            If Decimal.TryParse(textValue, NumberStyles.Any, CultureInfo.CurrentCulture, result) Then Return result
            ' Text that parses in neither culture, such as an empty string or letters, gives 0
            ' rather than an error.
            Return 0D
        End Function

    End Module

End Namespace
