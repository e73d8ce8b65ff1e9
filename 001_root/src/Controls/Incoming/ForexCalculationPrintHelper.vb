' Plain property-only records with no logic of their own, carrying item rows, two kinds of expense
' rows and a page-split plan for a printed forex calculation.
Namespace Controls.Incoming

''' <summary>
''' وصف صنف واحد في طباعة حساب الفوركس.
''' </summary>
Public Class ForexCalculationPrintItem
    Public Property Code As Integer
    ''' <summary>
    ''' Name and Unit start as Nothing until assigned, so a reader cannot assume either string is
    ''' present.
    ''' </summary>
    Public Property Name As String
    Public Property Unit As String
    ''' <summary>
    ''' Every amount is Decimal, which keeps base-10 money values exact; no total is derived from
    ''' the other properties here, so each holds whatever the caller stores.
    ''' </summary>
    Public Property Quantity As Decimal
    Public Property PriceInForeign As Decimal
    Public Property ForeignTotal As Decimal
    Public Property AdditionalTotal As Decimal
    Public Property HomeTotal As Decimal
    Public Property Expenses As Decimal
    Public Property CustomsRate As Decimal
    Public Property Customs As Decimal
    Public Property PriceInBaseTotal As Decimal
    Public Property TaxRate As Decimal
    Public Property Tax As Decimal
    Public Property PriceInTotal As Decimal
End Class

''' <summary>
''' وصف مصروف قبل النقل الداخلي.
''' </summary>
Public Class ForexCalculationExpenseBeforeItem
    ''' <summary>
    ''' OrderNumber defaults to 0 when unset.
    ''' </summary>
    Public Property OrderNumber As Integer
    Public Property Name As String
    Public Property PriceForeign As Decimal
    Public Property CurrencyName As String
    Public Property CurrencyRate As Decimal
    Public Property AmountHome As Decimal
End Class

''' <summary>
''' وصف مصروف بعد النقل الداخلي.
''' </summary>
Public Class ForexCalculationExpenseAfterItem
    Public Property OrderNumber As Integer
    Public Property Name As String
    Public Property PriceBase As Decimal
    Public Property TaxPercent As Decimal
    Public Property TaxAmount As Decimal
    Public Property AmountWithTax As Decimal
End Class

''' <summary>
''' خطة تقسيم الصنوف على الصفحات.
''' </summary>
Public Class PagePlan
    ''' <summary>
    ''' Nothing here checks StartIndex or ItemCount against any list, and both default to 0.
    ''' </summary>
    Public Property StartIndex As Integer
    Public Property ItemCount As Integer
    ''' <summary>
    ''' DrawFooter defaults to False unless set.
    ''' </summary>
    Public Property DrawFooter As Boolean
End Class

End Namespace
