''' <summary>
''' Holds one row of a sales report with nullable ticket and service amounts, and derives from them
''' the tax contained in each part and signed totals. Missing amounts count as zero through
''' SafeValue, and rows whose Type contains "deleted" have positive totals turned negative so they
''' subtract when rows are summed. TaxAmount itself stays unsigned.
''' </summary>
Public Class Quick_Report
    Public Property ID As Integer
    Public Property Ticket As Integer?
    Public Property Type As String
    Public Property Amount As Decimal?
    Public Property Tax As Decimal?
    Public Property Service As Decimal?
    Public ReadOnly Property TaxAmount As Decimal
        Get
            Return TicketTaxAmount + ServiceTaxAmount
        End Get
    End Property
    Public ReadOnly Property TicketTaxAmount As Decimal
        Get
            Dim percent As Decimal = 0
            If Tax.HasValue = True Then percent = Tax.Value
            Dim vkup = SafeValue(Amount)
            ' The tax is the gross amount minus the base that Main_Modul.BaseFromTotal returns for
            ' that percent; a null Tax rate counts as 0 percent.
            Return vkup - Main_Modul.BaseFromTotal(vkup, percent, -1)
        End Get
    End Property
    Public ReadOnly Property ServiceTaxAmount As Decimal
        Get
            Dim vkup = SafeValue(Service)
            ' Service tax always uses a fixed 18 percent rate, whatever Tax holds.
            Return vkup - Main_Modul.BaseFromTotal(vkup, 18D, -1)
        End Get
    End Property
    Public ReadOnly Property TotalAmount As Decimal
        Get
            ' Example: Amount 100, Service 20 and Type "Deleted ticket" give -120, while a null
            ' Amount adds 0.
            Return NormalizeSigned(Amount) + NormalizeSigned(Service)
        End Get
    End Property
    Public ReadOnly Property TotalTaxAmount As Decimal
        Get
            Return NormalizeSigned(TicketTaxAmount) + NormalizeSigned(ServiceTaxAmount)
        End Get
    End Property
    Public Property Source_Table As String
    Public Property Source_ID As Integer
    Public Property User_ID As Integer
    Public Property Agency_ID As Integer?
    Public Property Relation_ID As Integer?
    Public Property Relation As String
    Public Property Destination As String
    Public Property Passenger As String
    Public Property PC_Name As String
    Public Property Note As String

    Public Property Systime As Date
    Public ReadOnly Property [Date] As Date
        Get
            ' Drops the time of day from Systime, so rows can be grouped by calendar day.
            Return New Date(Systime.Year, Systime.Month, Systime.Day)
        End Get
    End Property
    Private Function NormalizeSigned(value As Decimal?) As Decimal
        Return NormalizeSigned(SafeValue(value))
    End Function

    Private Function NormalizeSigned(value As Decimal) As Decimal
        ' Only positive values flip, so an amount already stored as negative stays negative.
        If IsDeletedType AndAlso value > 0D Then Return -value
        Return value
    End Function

    Private Shared Function SafeValue(value As Decimal?) As Decimal
        If value Is Nothing Then Return 0D
        Return CDec(value)
    End Function

    Private ReadOnly Property IsDeletedType As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Type) AndAlso Type.IndexOf("deleted", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property
    Public Property User_Name As String
End Class
