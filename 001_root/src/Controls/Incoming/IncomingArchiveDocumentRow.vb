' Wraps one archived incoming document as a bindable row, copying its header fields. When a forex
' calculation JSON object is attached, the currency details and column totals come from that JSON
' rather than from the document amounts. The constructor parses the JSON once through ParseForex
' and keeps its items array. The lazily built Items list pairs that array with the document's
' items by position. RecalculateFromItems later re-sums the totals from those item rows, raises
' PropertyChanged for each total and then TotalsChanged, and listeners read the new values.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq

Namespace Controls.Incoming
Public Class IncomingArchiveDocumentRow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Never Nothing once the constructor has run; both Items_Count and Items read from it.
    ''' </summary>
    Private ReadOnly _documentItems As List(Of DocumentXItem)
    ''' <summary>
    ''' Stays Nothing when no forex JSON was parsed, otherwise holds the "items" array or an empty
    ''' one; Items uses this to decide whether item rows get a JSON partner.
    ''' </summary>
    Private ReadOnly _forexItems As JArray
    ''' <summary>
    ''' Cache filled on the first read of Items and reused afterwards.
    ''' </summary>
    Private _items As List(Of IncomingArchiveItemRow)

    Public Sub New(document As DocumentX)
        _Document = document
        _UID = document.UID
        _Number = document.Number
        _Document_Number = document.Document_Number
        _Document_Date = document.Document_Date
        _Client_Name = document.Client_Name
        _Fiscal = document.Fiscal
        _Type_ID = document.Type_ID
        _Type = document.Type
        _Currency_ID = document.Currency_ID
        ' Fallback rate from the document, replaced further down when forex JSON is present.
        _Currency_Rate = IncomingArchiveJsonHelpers.ToDecimal(document.Currency_Rate)
        _Additional_Free_Cost = document.Additional_Free_Cost
        _Manual_Additional_Cost_Placement = document.Manual_Additional_Cost_Placement
        _Amount_In = document.Amount_In
        _Amount_Out = document.Amount_Out
        _Archived = document.Archived
        _Archived_User_ID = document.Archived_User_ID
        _Archived_User_Name = document.Archived_User_Name
        _Archived_Time = document.Archived_Time
        _Archived_PC_Name = document.Archived_PC_Name
        _PC_Name = document.PC_Name
        _Note = document.Note
        _Forex_Note = document.Forex_Note

        ' A missing item list becomes an empty one, so Items_Count and Items need no null checks.
        _documentItems = If(document.Items, New List(Of DocumentXItem))
        Dim forex = ParseForex(document)
        ' Without forex data the currency name falls back to the numeric id as invariant text (id
        ' 978 gives "978") or to an empty string when there is no id. Both home and final totals
        ' mirror Amount_In, and the other totals stay zero.
        If forex Is Nothing Then
            _Currency_Name = If(document.Currency_ID.HasValue, document.Currency_ID.Value.ToString(CultureInfo.InvariantCulture), "")
            _Incoming_Home_Total = document.Amount_In
            _Price_In_Total = document.Amount_In
            Return
        End If

        _ECD_Number = IncomingArchiveJsonHelpers.StringValue(forex, "ecd_number")
        _Currency_Name = IncomingArchiveJsonHelpers.StringValue(forex, "currency_name")
        _Currency_Rate = IncomingArchiveJsonHelpers.DecimalValue(forex, "currency_rate")
        _Additional_Foreign = IncomingArchiveJsonHelpers.DecimalValue(forex, "additional_foreign")
        _Distribution_Mode = IncomingArchiveJsonHelpers.StringValue(forex, "distribution_mode")
        ' A missing or non-array "items" value gives an empty array, so every sum below becomes
        ' zero.
        _forexItems = If(TryCast(forex("items"), JArray), New JArray())
        ' Each total adds one key across all JSON items; two items with Price_In_Foreign_Total 100
        ' and 50 give 150. Amount_In and Amount_Out keep the document values here, unlike in
        ' RecalculateFromItems.
        _Incoming_Foreign_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Price_In_Foreign_Total"))
        _Additional_Foreign_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Additionally_Total"))
        _Incoming_Home_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Price_In_Home_Currency_Total"))
        _Expenses_Before_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Expenses"))
        _Customs_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Customs_Total"))
        _Excise_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Excise_Tax"))
        _Expenses_After_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Expenses_After_Customs"))
        _Base_Without_Tax_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Price_In_Base_Total"))
        _Tax_In_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Tax_In_Amount_Total"))
        _Price_In_Total = _forexItems.Sum(Function(x) IncomingArchiveJsonHelpers.DecimalValue(x, "Price_In_Total"))
    End Sub

    Public ReadOnly Property Document As DocumentX
    Public ReadOnly Property Items As List(Of IncomingArchiveItemRow)
        Get
            ' Built only once, so later changes to the document's item list do not show up in this
            ' list.
            If _items Is Nothing Then
                If _forexItems IsNot Nothing Then
                    ' Pairs items by index. With three document items and two JSON entries, the
                    ' third row gets Nothing. A JSON entry that is not an object also gives
                    ' Nothing, and surplus JSON entries are ignored.
                    _items = _documentItems.Select(Function(item, index) New IncomingArchiveItemRow(Me, item, If(index < _forexItems.Count, TryCast(_forexItems(index), JObject), Nothing))).ToList()
                Else
                    _items = _documentItems.Select(Function(item) New IncomingArchiveItemRow(Me, item, Nothing)).ToList()
                End If
            End If
            Return _items
        End Get
    End Property

    Public Property UID As Integer?
    Public Property Number As Integer?
    Public Property Document_Number As String
    Public Property ECD_Number As String
    Public Property Document_Date As Date?
    Public Property Client_Name As String
    Public Property Fiscal As Boolean
    Public Property Type_ID As Integer?
    Public Property [Type] As DocumentType?
    Public Property Currency_ID As Integer?
    Public Property Currency_Name As String
    Public Property Currency_Rate As Decimal
    Public Property Additional_Foreign As Decimal
    Public Property Additional_Free_Cost As Decimal?
    Public Property Manual_Additional_Cost_Placement As Boolean?
    Public Property Distribution_Mode As String
    Public Property Incoming_Foreign_Total As Decimal
    Public Property Additional_Foreign_Total As Decimal
    Public Property Incoming_Home_Total As Decimal
    Public Property Expenses_Before_Total As Decimal
    Public Property Customs_Total As Decimal
    Public Property Excise_Total As Decimal
    Public Property Expenses_After_Total As Decimal
    Public Property Base_Without_Tax_Total As Decimal
    Public Property Tax_In_Total As Decimal
    Public Property Price_In_Total As Decimal
    Public Property Amount_In As Decimal
    Public Property Amount_Out As Decimal
    Public Property Archived As Boolean?
    Public Property Archived_User_ID As Integer?
    Public Property Archived_User_Name As String
    Public Property Archived_Time As Date?
    Public Property Archived_PC_Name As String
    Public ReadOnly Property Archived_Label As String
        Get
            ' A null Archived value counts as active.
            Return If(Archived.GetValueOrDefault(False), "архивиран", "активен")
        End Get
    End Property

    Public Property PC_Name As String
    Public Property Note As String
    Public Property Forex_Note As String
    Public ReadOnly Property Items_Count As Integer
        Get
            ' Counts the document's items, not the JSON entries, so the two can differ.
            Return _documentItems.Count
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event TotalsChanged As EventHandler

    ''' <summary>
    ''' Re-sums all twelve totals from the item rows, building Items first if needed; Amount_In and
    ''' Amount_Out are also replaced by item sums here. Values are assigned before any event fires,
    ''' so TotalsChanged handlers read the updated totals.
    ''' </summary>
    Friend Sub RecalculateFromItems()
        With Items
            Incoming_Foreign_Total = .Sum(Function(x) x.Price_In_Foreign_Total)
            Additional_Foreign_Total = .Sum(Function(x) x.Additionally_Total)
            Incoming_Home_Total = .Sum(Function(x) x.Price_In_Home_Currency_Total)
            Expenses_Before_Total = .Sum(Function(x) x.Expenses)
            Customs_Total = .Sum(Function(x) x.Customs_Total)
            Excise_Total = .Sum(Function(x) x.Excise_Tax)
            Expenses_After_Total = .Sum(Function(x) x.Expenses_After_Customs)
            Base_Without_Tax_Total = .Sum(Function(x) x.Price_In_Base_Total)
            Tax_In_Total = .Sum(Function(x) x.Tax_In_Amount_Total)
            Price_In_Total = .Sum(Function(x) x.Price_In_Total)
            Amount_In = .Sum(Function(x) x.Amount_In)
            Amount_Out = .Sum(Function(x) x.Amount_Out)
        End With
        NotifyTotalsChanged()
        RaiseEvent TotalsChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Needed because the auto-property setters raise no notification themselves; it covers exactly
    ''' the twelve totals that RecalculateFromItems assigns.
    ''' </summary>
    Private Sub NotifyTotalsChanged()
        NotifyChanged(NameOf(Incoming_Foreign_Total))
        NotifyChanged(NameOf(Additional_Foreign_Total))
        NotifyChanged(NameOf(Incoming_Home_Total))
        NotifyChanged(NameOf(Expenses_Before_Total))
        NotifyChanged(NameOf(Customs_Total))
        NotifyChanged(NameOf(Excise_Total))
        NotifyChanged(NameOf(Expenses_After_Total))
        NotifyChanged(NameOf(Base_Without_Tax_Total))
        NotifyChanged(NameOf(Tax_In_Total))
        NotifyChanged(NameOf(Price_In_Total))
        NotifyChanged(NameOf(Amount_In))
        NotifyChanged(NameOf(Amount_Out))
    End Sub

    ''' <summary>
    ''' With no argument, CallerMemberName supplies the calling member's name; every current caller
    ''' passes NameOf explicitly.
    ''' </summary>
    Private Sub NotifyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public ReadOnly Property Type_Label As String
        Get
            ' Type_ID takes precedence: 1 gives "ПЛТ" and 2 gives "Девизна", while any other id
            ' falls through to the Type checks.
            If Type_ID.HasValue Then
                Select Case Type_ID.Value
                    Case 1
                        Return "ПЛТ"
                    Case 2
                        Return "Девизна"
                End Select
            End If
            If Not [Type].HasValue Then Return ""
            ' The enum's numeric value is tried next (1 or 20, 2 or 22), then the named members,
            ' and finally the enum's own name as text.
            Select Case Convert.ToInt32([Type].Value, CultureInfo.InvariantCulture)
                Case 1, 20
                    Return "ПЛТ"
                Case 2, 22
                    Return "Девизна"
            End Select
            Select Case [Type].Value
                Case DocumentType.IncomingInvoice_PLT
                    Return "ПЛТ"
                Case DocumentType.IncomingInvoiceForeign
                    Return "Девизна"
                Case Else
                    Return [Type].Value.ToString()
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Forex_Note is preferred. When it is blank, Note is searched case-insensitively for the
    ''' marker, and everything after the marker is treated as JSON; "abc FOREX_CALCULATION={...}"
    ''' yields "{...}".
    ''' </summary>
    Private Shared Function ParseForex(document As DocumentX) As JObject
        Dim note = If(document.Forex_Note, "")
        If String.IsNullOrWhiteSpace(note) AndAlso Not String.IsNullOrWhiteSpace(document.Note) Then
            Dim index = document.Note.IndexOf("FOREX_CALCULATION=", StringComparison.OrdinalIgnoreCase)
            If index >= 0 Then note = document.Note.Substring(index + "FOREX_CALCULATION=".Length)
        End If
        If String.IsNullOrWhiteSpace(note) Then Return Nothing
        ' Any parse error, including text that is not a JSON object, returns Nothing, so the row
        ' falls back to the document amounts instead of throwing from the constructor.
        Try
            Return JObject.Parse(note)
        Catch
            Return Nothing
        End Try
    End Function
End Class

End Namespace
