Option Strict On
Option Explicit On

Imports System

''' <summary>Еднаков ред од шифрарникот на УЈП (код + назив).</summary>
Public Class EInvoiceCodeItem
    ''' <summary>Шифа (пример: <c>DDV-18</c>, <c>P12</c>).</summary>
    Public Property Code As String

    ''' <summary>Опис на шифарот.</summary>
    Public Property Name As String

    Public Sub New(ByVal code As String, ByVal name As String)
        ' Values are stored as given, with no null or format check. Membership is tested only by
        ' the draft's Validate.
        Me.Code = code : Me.Name = name
    End Sub

    Public Overrides Function ToString() As String
        ' Gives "P12 · банкарски пренос" for a payment entry, which suits list and combo box
        ' display. A null Code or Name becomes an empty segment.
        Return String.Format("{0} · {1}", Me.Code, Me.Name)
    End Function
End Class

''' <summary>
''' Стандардни шифарници за е-фактури според шифарниците на УЈП.
''' </summary>
Public NotInheritable Class EInvoiceCatalog
    ''' <summary>
    ''' The private constructor prevents instances; the code lists are reached only through the
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Шифарник на даночни индикатори (ДДВ и прометно).</summary>
    Public Shared ReadOnly TaxIndicators As IReadOnlyList(Of EInvoiceCodeItem) = New List(Of EInvoiceCodeItem) From {
        New EInvoiceCodeItem("DDV-0", "без ДДВ / не е определен"),
        New EInvoiceCodeItem("DDV-18", "општа стапка 18%"),
        New EInvoiceCodeItem("DDV-10", "повластена стапка 10%"),
        New EInvoiceCodeItem("DDV-5", "повластена стапка 5%"),
        New EInvoiceCodeItem("DDV-7-I", "извоз, ослободено со право на одбивка"),
        New EInvoiceCodeItem("DDV-8", "ослободено со право на одбивка"),
        New EInvoiceCodeItem("DDV-9", "ослободено без право на одбивка"),
        New EInvoiceCodeItem("DDV-10-13", "добра надвор од даночен опфат"),
        New EInvoiceCodeItem("DDV-10-14", "услуги надвор од даночен опфат"),
        New EInvoiceCodeItem("DDV-11-18", "пренесување обврска 18%"),
        New EInvoiceCodeItem("DDV-11-10", "пренесување обврска 10%"),
        New EInvoiceCodeItem("DDV-11-5", "пренесување обврска 5%")
    }

    ''' <summary>Шифарник на начини на плаќање.</summary>
    Public Shared ReadOnly PaymentTypes As IReadOnlyList(Of EInvoiceCodeItem) = New List(Of EInvoiceCodeItem) From {
        New EInvoiceCodeItem("P10", "готовина"),
        New EInvoiceCodeItem("P11", "платежна картичка"),
        New EInvoiceCodeItem("P12", "банкарски пренос"),
        New EInvoiceCodeItem("P13", "плаќање на рати"),
        New EInvoiceCodeItem("P14", "електронско банкарство"),
        New EInvoiceCodeItem("P15", "мобилна апликација"),
        New EInvoiceCodeItem("P16", "без надомест"),
        New EInvoiceCodeItem("P17", "компензација"),
        New EInvoiceCodeItem("P18", "ваучер"),
        New EInvoiceCodeItem("P19", "друго")
    }

    ''' <summary>Назив за тип на документ според УЈП терминологија.</summary>
    Public Shared Function InvoiceTypeName(ByVal value As InvoiceType) As String
        Select Case value
            Case InvoiceType.Avance : Return "авансна фактура"
            Case InvoiceType.Proforma : Return "профактура"
            Case InvoiceType.Cash : Return "готовинска фактура"
            Case InvoiceType.CreditNote : Return "кредитно известување"
            Case InvoiceType.DebitNote : Return "дебитно известување"
            ' Covers InvoiceType.Invoice and any other value, including numbers with no named
            ' member, so this method never returns null.
            Case Else : Return "фактура"
        End Select
    End Function

End Class

''' <summary>
''' Модел за нацрт на е-фактура.
''' </summary>
Public Class EInvoiceDraft
    ''' <summary>Верзија на семата (за компатибилност).</summary>
    Public Property Version As Integer = 1

    ''' <summary>Уникатен идентификатор на нацртот (GUID).</summary>
    Public Property QueueId As String = Guid.NewGuid.ToString("N")

    ''' <summary>Датум и време на креирање на нацртот.</summary>
    Public Property CreatedAt As DateTime = DateTime.Now

    ''' <summary>Ознака на фирмата/базата (CompanyKey).</summary>
    Public Property CompanyKey As String

    ''' <summary>Изворна табела во кор. софтвер.</summary>
    Public Property SourceTable As String

    ''' <summary>Изворна табела со ставки.</summary>
    Public Property SourceItemsTable As String

    ''' <summary>Внатрешен UID на изворниот документ.</summary>
    Public Property SourceUid As Integer?

    ''' <summary>Број на фактура (документ) означен од издавачот.</summary>
    Public Property InvoiceNumber As String

    ''' <summary>Тип на документ.</summary>
    Public Property InvoiceType As InvoiceType = InvoiceType.Invoice

    ''' <summary>Датум на издавање на фактурата.</summary>
    Public Property IssueDate As DateTime?

    ''' <summary>Датум на испорака/промет.</summary>
    Public Property DeliveryDate As DateTime?

    ''' <summary>Датум на настанување на данок на промет.</summary>
    Public Property TurnoverDate As DateTime?

    ''' <summary>Почетен датум на период на промет.</summary>
    Public Property PeriodFrom As DateTime?

    ''' <summary>Краен датум на период на промет.</summary>
    Public Property PeriodTo As DateTime?

    ''' <summary>Датум на достасување за плаќање.</summary>
    Public Property DueDate As DateTime?

    ''' <summary>ЕДБ (единствен даночен број) на издавачот.</summary>
    Public Property SellerTaxNumber As String

    ''' <summary>Назив на издавачот во правен поредок.</summary>
    Public Property SellerName As String

    ''' <summary>Идентификатор на купувачот во кор. софтвер (BuyerId).</summary>
    Public Property BuyerId As Integer?

    ''' <summary>ЕДБ на купувачот.</summary>
    Public Property BuyerTaxNumber As String

    ''' <summary>Назив на купувачот во правен поредок.</summary>
    Public Property BuyerName As String

    ''' <summary>ISO 4217 код на валута (default = MKD).</summary>
    Public Property CurrencyCode As String = "MKD"

    ''' <summary>Курс прилагоден за валутата на документот.</summary>
    Public Property CurrencyRate As Decimal = 1.0D

    ''' <summary>Даночен индикатор (шифарник УЈП, на пример <c>DDV-18</c>, <c>DDV-5</c>, <c>DDV-0</c>).</summary>
    Public Property TaxIndicatorCode As String = "DDV-18"

    ''' <summary>Начин на плаќање (шифарник УЈП, <c>P10</c>–<c>P19</c>).</summary>
    Public Property PaymentCode As String = "P12"

    ''' <summary>Тип на документ поврзан со фактурата.</summary>
    Public Property ReferenceType As String

    ''' <summary>Број на поврзаниот документ (фактура, нарачка).</summary>
    Public Property ReferenceNumber As String

    ''' <summary>Датум на поврзаниот документ.</summary>
    Public Property ReferenceDate As DateTime?

    ''' <summary>ЕУИД на поврзаниот документ во евиденција (ако постои).</summary>
    Public Property ReferenceEuid As String

    ''' <summary>Причина за кредитно/дебитно известување.</summary>
    Public Property CorrectionReason As String

    ''' <summary>Датум на примена на аванс.</summary>
    Public Property AdvanceDate As DateTime?

    ''' <summary>Износ на аванс (за авансна фактура).</summary>
    Public Property AdvanceAmount As Decimal?

    ''' <summary>Опис за аванс / аконтација.</summary>
    Public Property AdvanceDescription As String

    ''' <summary>Слободна забелешка.</summary>
    Public Property Note As String

    ''' <summary>Вкупен износ без ДДВ (во оригинална валута).</summary>
    Public Property NetAmount As Decimal

    ''' <summary>Вкупен износ на ДДВ (во оригинална валута).</summary>
    Public Property VatAmount As Decimal

    ''' <summary>Вкупен износ со ДДВ (во оригинална валута).</summary>
    Public Property GrossAmount As Decimal

    ''' <summary>Листа со ставките на е-фактурата.</summary>
    Public Property Lines As New List(Of EInvoiceDraftLine)

    ''' <summary>Тековен статус (почетно „подготвена“).</summary>
    Public Property Status As String = "подготвена"

    ''' <summary>ЕУИД на е-фактурата (ако постои).</summary>
    Public Property Euid As String

    ''' <summary>QR линк (ако постои).</summary>
    Public Property QrLink As String

    ''' <summary>Основна проверка на минимално потребните полиња.</summary>
    ''' <returns>Листа грешки; празна листа значи оти моделот е валиден.</returns>
    Public Function Validate() As List(Of String)
        ' All checks run and every problem is collected; none stops early. An empty list means the
        ' draft passed. The messages are user-facing text.
        Dim issues As New List(Of String)

        If String.IsNullOrWhiteSpace(Me.CompanyKey) Then
            issues.Add("Недостига идентификатор на фирмата.")
        End If

        ' Only the presence of the issue date is checked; it is not compared with the delivery,
        ' due or period dates.
        If Not Me.IssueDate.HasValue Then
            issues.Add("Недостига датум на издавање.")
        End If

        If String.IsNullOrWhiteSpace(Me.InvoiceNumber) Then
            issues.Add("Недостига број на документ.")
        End If

        If String.IsNullOrWhiteSpace(Me.SellerName) Then
            issues.Add("Недостига назив на издавачот.")
        End If

        If String.IsNullOrWhiteSpace(Me.SellerTaxNumber) Then
            issues.Add("Недостига ЕДБ на издавачот.")
        End If

        ' The buyer name is required only when BuyerId is above zero. A null BuyerId counts as 0,
        ' so a draft with BuyerId Nothing or 0 passes without a name.
        If Me.BuyerId.GetValueOrDefault() > 0 AndAlso String.IsNullOrWhiteSpace(Me.BuyerName) Then
            issues.Add("Недостига назив на купувачот.")
        End If

        ' A null Lines list and an empty one give the same single message. The per-line loop below
        ' then runs over an empty list instead of throwing.
        If Me.Lines Is Nothing OrElse Me.Lines.Count = 0 Then
            issues.Add("Документот нема ставки.")
        End If

        ' Matching ignores case, so "ddv-18" is accepted as "DDV-18". A null or empty
        ' TaxIndicatorCode matches no entry and is reported. Only the header code is checked
        ' against the list here; each line's own TaxIndicatorCode is not.
        If Not EInvoiceCatalog.TaxIndicators.Any(Function(x) x.Code.Equals(Me.TaxIndicatorCode, StringComparison.OrdinalIgnoreCase)) Then
            issues.Add("Даночниот индикатор не е од шифрарникот на УЈП.")
        End If

        ' Same case-insensitive rule as the tax indicator: "p12" passes, and a null PaymentCode is
        ' reported as not in the list.
        If Not EInvoiceCatalog.PaymentTypes.Any(Function(x) x.Code.Equals(Me.PaymentCode, StringComparison.OrdinalIgnoreCase)) Then
            issues.Add("Начинот на плаќање не е од шифрарникот на УЈП.")
        End If

        ' Only credit and debit notes need a link to the source invoice; other types skip this
        ' check.
        If Me.InvoiceType = InvoiceType.CreditNote OrElse Me.InvoiceType = InvoiceType.DebitNote Then
            ' Either a reference number or a reference EUID satisfies the link; both may be
            ' present.
            If String.IsNullOrWhiteSpace(Me.ReferenceNumber) AndAlso String.IsNullOrWhiteSpace(Me.ReferenceEuid) Then
                issues.Add("Корективниот документ мора да има врска до изворната фактура.")
            End If
        End If

        ' Only the date parts are compared, so From 10:00 and To 08:00 on the same day passes. The
        ' check runs only when both ends are set; an open-ended period is not reported.
        If Me.PeriodFrom.HasValue AndAlso Me.PeriodTo.HasValue AndAlso Me.PeriodFrom.Value.Date > Me.PeriodTo.Value.Date Then
            issues.Add("Почетокот на периодот е по крајот.")
        End If

        ' The If fallback keeps a null Lines from throwing here. The null case was already
        ' reported above, so nothing is added twice.
        For Each lineRow In If(Me.Lines, New List(Of EInvoiceDraftLine))
            If String.IsNullOrWhiteSpace(lineRow.Description) Then
                ' Messages use the line's own LineNumber, not its position in the list, so an
                ' unset number shows as "Ставка 0".
                issues.Add($"Ставка {lineRow.LineNumber}: недостига опис.")
            End If
            ' Only an exact zero is rejected. Negative quantities pass this check.
            If lineRow.Quantity = 0D Then
                issues.Add($"Ставка {lineRow.LineNumber}: количината е нула.")
            End If
        Next

        Return issues
    End Function
End Class

''' <summary>Модел за една ставка на е-фактурата.</summary>
Public Class EInvoiceDraftLine
    ''' <summary>Реден број на ставката во документот.</summary>
    Public Property LineNumber As Integer
    ''' <summary>Идентификатор на артикал (ако постои во ERP).</summary>
    Public Property ArticleId As Integer?
    ''' <summary>Шифра/стока артикал.</summary>
    Public Property Sku As String
    ''' <summary>Баркод на ставката.</summary>
    Public Property Barcode As String
    ''' <summary>Опис на ставката во оригинал.</summary>
    Public Property Description As String
    ''' <summary>Единица на мерка.</summary>
    Public Property UnitCode As String
    ''' <summary>Количина.</summary>
    Public Property Quantity As Decimal
    ''' <summary>Цена по единица без попуст и ДДВ (во оригинална валута).</summary>
    Public Property OriginalUnitPrice As Decimal
    ''' <summary>Износ на попуст / одобрение на цена.</summary>
    Public Property DiscountAmount As Decimal
    ''' <summary>Цена по единица по попуст (без ДДВ).</summary>
    Public Property NetUnitPrice As Decimal
    ''' <summary>Даночна стапка во проценти (на пример 18).</summary>
    Public Property VatRate As Decimal
    ''' <summary>Даночна група на ставката.</summary>
    Public Property VatGroup As String
    ''' <summary>Даночен индикатор за ставката (на пример <c>DDV-18</c>).</summary>
    Public Property TaxIndicatorCode As String
    ''' <summary>Неддв износ.</summary>
    Public Property NetAmount As Decimal
    ''' <summary>ДДВ износ.</summary>
    Public Property VatAmount As Decimal
    ''' <summary>Со ДДВ износ.</summary>
    Public Property GrossAmount As Decimal
    ''' <summary>DomesticProduct флагот на ставката.</summary>
    Public Property DomesticProduct As Boolean?
End Class
