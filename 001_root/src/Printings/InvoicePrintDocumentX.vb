' Lays out and draws printable sales documents on a GDI+ surface: a VAT invoice (the default), a
' bill, or a delivery note. The constructor links the document's items to the company, then splits
' the items into pages once. Each later RenderPage call draws one of those pages from scratch. The
' invoice layout draws a header, the page's item rows, then the tax recap and signature boxes on
' the last page. Bills and delivery notes take a separate compact path with measured row heights.
' A few read-only helpers feed both paths: names, notes, tax rates, dates and number formats.
Imports root.Printings
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO

Namespace Printings
Public Class InvoicePrintDocumentX

    ''' <summary>
    ''' Public page size for callers; the drawing code below uses literal coordinates and never
    ''' reads these two values.
    ''' </summary>
    Public Const PageWidth As Integer = 827
    Public Const PageHeight As Integer = 1169

    Private Const LeftMargin As Integer = 28
    Private Const TopMargin As Integer = 24
    ''' <summary>
    ''' LeftMargin plus ContentWidth is 28 + 771 = 799, the right edge where every invoice grid line
    ''' closes at x = 799.
    ''' </summary>
    Private Const ContentWidth As Integer = 771
    ''' <summary>
    ''' Top of the invoice item header row; the first item row starts 24 below it, at 384, because
    ''' the header height reuses TopMargin.
    ''' </summary>
    Private Const ItemsTop As Integer = 360
    ''' <summary>
    ''' Lowest y an invoice or bill item row may reach before BuildPages starts a new page.
    ''' </summary>
    Private Const ItemsBottom As Integer = 890

    Private ReadOnly SelectedCompany As Company
    Private ReadOnly SelectedDocument As DocumentX
    Private ReadOnly SelectedKind As SalesPrintDocumentKind
    ''' <summary>
    ''' Filled once by BuildPages during construction; RenderPage only indexes into it, so later
    ''' changes to the document's items do not repaginate.
    ''' </summary>
    Private ReadOnly Pages As New List(Of InvoicePrintPage)
    Private SelectedContract As Contract
    Private SelectedBankAccount As Bank_Account
    ''' <summary>
    ''' Cache for SubjectDisplayName: Nothing means not yet resolved, and an empty string means
    ''' resolved with no name, so a failed lookup is not retried.
    ''' </summary>
    Private ResolvedSubjectDisplayName As String

    ''' <summary>
    ''' Company and document are required. EnsureDocumentContext must run before BuildPages, because
    ''' pagination reads item names and notes through items that it has just linked to this document
    ''' and company.
    ''' </summary>
    Public Sub New(company As Company, document As DocumentX, Optional contract As Contract = Nothing, Optional kind As SalesPrintDocumentKind = SalesPrintDocumentKind.Invoice)
        If company Is Nothing Then Throw New ArgumentNullException(NameOf(company))
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        SelectedCompany = company
        SelectedDocument = document
        SelectedKind = kind
        SelectedContract = contract
        EnsureDocumentContext()
        BuildPages()
    End Sub

    ''' <summary>
    ''' Read at draw time by DrawContract, so setting it after construction affects the next
    ''' RenderPage without rebuilding pages.
    ''' </summary>
    Public Property Contract As Contract
        Get
            Return SelectedContract
        End Get
        Set(value As Contract)
            SelectedContract = value
        End Set
    End Property

    ''' <summary>
    ''' When set, FirstBankAccount returns it instead of loading the company's accounts; it is read
    ''' at draw time.
    ''' </summary>
    Public Property BankAccount As Bank_Account
        Get
            Return SelectedBankAccount
        End Get
        Set(value As Bank_Account)
            SelectedBankAccount = value
        End Set
    End Property

    ''' <summary>
    ''' BuildPages always adds at least one page, even for a document with no items, so the Max only
    ''' guards the count before any build.
    ''' </summary>
    Public ReadOnly Property PageCount As Integer
        Get
            Return Math.Max(1, Pages.Count)
        End Get
    End Property

    ''' <summary>
    ''' Draws page pageIndex (zero-based) onto graphics using the given unit for every literal
    ''' coordinate. It resets quality settings, the unit and the background each call, so the same
    ''' Graphics can be reused for several pages.
    ''' </summary>
    Public Sub RenderPage(graphics As Graphics, pageIndex As Integer, Optional pageUnit As GraphicsUnit = GraphicsUnit.Pixel)
        If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
        ' An out-of-range index renders the first page instead of throwing.
        If pageIndex < 0 OrElse pageIndex >= PageCount Then pageIndex = 0

        graphics.SmoothingMode = SmoothingMode.HighQuality
        graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
        graphics.PageUnit = pageUnit
        graphics.Clear(Color.White)

        ' Bills and delivery notes have their own full-page layouts and skip the invoice header,
        ' items, recap and footer below.
        If SelectedKind = SalesPrintDocumentKind.Bill Then
            DrawLegacyBillPage(graphics, pageIndex)
            Return
        End If

        If SelectedKind = SalesPrintDocumentKind.DeliveryNote Then
            DrawLegacyDeliveryPage(graphics, pageIndex)
            Return
        End If

        Dim page = Pages(pageIndex)
        DrawHeader(graphics, pageIndex + 1)
        Dim itemsBottomY = DrawItems(graphics, page)
        ' The recap starts 22 below the last row drawn; DrawRecap then clamps that y into its
        ' allowed band.
        If page.HasRecap Then DrawRecap(graphics, itemsBottomY + 22)
        DrawFooter(graphics, pageIndex + 1)
    End Sub

    ''' <summary>
    ''' Gives the document a document collection if it has none, then always points that collection
    ''' at the company's connection, even when one already existed. It also sets each item's
    ''' back-references, so item members read later resolve against this document and company.
    ''' </summary>
    Private Sub EnsureDocumentContext()
        If SelectedDocument.Parent_Documents Is Nothing Then
            SelectedDocument.Parent_Documents = New DocumentXs(SelectedCompany.Parent_Connection, "outgoing_invoices", "outgoing_invoice_items")
        End If
        SelectedDocument.Parent_Documents.Parent_Connection = SelectedCompany.Parent_Connection

        For Each item In SelectedDocument.Items
            item.Parent_Document = SelectedDocument
            item.Parent_Company = SelectedCompany
        Next
    End Sub

    ''' <summary>
    ''' Splits the items into pages for the invoice and bill kinds using the estimated ItemHeight;
    ''' delivery notes are measured instead. Only the last page added gets HasRecap.
    ''' </summary>
    Private Sub BuildPages()
        Pages.Clear()

        If SelectedKind = SalesPrintDocumentKind.DeliveryNote Then
            BuildLegacyDeliveryPages()
            Return
        End If

        Dim page As New InvoicePrintPage()
        ' Rows start below the 24-high column header at ItemsTop.
        Dim currentY As Integer = ItemsTop + 24

        For Each item In SelectedDocument.Items
            Dim itemRowHeight = ItemHeight(item)
            ' A page always takes at least one item, so an oversized row is placed rather than
            ' looping. Example: 30-high rows start at 384; the 17th row would end at 384 + 480 +
            ' 30 = 894 > 890, so it opens page two.
            If page.Items.Count > 0 AndAlso currentY + itemRowHeight > ItemsBottom Then
                Pages.Add(page)
                page = New InvoicePrintPage()
                currentY = ItemsTop + 24
            End If

            page.Items.Add(item)
            currentY += itemRowHeight
        Next

        ' The recap needs 190, plus 48 when there is a note, and must end by 1040. Example: rows
        ' ending at 850 with no note give 1040, which fits; with a note they give 1088, so the
        ' recap moves to a new page with no items.
        Dim recapHeight = 190 + CommentHeight()
        If page.Items.Count > 0 AndAlso currentY + recapHeight > 1040 Then
            Pages.Add(page)
            page = New InvoicePrintPage()
        End If
        ' The final page, possibly empty, carries the totals; a document with no items yields one
        ' empty page with a recap.
        page.HasRecap = True
        Pages.Add(page)
    End Sub

    ''' <summary>
    ''' Delivery-note pagination mirrors DrawLegacyDeliveryItems: rows start at 180 (150 plus the 30
    ''' header), each row is its measured height plus its note row, and the limit is 1050.
    ''' </summary>
    Private Sub BuildLegacyDeliveryPages()
        ' MeasureString needs a Graphics before any real page exists, so a 1x1 bitmap provides one
        ' for measuring only.
        Using probeBitmap As New Bitmap(1, 1)
            Using probe = Graphics.FromImage(probeBitmap)
                Dim page As New InvoicePrintPage()
                Dim currentY As Integer = 180

                For Each item In SelectedDocument.Items
                    Dim itemHeight = LegacyDeliveryItemHeight(probe, item) + LegacyDeliveryItemNoteHeight(probe, item)
                    ' As in BuildPages, the first item on a page is always kept, whatever its
                    ' height.
                    If page.Items.Count > 0 AndAlso currentY + itemHeight > 1050 Then
                        Pages.Add(page)
                        page = New InvoicePrintPage()
                        currentY = 180
                    End If

                    page.Items.Add(item)
                    currentY += itemHeight
                Next

                ' Room for the signatures and the text under them (169) plus the measured document
                ' note; if they overflow, they move to a new empty page.
                Dim recapHeight = 169 + LegacyDeliveryDocumentNoteHeight(probe)
                If page.Items.Count > 0 AndAlso currentY + recapHeight > 1050 Then
                    Pages.Add(page)
                    page = New InvoicePrintPage()
                End If

                page.HasRecap = True
                Pages.Add(page)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Invoice header: company block, bank and tax identifiers, the title box with number and
    ''' dates, the optional contract box, the client box and the page counter. Every font, pen and
    ''' brush is created and disposed per call.
    ''' </summary>
    Private Sub DrawHeader(g As Graphics, pageNumber As Integer)
        Using titleFont As New Font("Arial", 16, FontStyle.Bold),
              companyFont As New Font("Arial", 12, FontStyle.Bold),
              normalFont As New Font("Arial", 9),
              smallFont As New Font("Arial", 8),
              titleBoxFont As New Font("Calibri", 13),
              numberFont As New Font("Calibri", 14, FontStyle.Bold),
              dateFont As New Font("Consolas", 10),
              clientAddressFont As New Font("Calibri", 12),
              borderPen As New Pen(Color.Black, 1),
              grayBrush As New SolidBrush(Color.Gainsboro)

            Dim x As Integer = LeftMargin
            ' The logo is optional. A missing or unreadable file is skipped, and the company text
            ' then starts at LeftMargin instead of 116 to the right.
            Dim logoPath As String = Path.Combine(AppContext.BaseDirectory, "logo.png")
            If File.Exists(logoPath) Then
                Try
                    Using logo = Image.FromFile(logoPath)
                        g.DrawImage(logo, x, 20, 96, 96)
                        x += 116
                    End Using
                Catch
                End Try
            End If

            ' Short and whole names each fall back to the other, so a company with only one name
            ' shows it on both lines.
            g.DrawString(FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name), titleFont, Brushes.Black, x, 20)
            g.DrawString(FirstText(SelectedCompany.Whole_Name, SelectedCompany.Short_Name), companyFont, Brushes.Black, x + 2, 52)
            g.DrawString($"{FirstText(SelectedCompany.Address, SelectedCompany.Parent_Connection?.Address)} {FirstText(SelectedCompany.Number)}", normalFont, Brushes.Black, x + 2, 72)
            g.DrawString($"Тел: {FirstText(SelectedCompany.Phone, SelectedCompany.Contact_Phone, SelectedCompany.Parent_Connection?.Phone)}", normalFont, Brushes.Black, x + 2, 90)
            g.DrawString($"Email: {FirstText(SelectedCompany.EMail)}", normalFont, Brushes.Black, x + 2, 108)
            g.DrawString($"Web: {FirstText(SelectedCompany.Web_Site, SelectedCompany.Website)}", normalFont, Brushes.Black, x + 2, 126)

            ' Bank fields print as empty strings when no account can be found.
            Dim bankAccount = FirstBankAccount()
            g.DrawString("Жиро сметка:", normalFont, Brushes.Black, 455, 34)
            g.DrawString(If(bankAccount?.Account, ""), normalFont, Brushes.Black, 565, 34)
            g.DrawString("Банка:", normalFont, Brushes.Black, 455, 54)
            g.DrawString(If(bankAccount?.Bank, ""), normalFont, Brushes.Black, 565, 54)
            g.DrawString("ЕДБ:", normalFont, Brushes.Black, 455, 74)
            g.DrawString(If(SelectedCompany.Tax_Number, ""), normalFont, Brushes.Black, 565, 74)
            g.DrawString("ЕМБС:", normalFont, Brushes.Black, 455, 94)
            g.DrawString(If(SelectedCompany.PID, ""), normalFont, Brushes.Black, 565, 94)

            g.FillRectangle(grayBrush, 25, 180, 200, 25)
            g.DrawRectangle(borderPen, 25, 180, 200, 25)
            g.DrawString(InvoiceTitle(), titleBoxFont, Brushes.Black, 30, 180)
            DrawBoxMarker(g, 45, 205)
            DrawBoxMarker(g, 200, 205)
            g.DrawRectangle(borderPen, 25, 210, 200, 70)
            ' The number is followed by the year minus 2000. A missing number prints 0, and the
            ' year comes from DocumentDate, with the same fallbacks.
            g.DrawString($"{SelectedDocument.Number.GetValueOrDefault()}/{DocumentDate().Year - 2000}", numberFont, Brushes.Black, 30, 218)
            g.DrawString($"Датум: {FormatDate(DocumentDate())}", dateFont, Brushes.Black, 30, 240)
            ' With no expiry date, the due date repeats the document date.
            g.DrawString($"Рок: {FormatDate(If(SelectedDocument.Expire_Date, DocumentDate()))}", dateFont, Brushes.Black, 30, 255)
            ' Drawn between the title box (25 to 225) and the client box (450 to 790), at x 230 to
            ' 420.
            DrawContract(g, borderPen, grayBrush, titleBoxFont, smallFont)

            g.FillRectangle(grayBrush, 450, 180, 340, 25)
            g.DrawRectangle(borderPen, 450, 180, 340, 25)
            g.DrawString("Назив и адреса на клиент", titleBoxFont, Brushes.Black, 488, 180)
            DrawBoxMarker(g, 470, 205)
            DrawBoxMarker(g, 765, 205)
            g.DrawRectangle(borderPen, 450, 210, 340, 110)

            ' The display name falls back to the client's short name and then to the name stored
            ' on the document, so a document without a loadable client can still show a client
            ' name.
            Dim client = SafeClient()
            Dim clientDisplayName = FirstText(client?.Display_Name, client?.Short_Name, SelectedDocument.Client_Name)
            Dim clientAddress = FirstText($"{client?.Address} {client?.Number}".Trim(), "")
            Dim clientPostalAndCity = FirstText($"{client?.Postal_Code} {client?.City}".Trim(), "")
            ' A blank name fills the whole client box with a centred placeholder; otherwise the
            ' name takes the top 45 units and the address and city lines take the 60 units below.
            If String.IsNullOrWhiteSpace(clientDisplayName) Then
                g.DrawString("без клиент", numberFont, Brushes.Gray, New RectangleF(450, 210, 340, 110), StringCenter())
            Else
                g.DrawString(clientDisplayName, numberFont, Brushes.Black, New RectangleF(455, 210, 330, 45), StringNear())
                g.DrawString($"{clientAddress}{Environment.NewLine}{clientPostalAndCity}", clientAddressFont, Brushes.Black, New RectangleF(455, 255, 330, 60))
            End If

            ' PageCount is the total, so the first of three pages reads 1 / 3.
            g.DrawString($"Страна {pageNumber} / {PageCount}", smallFont, Brushes.Gray, New RectangleF(650, 136, 145, 16), StringFar())
        End Using
    End Sub

    ''' <summary>
    ''' Draws only on invoices whose contract has a non-blank number; missing From_Date or To_Date
    ''' values print as empty text after their labels.
    ''' </summary>
    Private Sub DrawContract(g As Graphics, borderPen As Pen, headerBrush As Brush, titleFont As Font, valueFont As Font)
        If SelectedKind <> SalesPrintDocumentKind.Invoice OrElse SelectedContract Is Nothing OrElse String.IsNullOrWhiteSpace(SelectedContract.Number) Then Return

        g.FillRectangle(headerBrush, 230, 180, 190, 25)
        g.DrawRectangle(borderPen, 230, 180, 190, 25)
        g.DrawString("Договор", titleFont, Brushes.Black, 235, 180)
        DrawBoxMarker(g, 250, 205)
        DrawBoxMarker(g, 395, 205)
        g.DrawRectangle(borderPen, 230, 210, 190, 70)

        Using contractNumberFont As New Font("Calibri", 11, FontStyle.Bold),
              contractDateFont As New Font("Consolas", 10)
            g.DrawString($"Број: {SelectedContract.Number}", contractNumberFont, Brushes.Black, New RectangleF(235, 218, 180, 20))
            g.DrawString($"Датум: {If(SelectedContract.From_Date.HasValue, FormatDate(SelectedContract.From_Date.Value), "")}", contractDateFont, Brushes.Black, 235, 240)
            g.DrawString($"Истекува: {If(SelectedContract.To_Date.HasValue, FormatDate(SelectedContract.To_Date.Value), "")}", contractDateFont, Brushes.Black, 235, 258)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the column header and then this page's rows, and returns the y just below the last row
    ''' for the recap.
    ''' </summary>
    Private Function DrawItems(g As Graphics, page As InvoicePrintPage) As Integer
        DrawItemsHeader(g)

        Dim y = ItemsTop + 24
        For Each item In page.Items
            ' Row numbers come from the item's position in the whole document, so numbering
            ' continues across pages instead of restarting.
            DrawItem(g, item, SelectedDocument.Items.IndexOf(item) + 1, y)
            y += ItemHeight(item)
        Next

        Return y
    End Function

    ''' <summary>
    ''' The header height reuses TopMargin (24), matching the 24-unit offset that BuildPages and
    ''' DrawItems use for the first row.
    ''' </summary>
    Private Sub DrawItemsHeader(g As Graphics)
        Using headerBrush As New SolidBrush(Color.FromArgb(235, 235, 235)),
              borderPen As New Pen(Color.Black, 1),
              gridPen As New Pen(Color.Gray, 1),
              headerFont As New Font("Calibri", 8, FontStyle.Bold)

            Dim headerHeight = TopMargin
            Dim columns = ItemColumns()

            g.FillRectangle(headerBrush, LeftMargin, ItemsTop, ContentWidth, headerHeight)
            g.DrawRectangle(borderPen, LeftMargin, ItemsTop, ContentWidth, headerHeight)

            For Each column In columns
                g.DrawLine(gridPen, column.X, ItemsTop, column.X, ItemsTop + headerHeight)
                g.DrawString(column.Title, headerFont, Brushes.Black, New RectangleF(column.X + 3, ItemsTop + 2, column.Width - 6, headerHeight - 4), StringNear())
            Next

            g.DrawLine(gridPen, 799, ItemsTop, 799, ItemsTop + headerHeight)
        End Using
    End Sub

    ''' <summary>
    ''' Draws one row at y with the same height ItemHeight gave during pagination. The columns
    ''' filled depend on the kind: delivery notes stop after the quantity, bills show the gross
    ''' price and total, and invoices show net, tax and gross figures.
    ''' </summary>
    Private Sub DrawItem(g As Graphics, item As DocumentXItem, number As Integer, y As Integer)
        Dim height = ItemHeight(item)
        Dim columns = ItemColumns()

        Using borderPen As New Pen(Color.Silver, 1),
              numberBrush As New SolidBrush(Color.FromArgb(242, 242, 242)),
              smallFont As New Font("Bahnschrift", 8),
              normalFont As New Font("Calibri", 8)

            ' Only the number column is shaded; the outline and separators are drawn on top.
            g.FillRectangle(numberBrush, columns(0).X, y, columns(0).Width, height)
            g.DrawRectangle(borderPen, LeftMargin, y, ContentWidth, height)

            For Each column In columns
                g.DrawLine(borderPen, column.X, y, column.X, y + height)
            Next
            g.DrawLine(borderPen, 799, y, 799, y + height)

            ' Price_Out is treated as tax-inclusive. Example: 118.00 at 18% gives a net price of
            ' 100.00 and a tax of 18.00 per unit, each multiplied by quantity below. A missing
            ' price counts as 0.
            Dim itemTaxPercent = TaxPercent(item)
            Dim priceOut = SafeDecimal(item.Price_Out)
            Dim priceIn = BaseFromTotal(priceOut, itemTaxPercent)
            Dim taxAmount = priceOut - priceIn

            DrawCell(g, number.ToString(CultureInfo.InvariantCulture), normalFont, columns(0), y, height, StringNear())
            DrawCell(g, ItemName(item), normalFont, columns(1), y, height, StringNear())
            DrawCell(g, FirstText(item.Unit, item.Article?.Unit), normalFont, columns(2), y, height, StringNear())
            DrawCell(g, FormatNumber(item.Quantity, 2), smallFont, columns(3), y, height, StringFar())

            If SelectedKind = SalesPrintDocumentKind.DeliveryNote Then
                If Not String.IsNullOrWhiteSpace(item.Note) Then
                    ' The note sits in the bottom 18 units of the row, in space that ItemHeight
                    ' reserved as 16 extra units.
                    g.DrawString(item.Note, normalFont, Brushes.Black, New RectangleF(36, y + height - 18, 755, 16), StringNear())
                End If
                Return
            End If

            ' Bill rows show the tax-inclusive price and line total only.
            If SelectedKind = SalesPrintDocumentKind.Bill Then
                DrawCell(g, FormatNumber(priceOut, 2), smallFont, columns(4), y, height, StringFar())
                DrawCell(g, FormatNumber(priceOut * item.Quantity, 2), smallFont, columns(5), y, height, StringFar())
                If Not String.IsNullOrWhiteSpace(item.Note) Then
                    g.DrawString(item.Note, normalFont, Brushes.Black, New RectangleF(36, y + height - 18, 755, 16), StringNear())
                End If
                Return
            End If

            ' Invoice columns 4 to 9 hold net unit price, net amount, rate, tax, gross unit price
            ' and gross amount.
            DrawCell(g, FormatNumber(priceIn, 2), smallFont, columns(4), y, height, StringFar())
            DrawCell(g, FormatNumber(priceIn * item.Quantity, 2), smallFont, columns(5), y, height, StringFar())
            DrawCell(g, FormatNumber(itemTaxPercent, 0), smallFont, columns(6), y, height, StringFar())
            DrawCell(g, FormatNumber(taxAmount * item.Quantity, 2), smallFont, columns(7), y, height, StringFar())
            DrawCell(g, FormatNumber(priceOut, 2), smallFont, columns(8), y, height, StringFar())
            DrawCell(g, FormatNumber(priceOut * item.Quantity, 2), smallFont, columns(9), y, height, StringFar())

            If Not String.IsNullOrWhiteSpace(item.Note) Then
                g.DrawString(item.Note, normalFont, Brushes.Black, New RectangleF(36, y + height - 18, 755, 16), StringNear())
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws the totals block and signature boxes on the last page. Bills and delivery notes get
    ''' only a total and a note; invoices get a per-rate breakdown and three total boxes.
    ''' </summary>
    Private Sub DrawRecap(g As Graphics, y As Integer)
        ' Keeps the block between 418 and 930 whatever the rows' height. Example: an empty last
        ' page passes 384 + 22 = 406, which rises to 418.
        y = Math.Min(Math.Max(y, 418), 930)

        Using labelFont As New Font("Calibri", 9),
              valueFont As New Font("Calibri", 10),
              largeValueFont As New Font("Bahnschrift Condensed", 18, FontStyle.Bold),
              smallLargeValueFont As New Font("Bahnschrift Condensed", 16),
              borderPen As New Pen(Color.Black, 1),
              innerPen As New Pen(Color.Silver, 1)

            If SelectedKind <> SalesPrintDocumentKind.Invoice Then
                Dim note = InvoiceNote()
                If SelectedKind = SalesPrintDocumentKind.Bill Then
                    Dim recapX As Integer = 350
                    ' 799 - 350 = 449, so the 350-wide total box ends at the shared right edge of
                    ' 799.
                    Dim totalBoxX As Integer = 799 - recapX
                    Dim totalAmount = SelectedDocument.Amount_Out
                    g.DrawRectangle(borderPen, totalBoxX, y, recapX, 46)
                    g.DrawString("Вкупно", valueFont, Brushes.Black, totalBoxX + 8, y + 7)
                    ' Zero decimals with the invariant format, so 12345.6 prints as 12,346.
                    g.DrawString(FormatNumber(totalAmount, 0), largeValueFont, Brushes.Black, New RectangleF(totalBoxX + 128, y + 7, recapX - 138, 32), StringFar())
                    ' The note goes 70 below the total box's top, clear of its 46 height.
                    y += 70
                End If
                If Not String.IsNullOrWhiteSpace(note) Then
                    g.DrawString(note, labelFont, Brushes.Black, New RectangleF(LeftMargin, y, ContentWidth, 48))
                End If
                ' Signatures sit at a fixed y of 1060, independent of the recap position; their
                ' 70-unit height ends at 1130, above the footer at 1142.
                DrawSignatureBox(g, LeftMargin, 1060, "Издал")
                DrawSignatureBox(g, 298, 1060, "Овластено лице")
                DrawSignatureBox(g, 600, 1060, "Примил")
                Return
            End If

            ' The base for each rate is the taxed amount minus its tax. Example: 118.00 at 18%
            ' with 18.00 tax gives a base of 100.00. The 0% row holds the items whose rate is 0,
            ' which carry no tax, so its base is their whole amount.
            Dim taxBase0 = SelectedDocument.Items.Where(Function(x) TaxPercent(x) = 0D).Sum(Function(x) x.Amount_Out)
            ' The 5% and 18% figures come from the document's per-rate amount and tax members.
            ' Rates other than 0, 5 and 18 get no row of their own but still count in the overall
            ' totals below.
            Dim taxBase5 = SelectedDocument.Amount_Out(5) - CDec(SelectedDocument.Tax_Out_Amount(5))
            Dim taxAmount5 = CDec(SelectedDocument.Tax_Out_Amount(5))
            Dim taxBase18 = SelectedDocument.Amount_Out(18) - CDec(SelectedDocument.Tax_Out_Amount(18))
            Dim taxAmount18 = CDec(SelectedDocument.Tax_Out_Amount(18))
            Dim recapX2 As Integer = LeftMargin
            Dim recapWidth As Integer = 410
            Dim totalBoxX2 As Integer = 799 - recapWidth

            g.DrawString("Основица", labelFont, Brushes.Black, recapX2 + 22, y)
            g.DrawString("ДДВ износ", labelFont, Brushes.Black, recapX2 + 112, y)
            g.DrawString("Вкупно", labelFont, Brushes.Black, recapX2 + 200, y)
            y += 18
            DrawTaxRow(g, "5%", taxBase5, taxAmount5, taxBase5 + taxAmount5, y, recapX2)
            DrawTaxRow(g, "18%", taxBase18, taxAmount18, taxBase18 + taxAmount18, y + 15, recapX2)
            ' The 0% row passes a tax of 0, and its total equals its base.
            DrawTaxRow(g, "0%", taxBase0, 0, taxBase0, y + 30, recapX2)
            ' Frames the three rate rows, which take 3 x 15 units inside the 46 height.
            g.DrawRectangle(innerPen, recapX2, y, 270, 46)

            ' The overall net is the gross total minus all tax, so it matches the tax-free sums of
            ' every rate, including ones with no row above.
            Dim taxBase = SelectedDocument.Amount_Out - CDec(SelectedDocument.Tax_Out_Amount())
            Dim taxAmount = CDec(SelectedDocument.Tax_Out_Amount())
            Dim totalAmount2 = SelectedDocument.Amount_Out

            ' 140 + 120 + 150 = 410 = recapWidth, so the three boxes run from 389 to the right
            ' edge at 799.
            g.DrawRectangle(borderPen, totalBoxX2, y, 140, 54)
            g.DrawRectangle(borderPen, totalBoxX2 + 140, y, 120, 54)
            g.DrawRectangle(borderPen, totalBoxX2 + 260, y, 150, 54)
            g.DrawString("Износ без ДДВ", valueFont, Brushes.Black, totalBoxX2 + 4, y + 4)
            g.DrawString("ДДВ износ", valueFont, Brushes.Black, totalBoxX2 + 144, y + 4)
            g.DrawString("Вкупно за плаќање", valueFont, Brushes.Black, totalBoxX2 + 264, y + 4)
            g.DrawString(FormatNumber(taxBase, 2), smallLargeValueFont, Brushes.Gray, New RectangleF(totalBoxX2 + 4, y + TopMargin, 130, 25), StringFar())
            g.DrawString(FormatNumber(taxAmount, 2), smallLargeValueFont, Brushes.Gray, New RectangleF(totalBoxX2 + 144, y + TopMargin, 110, 25), StringFar())
            g.DrawString(FormatNumber(totalAmount2, 2), largeValueFont, Brushes.Black, New RectangleF(totalBoxX2 + 264, y + 22, 140, 28), StringFar())

            ' Placed 74 below the recap top, under the 54-high total boxes, in the 48-unit area
            ' that CommentHeight reserved during pagination.
            Dim recapNote = InvoiceNote()
            If Not String.IsNullOrWhiteSpace(recapNote) Then
                g.DrawString(recapNote, labelFont, Brushes.Black, New RectangleF(LeftMargin, y + 74, ContentWidth, 48))
            End If

            DrawSignatureBox(g, LeftMargin, 1060, "Фактурирал")
            DrawSignatureBox(g, 298, 1060, "Овластено лице за потпис")
            DrawSignatureBox(g, 600, 1060, "Примил")
        End Using
    End Sub

    ''' <summary>
    ''' The two slogans are joined with a space and trimmed, so a missing slogan leaves no stray
    ''' space.
    ''' </summary>
    Private Sub DrawFooter(g As Graphics, pageNumber As Integer)
        Using sloganFont As New Font("Calibri", 7)
            g.DrawString($"{FirstText(SelectedCompany.Slogan_1)} {FirstText(SelectedCompany.Slogan_2)}".Trim(), sloganFont, Brushes.Gray, LeftMargin, 1142)
        End Using
    End Sub

    ''' <summary>
    ''' One rate line of the invoice recap. Its four cells at x + 2, 42, 122 and 192 line up under
    ''' the labels drawn at x + 22, 112 and 200, and fit within the 270-wide frame.
    ''' </summary>
    Private Sub DrawTaxRow(g As Graphics, label As String, baseAmount As Decimal, taxAmount As Decimal, total As Decimal, y As Integer, x As Integer)
        Using labelFont As New Font("Calibri", 9)
            g.DrawString(label, labelFont, Brushes.Black, New RectangleF(x + 2, y, 36, 15), StringNear())
            g.DrawString(FormatNumber(baseAmount, 2), labelFont, Brushes.Black, New RectangleF(x + 42, y, 76, 15), StringFar())
            g.DrawString(FormatNumber(taxAmount, 2), labelFont, Brushes.Black, New RectangleF(x + 122, y, 66, 15), StringFar())
            g.DrawString(FormatNumber(total, 2), labelFont, Brushes.Black, New RectangleF(x + 192, y, 76, 15), StringFar())
        End Using
    End Sub

    ''' <summary>
    ''' A 200 by 70 box with a 20-high grey title band across its top.
    ''' </summary>
    Private Sub DrawSignatureBox(g As Graphics, x As Integer, y As Integer, title As String)
        Using grayBrush As New SolidBrush(Color.Silver),
              signatureFont As New Font("Calibri", 10),
              borderPen As New Pen(Color.Black, 1)
            g.FillRectangle(grayBrush, x, y, 200, 20)
            g.DrawRectangle(borderPen, x, y, 200, 70)
            g.DrawString(title, signatureFont, Brushes.Black, x + 4, y + 2)
        End Using
    End Sub

    ''' <summary>
    ''' Bill page: compact title, measured item rows, and on the last page the total box followed by
    ''' the note and signatures.
    ''' </summary>
    Private Sub DrawLegacyBillPage(g As Graphics, pageIndex As Integer)
        Dim page = Pages(pageIndex)
        DrawLegacyBillTitle(g, "Сметка")
        Dim y = DrawLegacyBillItems(g, page)

        If page.HasRecap Then
            ' The total box starts 8 above its y, and the note and signatures sit 48 further down.
            DrawLegacyBillTotal(g, y + 20)
            DrawLegacyDeliveryRecap(g, y + 68)
        End If
    End Sub

    ''' <summary>
    ''' Delivery-note page: same title block and note-and-signature recap as the bill, without a
    ''' total box.
    ''' </summary>
    Private Sub DrawLegacyDeliveryPage(g As Graphics, pageIndex As Integer)
        Dim page = Pages(pageIndex)
        DrawLegacyBillTitle(g, "Испратница")
        Dim y = DrawLegacyDeliveryItems(g, page)

        If page.HasRecap Then
            DrawLegacyDeliveryRecap(g, y + 30)
        End If
    End Sub

    ''' <summary>
    ''' Title block shared by bills and delivery notes, with company details, the document type and
    ''' number, and the client box. Several texts are drawn twice, offset by one unit in a second
    ''' colour, to give a shadow.
    ''' </summary>
    Private Sub DrawLegacyBillTitle(g As Graphics, documentTitle As String)
        Using smallFont As New Font("Calibri", 13),
              titleValueFont As New Font("Calibri", 18, FontStyle.Bold),
              propertyFont As New Font("Arial", 9),
              valueFont As New Font("Arial", 10),
              titleFont As New Font("Bahnschrift", 23, FontStyle.Bold),
              clientNameFont As New Font("Arial", 10, FontStyle.Bold),
              grayPen As New Pen(Color.Gray, 0.5),
              bgBrush As New SolidBrush(Color.LightSteelBlue),
              grayBrush As New SolidBrush(Color.Gainsboro)

            g.FillRectangle(bgBrush, 120, 50, 250, 26)
            g.DrawString(FirstText(SelectedCompany.Slogan_1), smallFont, Brushes.Black, 120, 2)
            g.DrawString(FirstText(SelectedCompany.Slogan_2), smallFont, Brushes.Black, 120, 17)
            ' Black text first, then white text one unit up and left, giving white lettering with
            ' a dark edge on the blue band at 120..370.
            g.DrawString(FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name), titleValueFont, Brushes.Black, 125, 47)
            g.DrawString(FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name), titleValueFont, Brushes.White, 124, 46)

            g.DrawString(FirstText(SelectedCompany.Phone, SelectedCompany.Contact_Phone, SelectedCompany.Parent_Connection?.Phone), propertyFont, Brushes.Black, 125, 76)
            g.DrawString($"{FirstText(SelectedCompany.Address, SelectedCompany.Parent_Connection?.Address)} {FirstText(SelectedCompany.Number)}".Trim(), propertyFont, Brushes.Black, 125, 88)
            g.DrawString(FirstText(SelectedCompany.EMail), propertyFont, Brushes.Black, 125, 100)
            g.DrawString(FirstText(SelectedCompany.Web_Site, SelectedCompany.Website), propertyFont, Brushes.Black, 125, 112)

            ' recBox is the outer frame; recNumber covers the area under the 25-high title band,
            ' where the number is right-aligned.
            Dim recBox As New Rectangle(375, 50, 170, 95)
            Dim recNumber As New Rectangle(375, 75, 170, 75)
            g.FillRectangle(grayBrush, 375, 50, 170, 25)
            g.DrawRectangle(grayPen, recBox)
            g.DrawString(documentTitle, valueFont, Brushes.White, 380, 54)
            g.DrawString(documentTitle, valueFont, Brushes.Black, 379, 53)
            g.DrawString(SelectedDocument.Number.GetValueOrDefault().ToString(CultureInfo.InvariantCulture), titleFont, Brushes.Black, recNumber, StringFar())

            Dim client = SafeClient()
            Dim clientDisplayName = FirstText(client?.Display_Name, client?.Short_Name, SelectedDocument.Client_Name)
            Dim clientHasUsefulName = HasUsefulText(clientDisplayName)
            ' The client box is drawn when a client object exists or a name was found. With
            ' neither, the area right of the number box stays empty.
            If client IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(clientDisplayName) Then
                ' 375 + 170 + 10 = 555, so the client box is 790 - 555 = 235 wide.
                Dim clientNumberX = recNumber.Left + recNumber.Width + 10
                Dim clientNumberWidth = 790 - clientNumberX
                Dim recClient As New Rectangle(clientNumberX, 50, clientNumberWidth, 95)
                g.FillRectangle(grayBrush, clientNumberX, 50, clientNumberWidth, 25)
                g.DrawRectangle(grayPen, recClient)

                ' A name with no letter or digit, such as "--", counts as no client. The Return
                ' leaves the whole method, so the subject line is skipped too.
                If Not clientHasUsefulName Then
                    g.DrawString("без клиент", clientNameFont, Brushes.Gray, recClient, StringCenter())
                    Return
                End If

                ' The ID is empty when the name came only from the document's stored client name.
                Dim clientId = If(client IsNot Nothing, client.ID.ToString(CultureInfo.InvariantCulture), "")
                g.DrawString($"Client ID: {clientId}", valueFont, Brushes.White, clientNumberX + 1, 55)
                g.DrawString($"Client ID: {clientId}", valueFont, Brushes.Black, clientNumberX, 54)
                g.DrawString(clientDisplayName, clientNameFont, Brushes.Black, clientNumberX, 75)
                g.DrawString(FirstText(client?.Phone1, client?.Phone), propertyFont, Brushes.Black, clientNumberX, 90)
                g.DrawString(FirstText(client?.Address), propertyFont, Brushes.Black, clientNumberX, 105)

                ' May trigger a server lookup the first time; the result is cached for later
                ' pages.
                Dim subjectName = SubjectDisplayName()
                If Not String.IsNullOrWhiteSpace(subjectName) Then
                    ' NoWrap with ellipsis keeps a long subject name on one line inside the
                    ' 18-high strip, which ends at 136, within the box bottom at 145.
                    Using subjectFormat As New StringFormat() With {
                        .Alignment = StringAlignment.Near,
                        .LineAlignment = StringAlignment.Center,
                        .FormatFlags = StringFormatFlags.NoWrap,
                        .Trimming = StringTrimming.EllipsisCharacter
                    }
                        g.DrawString($"Субјект: {subjectName}", propertyFont, Brushes.Black, New RectangleF(clientNumberX, 118, clientNumberWidth - 4, 18), subjectFormat)
                    End Using
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws the bill item table starting at y 150 and returns the y below the last row or note
    ''' row. Its pages come from BuildPages, not from measuring.
    ''' </summary>
    Private Function DrawLegacyBillItems(g As Graphics, page As InvoicePrintPage) As Integer
        Dim y = 150
        Using hbrush As New SolidBrush(Color.Gainsboro),
              visibleBrush As New SolidBrush(Color.Gainsboro),
              gridPen As New Pen(Color.Black, 1),
              numberboxPen As New Pen(Color.Silver, 1),
              titleFont As New Font("Segoe UI", 10),
              titleBoldFont As New Font("Segoe UI", 10, FontStyle.Bold),
              valueFont As New Font("Segoe UI", 10),
              numberFont As New Font("Lekton", 10),
              numberBoldFont As New Font("Lekton", 10, FontStyle.Bold),
              noteFont As New Font("Calibri", 9)

            ' Columns span 10 to 790, wider than the invoice grid's 28 to 799.
            Dim columns = LegacyBillColumns()
            Dim headerHeight = 30
            g.FillRectangle(hbrush, 10, y, 780, headerHeight)
            g.DrawRectangle(gridPen, 10, y, 780, headerHeight)
            For Each column In columns
                g.DrawLine(gridPen, column.X, y, column.X, y + headerHeight)
            Next
            g.DrawLine(gridPen, 790, y, 790, y + headerHeight)
            g.DrawString("рб", titleFont, Brushes.Black, New RectangleF(columns(0).X + 3, y + 2, columns(0).Width - 6, headerHeight - 4), StringNear())
            g.DrawString("артикл (услуга)", titleFont, Brushes.Black, New RectangleF(columns(1).X + 3, y + 2, columns(1).Width - 6, headerHeight - 4), StringNear())
            g.DrawString("мерка", titleFont, Brushes.Black, New RectangleF(columns(2).X + 3, y + 2, columns(2).Width - 6, headerHeight - 4), StringNear())
            g.DrawString("количина", titleFont, Brushes.Black, New RectangleF(columns(3).X + 3, y + 2, columns(3).Width - 6, headerHeight - 4), StringNear())
            g.DrawString("ед. цена", titleFont, Brushes.Black, New RectangleF(columns(4).X + 3, y + 2, columns(4).Width - 6, headerHeight - 4), StringNear())
            g.DrawString("вкупно", titleBoldFont, Brushes.Black, New RectangleF(columns(5).X + 3, y + 2, columns(5).Width - 6, headerHeight - 4), StringNear())

            ' One extra unit keeps the first row's border off the header's bottom line.
            y += headerHeight + 1

            ' Row numbers restart at 1 on each page here, unlike the invoice rows.
            Dim rb = 1
            For Each item In page.Items
                ' Heights are measured with the same Graphics that draws, so wrapped names get
                ' exactly the height they need.
                Dim itemHeight = LegacyBillItemHeight(g, item)
                Dim recBox As New Rectangle(10, y, 780, itemHeight)

                g.FillRectangle(visibleBrush, columns(0).X, y, columns(0).Width, itemHeight)
                g.DrawRectangle(numberboxPen, recBox)
                g.DrawString(rb.ToString(CultureInfo.InvariantCulture), valueFont, Brushes.Black, New RectangleF(columns(0).X + 3, y + 2, columns(0).Width - 6, itemHeight - 4), StringNear())
                g.DrawString(ItemName(item), valueFont, Brushes.Black, New RectangleF(columns(1).X + 3, y + 2, columns(1).Width - 6, itemHeight - 4), StringNear())
                g.DrawString(FirstText(item.Unit, item.Article?.Unit), valueFont, Brushes.Black, New RectangleF(columns(2).X + 3, y + 2, columns(2).Width - 6, itemHeight - 4), StringNear())
                g.DrawString(FormatBillPrintNumber(item.Quantity), numberFont, Brushes.Black, New RectangleF(columns(3).X + 3, y + 2, columns(3).Width - 6, itemHeight - 4), StringFar())
                g.DrawString(FormatBillPrintNumber(item.Price_Out), numberFont, Brushes.Black, New RectangleF(columns(4).X + 3, y + 2, columns(4).Width - 6, itemHeight - 4), StringFar())
                g.DrawString(FormatBillPrintNumber(item.Price_Out * item.Quantity), numberBoldFont, Brushes.Black, New RectangleF(columns(5).X + 3, y + 2, columns(5).Width - 6, itemHeight - 4), StringFar())

                y += itemHeight

                ' A note gets its own full-width row under the item, as on delivery notes.
                Dim noteHeight = LegacyDeliveryItemNoteHeight(g, item)
                If noteHeight > 0 Then
                    g.DrawRectangle(numberboxPen, 10, y, 780, noteHeight)
                    g.DrawString("┗ " & item.Note, noteFont, Brushes.Black, New RectangleF(13, y + 1, 774, noteHeight - 2), StringNear())
                    y += noteHeight
                End If

                rb += 1
            Next
        End Using

        Return y
    End Function

    ''' <summary>
    ''' Same table as the bill but with four columns; row and note heights match those
    ''' BuildLegacyDeliveryPages used, so each page fits as planned.
    ''' </summary>
    Private Function DrawLegacyDeliveryItems(g As Graphics, page As InvoicePrintPage) As Integer
        Dim y = 150
        Using hbrush As New SolidBrush(Color.Gainsboro),
              visibleBrush As New SolidBrush(Color.Gainsboro),
              gridPen As New Pen(Color.Black, 1),
              numberboxPen As New Pen(Color.Silver, 1),
              titleFont As New Font("Segoe UI", 10),
              valueFont As New Font("Segoe UI", 10),
              numberFont As New Font("Lekton", 10),
              noteFont As New Font("Calibri", 9)

            Dim columns = LegacyDeliveryColumns()
            Dim headerHeight = 30
            g.FillRectangle(hbrush, 10, y, 780, headerHeight)
            g.DrawRectangle(gridPen, 10, y, 780, headerHeight)
            For Each column In columns
                g.DrawLine(gridPen, column.X, y, column.X, y + headerHeight)
            Next
            g.DrawLine(gridPen, 790, y, 790, y + headerHeight)
            g.DrawString("рб", titleFont, Brushes.Black, New RectangleF(columns(0).X + 3, y + 2, columns(0).Width - 6, 26), StringNear())
            g.DrawString("артикл (услуга)", titleFont, Brushes.Black, New RectangleF(columns(1).X + 3, y + 2, columns(1).Width - 6, 26), StringNear())
            g.DrawString("мера", titleFont, Brushes.Black, New RectangleF(columns(2).X + 3, y + 2, columns(2).Width - 6, 26), StringNear())
            g.DrawString("количина", titleFont, Brushes.Black, New RectangleF(columns(3).X + 3, y + 2, columns(3).Width - 6, 26), StringNear())

            y += headerHeight + 1

            Dim rb = 1
            For Each item In page.Items
                Dim itemHeight = LegacyDeliveryItemHeight(g, item)
                Dim recBox As New Rectangle(10, y, 780, itemHeight)

                g.FillRectangle(visibleBrush, columns(0).X, y, columns(0).Width, itemHeight)
                g.DrawRectangle(numberboxPen, recBox)
                g.DrawString(rb.ToString(CultureInfo.InvariantCulture), valueFont, Brushes.Black, New RectangleF(columns(0).X + 3, y + 2, columns(0).Width - 6, itemHeight - 4), StringNear())
                g.DrawString(ItemName(item), valueFont, Brushes.Black, New RectangleF(columns(1).X + 3, y + 2, columns(1).Width - 6, itemHeight - 4), StringNear())
                g.DrawString(FirstText(item.Unit, item.Article?.Unit), valueFont, Brushes.Black, New RectangleF(columns(2).X + 3, y + 2, columns(2).Width - 6, itemHeight - 4), StringNear())
                g.DrawString(FormatDeliveryQuantity(item.Quantity), numberFont, Brushes.Black, New RectangleF(columns(3).X + 3, y + 2, columns(3).Width - 6, itemHeight - 4), StringFar())

                y += itemHeight

                Dim noteHeight = LegacyDeliveryItemNoteHeight(g, item)
                If noteHeight > 0 Then
                    Dim noteBox As New Rectangle(10, y, 780, noteHeight)
                    g.DrawRectangle(numberboxPen, noteBox)
                    g.DrawString("┗ " & item.Note, noteFont, Brushes.Black, New RectangleF(noteBox.X + 3, noteBox.Y + 1, noteBox.Width - 6, noteBox.Height - 2), StringNear())
                    y += noteHeight
                End If

                rb += 1
            Next
        End Using

        Return y
    End Function

    ''' <summary>
    ''' Draws the note at its measured height and places the signatures directly below it. With no
    ''' note, the signatures start at y.
    ''' </summary>
    Private Sub DrawLegacyDeliveryRecap(g As Graphics, y As Integer)
        Dim note = InvoiceNote()
        If Not String.IsNullOrWhiteSpace(note) Then
            Using smallFont As New Font("Calibri", 9)
                Dim noteHeight = LegacyDeliveryDocumentNoteHeight(g)
                g.DrawString(note, smallFont, Brushes.Black, New RectangleF(10, y, 780, noteHeight))
                y += noteHeight
            End Using
        End If

        DrawLegacyBillSignatures(g, y)
    End Sub

    ''' <summary>
    ''' The box starts 8 above y, runs from 440 to 790, and right-aligns the rounded total after the
    ''' 150-wide caption.
    ''' </summary>
    Private Sub DrawLegacyBillTotal(g As Graphics, y As Integer)
        Using totalCaptionLargeFont As New Font("Segoe UI", 16, FontStyle.Bold),
              totalLargeFont As New Font("Bahnschrift", 17, FontStyle.Bold),
              totalPen As New Pen(Color.Black, 1)

            Dim totalCaption As New Rectangle(440, y - 8, 350, 45)
            g.DrawRectangle(totalPen, totalCaption)
            g.DrawString("Вкупно", totalCaptionLargeFont, Brushes.Black, New RectangleF(totalCaption.X + 4, totalCaption.Y + 2, 150, totalCaption.Height - 4), StringNear())
            ' Starts 154 into the box and is 350 - 164 = 186 wide, leaving 10 units of right
            ' padding.
            Dim totalBounds As New RectangleF(totalCaption.X + 154, totalCaption.Y + 2, totalCaption.Width - 164, totalCaption.Height)
            g.DrawString(FormatBillPrintNumber(SelectedDocument.Amount_Out), totalLargeFont, Brushes.Black, totalBounds, StringFar())
        End Using
    End Sub

    ''' <summary>
    ''' A 48-high frame with two signature columns, then a line with date, company and city at y +
    ''' 50 and a grey print stamp at y + 70.
    ''' </summary>
    Private Sub DrawLegacyBillSignatures(g As Graphics, y As Integer)
        Using sig1Font As New Font("Calibri", 9),
              sig2Font As New Font("Calibri", 12),
              recPen As New Pen(Color.Black, 1),
              linePen As New Pen(Color.Silver, 1)

            Dim rect As New Rectangle(10, y, 780, 48)
            g.DrawRectangle(recPen, rect)
            g.DrawString("Предал", sig1Font, Brushes.Black, 290, y)
            g.DrawString("Примил", sig1Font, Brushes.Black, 550, y)
            g.DrawLine(linePen, 285, y + 8, 285, y + 40)
            g.DrawLine(linePen, 545, y + 8, 545, y + 40)

            g.DrawString($"{FormatDate(DocumentDate())} - {FirstText(SelectedCompany.Short_Name, SelectedCompany.Whole_Name)} - {FirstText(SelectedCompany.City, SelectedCompany.Parent_Connection?.City)}", sig2Font, Brushes.Black, 20, y + 50)
            ' Records the local machine name and the current time of rendering, not the document
            ' date.
            g.DrawString($"Документот е испечатен од: {Environment.MachineName} / {DateTime.Now:dd.MM.yyyy HH:mm:ss}", sig1Font, Brushes.Silver, 22, y + 70)
        End Using
    End Sub

    ''' <summary>
    ''' Insets text 3 units on each side and 2 vertically within the cell; null text prints as
    ''' empty.
    ''' </summary>
    Private Shared Sub DrawCell(g As Graphics, text As String, font As Font, column As InvoiceColumn, y As Integer, h As Integer, format As StringFormat)
        g.DrawString(If(text, ""), font, Brushes.Black, New RectangleF(column.X + 3, y + 2, column.Width - 6, h - 4), format)
    End Sub

    ''' <summary>
    ''' Small 5x5 square drawn just under a title band as a corner mark.
    ''' </summary>
    Private Shared Sub DrawBoxMarker(g As Graphics, x As Integer, y As Integer)
        Using borderPen As New Pen(Color.Black, 1)
            g.DrawRectangle(borderPen, x, y, 5, 5)
        End Using
    End Sub

    ''' <summary>
    ''' Column layouts for the invoice-style grid. Each starts at LeftMargin (28), and the X values
    ''' are cumulative, so every layout ends at 799. ItemHeight reads index 1 as the name column.
    ''' </summary>
    Private Function ItemColumns() As InvoiceColumn()
        Select Case SelectedKind
            Case SalesPrintDocumentKind.Bill
                Return {
                    New InvoiceColumn(LeftMargin, 45, "рб"),
                    New InvoiceColumn(73, 400, "артикл (услуга)"),
                    New InvoiceColumn(473, 50, "мера"),
                    New InvoiceColumn(523, 80, "кол."),
                    New InvoiceColumn(603, 85, "ед. цена"),
                    New InvoiceColumn(688, 111, "вкупно")
                }
            Case SalesPrintDocumentKind.DeliveryNote
                Return {
                    New InvoiceColumn(LeftMargin, 50, "рб"),
                    New InvoiceColumn(78, 511, "артикл (услуга)"),
                    New InvoiceColumn(589, 80, "мера"),
                    New InvoiceColumn(669, 130, "количина")
                }
            Case Else
                ' Example: 28 + 45 = 73, ..., 591 + 28 = 619, ..., 744 + 55 = 799. The rate
                ' column's width happens to reuse the LeftMargin value, 28.
                Return {
                    New InvoiceColumn(LeftMargin, 45, "р.б." & Environment.NewLine & "шифра"),
                    New InvoiceColumn(73, 268, "артикл (услуга)"),
                    New InvoiceColumn(341, 40, "мера"),
                    New InvoiceColumn(381, 60, "кол."),
                    New InvoiceColumn(441, 70, "ед. цена"),
                    New InvoiceColumn(511, 80, "износ"),
                    New InvoiceColumn(591, LeftMargin, "%"),
                    New InvoiceColumn(619, 70, "ДДВ"),
                    New InvoiceColumn(689, 55, "цена"),
                    New InvoiceColumn(744, 55, "вкупно")
                }
        End Select
    End Function

    ''' <summary>
    ''' Estimates the row height from the name length, not by measuring. Example: on an invoice the
    ''' name column is 268, so 268 / 6.4 = 41.875 characters per line. A 100-character name needs 3
    ''' lines: 18 + 36 = 54, or 70 with a note. The floor is 22, or 34 for delivery notes.
    ''' </summary>
    Private Function ItemHeight(item As DocumentXItem) As Integer
        Dim textLength = If(ItemName(item), "").Length
        Dim nameColumnWidth As Integer = ItemColumns()(1).Width
        Dim charactersPerLine = Math.Max(28, nameColumnWidth / 6.4)
        Dim lines = Math.Max(1, CInt(Math.Ceiling(textLength / charactersPerLine)))
        Dim commentLines = If(Not String.IsNullOrWhiteSpace(item.Note), 1, 0)
        Return Math.Max(If(SelectedKind = SalesPrintDocumentKind.DeliveryNote, 34, 22), 18 + (lines * 12) + (commentLines * 16))
    End Function

    ''' <summary>
    ''' Measures the name wrapped at 400 units with 4 units of padding and a floor of 22. It is used
    ''' only while drawing bills.
    ''' </summary>
    Private Function LegacyBillItemHeight(g As Graphics, item As DocumentXItem) As Integer
        Using itemFont As New Font("Segoe UI", 10)
            Dim size = g.MeasureString(ItemName(item), itemFont, 400)
            Return Math.Max(22, CInt(Math.Ceiling(size.Height)) + 4)
        End Using
    End Function

    ''' <summary>
    ''' Like LegacyBillItemHeight but wrapped at 520. BuildLegacyDeliveryPages uses it too, so
    ''' pagination and drawing agree.
    ''' </summary>
    Private Function LegacyDeliveryItemHeight(g As Graphics, item As DocumentXItem) As Integer
        Using itemFont As New Font("Segoe UI", 10)
            Dim size = g.MeasureString(ItemName(item), itemFont, 520)
            Return Math.Max(22, CInt(Math.Ceiling(size.Height)) + 4)
        End Using
    End Function

    ''' <summary>
    ''' Measured with the same prefix and 774 width used to draw the note. A blank note gives 0, so
    ''' no note row is drawn.
    ''' </summary>
    Private Function LegacyDeliveryItemNoteHeight(g As Graphics, item As DocumentXItem) As Integer
        If String.IsNullOrWhiteSpace(item.Note) Then Return 0

        Using noteFont As New Font("Calibri", 9)
            Dim size = g.MeasureString("┗ " & item.Note, noteFont, 774)
            Return Math.Max(18, CInt(Math.Ceiling(size.Height)) + 4)
        End Using
    End Function

    ''' <summary>
    ''' Height of the document-level note at a width of 780, floor 18, no padding; 0 when
    ''' InvoiceNote is blank.
    ''' </summary>
    Private Function LegacyDeliveryDocumentNoteHeight(g As Graphics) As Integer
        Dim note = InvoiceNote()
        If String.IsNullOrWhiteSpace(note) Then Return 0

        Using noteFont As New Font("Calibri", 9)
            Dim size = g.MeasureString(note, noteFont, 780)
            Return Math.Max(18, CInt(Math.Ceiling(size.Height)))
        End Using
    End Function

    Private Shared Function LegacyBillColumns() As InvoiceColumn()
        Return {
            New InvoiceColumn(10, 45, "рб"),
            New InvoiceColumn(55, 395, "артикл (услуга)"),
            New InvoiceColumn(450, 55, "мерка"),
            New InvoiceColumn(505, 80, "Количина"),
            New InvoiceColumn(585, 85, "Ед. цена"),
            New InvoiceColumn(670, 120, "Вкупно")
        }
    End Function

    Private Shared Function LegacyDeliveryColumns() As InvoiceColumn()
        Return {
            New InvoiceColumn(10, 50, "рб"),
            New InvoiceColumn(60, 520, "артикл (услуга)"),
            New InvoiceColumn(580, 80, "мера"),
            New InvoiceColumn(660, 130, "количина")
        }
    End Function

    ''' <summary>
    ''' 48 matches the note rectangle height DrawRecap uses on invoices.
    ''' </summary>
    Private Function CommentHeight() As Integer
        Return If(String.IsNullOrWhiteSpace(InvoiceNote()), 0, 48)
    End Function

    ''' <summary>
    ''' Bill and delivery-note titles are fixed. For invoices, a recognised Invoice_Type picks its
    ''' title first; otherwise a positive currency ID selects the foreign-currency title.
    ''' </summary>
    Private Function InvoiceTitle() As String
        Select Case SelectedKind
            Case SalesPrintDocumentKind.Bill
                Return "Сметка"
            Case SalesPrintDocumentKind.DeliveryNote
                Return "Испратница"
            Case Else
                Select Case SelectedDocument.Invoice_Type
                    Case InvoiceType.Avance
                        Return "Авансна фактура"
                    Case InvoiceType.Proforma
                        Return "Профактура"
                    Case InvoiceType.Cash
                        Return "Готовинска фактура"
                End Select

                Return If(SelectedDocument.Currency_ID.GetValueOrDefault() > 0, "Странска фактура", "Фактура")
        End Select
    End Function

    ''' <summary>
    ''' Builds the note text shared by every layout and height calculation. Tax-free documents
    ''' always get a fixed statutory sentence with the total tax amount, followed by the user note
    ''' on the next line. Otherwise only a non-blank user note is printed, with a prefix. The result
    ''' is empty only when neither applies.
    ''' </summary>
    Private Function InvoiceNote() As String
        Dim note As String = If(SelectedDocument.Note, "")
        If SelectedDocument.Tax_Free.GetValueOrDefault(False) Then
            Dim reverseTaxNote As String = $"Пренесување на даночна обврска по чл.32-а од Закон за ДДВ Сл.весник 12/2014 год. во износ од {FormatNumber(CDec(SelectedDocument.Tax_Out_Amount()), 2)} ден."
            note = If(String.IsNullOrWhiteSpace(note), reverseTaxNote, reverseTaxNote & Environment.NewLine & "Забелешка: " & note)
        ElseIf Not String.IsNullOrWhiteSpace(note) Then
            note = "Забелешка: " & note
        End If
        Return note
    End Function

    ''' <summary>
    ''' An explicitly set account wins. Otherwise it creates the company's account collection if it
    ''' is missing, reloads it and takes the first entry. Any failure returns Nothing, so the header
    ''' prints blanks instead of failing the print.
    ''' </summary>
    Private Function FirstBankAccount() As Bank_Account
        If SelectedBankAccount IsNot Nothing Then Return SelectedBankAccount

        Try
            If SelectedCompany.Bank_Accounts Is Nothing Then SelectedCompany.Bank_Accounts = New Bank_Accounts(SelectedCompany)
            SelectedCompany.Bank_Accounts.Reload(False)
            Return SelectedCompany.Bank_Accounts.List.FirstOrDefault()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reading Client may fail; any exception is turned into Nothing so layouts fall back to the
    ''' document's stored client name.
    ''' </summary>
    Private Function SafeClient() As Client
        Try
            Return SelectedDocument.Client
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the name stored on the document first. Only when that is blank and a positive subject
    ''' ID exists does it request that subject from the server, limited to one result, and matches
    ''' it by ID. Failure, or no match, caches an empty string.
    ''' </summary>
    Private Function SubjectDisplayName() As String
        If ResolvedSubjectDisplayName IsNot Nothing Then Return ResolvedSubjectDisplayName

        ResolvedSubjectDisplayName = FirstText(SelectedDocument.Subject_Display_Name)
        Dim subjectId = SelectedDocument.Subject_ID.GetValueOrDefault()
        If String.IsNullOrWhiteSpace(ResolvedSubjectDisplayName) AndAlso subjectId > 0 Then
            Try
                Dim responseData = Get_Data(New Data_In(SelectedCompany.Parent_Connection.User, Operation_Type.Client_Subjects_Read) With {
                    .Client_Subject_Data = New Client_Subject_Data_In() With {
                        .Database = SelectedCompany.Parent_Connection.Database,
                        .Client_ID = SelectedDocument.Client_ID,
                        .Subject_ID = subjectId,
                        .Active_Only = False,
                        .Limit = 1
                    }
                }, SelectedCompany.Parent_Connection.Server_Address)
                Dim item = responseData?.Client_Subject_Result?.Subjects?.FirstOrDefault(Function(x) x.Id = subjectId)
                ' Falls back to a display name carried on the result itself when no matching
                ' subject entry has one.
                ResolvedSubjectDisplayName = FirstText(item?.Display_Name, responseData?.Client_Subject_Result?.Display_Name)
            Catch
                ResolvedSubjectDisplayName = ""
            End Try
        End If

        Return ResolvedSubjectDisplayName
    End Function

    ''' <summary>
    ''' Prefers Date, then Document_Date, then today, so printing never fails on a missing date.
    ''' </summary>
    Private Function DocumentDate() As Date
        Return If(SelectedDocument.Date, If(SelectedDocument.Document_Date, DateTime.Today))
    End Function

    ''' <summary>
    ''' The last fallback always yields text, so ItemName is never blank; a missing article ID shows
    ''' as 0.
    ''' </summary>
    Private Shared Function ItemName(item As DocumentXItem) As String
        Return FirstText(item.Name, item.Fiscal_Name, item.Article?.Name, $"Артикал {item.Article_ID.GetValueOrDefault()}")
    End Function

    ''' <summary>
    ''' Tax_Out takes precedence over Tax_Percent; with neither, the item is treated as 0% and lands
    ''' in the 0% recap row.
    ''' </summary>
    Private Shared Function TaxPercent(item As DocumentXItem) As Decimal
        If item.Tax_Out.HasValue Then Return item.Tax_Out.Value
        If item.Tax_Percent.HasValue Then Return item.Tax_Percent.Value
        Return 0D
    End Function

    Private Shared Function SafeDecimal(value As Decimal?) As Decimal
        Return If(value.HasValue, value.Value, 0D)
    End Function

    ''' <summary>
    ''' Removes tax from a tax-inclusive amount. Example: 105 at 5% gives 105 / 1.05 = 100.
    ''' </summary>
    Private Shared Function BaseFromTotal(total As Decimal, taxPercent As Decimal) As Decimal
        If taxPercent = 0D Then Return total
        Return total / (1D + (taxPercent / 100D))
    End Function

    Private Shared Function FormatDate(value As Date) As String
        Return value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Invariant grouping and decimal point, for example 1234.5 with 2 decimals gives 1,234.50.
    ''' </summary>
    Private Shared Function FormatNumber(value As Decimal, decimals As Integer) As String
        Return value.ToString("N" & decimals, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rounds to a whole number, uses spaces between thousands and treats null as 0. Example:
    ''' 1234567.6 gives 1 234 568.
    ''' </summary>
    Private Shared Function FormatBillPrintNumber(value As Decimal?) As String
        Dim numericValue As Decimal = If(value.HasValue, value.Value, 0D)
        Return numericValue.ToString("N0", CultureInfo.InvariantCulture).Replace(",", " ")
    End Function

    ''' <summary>
    ''' Uses the current culture and removes a trailing separator plus "00". Example: 5 gives "5"
    ''' and 2.5 stays "2.50".
    ''' </summary>
    Private Shared Function FormatDeliveryQuantity(value As Decimal?) As String
        Dim numericValue As Decimal = If(value.HasValue, value.Value, 0D)
        Dim decimalZeros As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & "00"
        Return numericValue.ToString("N2", CultureInfo.CurrentCulture).Replace(decimalZeros, "")
    End Function

    ''' <summary>
    ''' Returns the first argument that is not blank, trimmed, or an empty string, so its callers
    ''' never receive Nothing.
    ''' </summary>
    Private Shared Function FirstText(ParamArray values As String()) As String
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Requires at least one letter or digit, so names made only of punctuation count as empty.
    ''' </summary>
    Private Shared Function HasUsefulText(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso value.Any(Function(ch) Char.IsLetterOrDigit(ch))
    End Function

    ''' <summary>
    ''' Shared by all instances and returned directly by the StringNear, StringFar and StringCenter
    ''' helpers, so callers must not modify them. Every one centres text vertically.
    ''' </summary>
    Private Shared ReadOnly NearFormat As New StringFormat() With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
    Private Shared ReadOnly FarFormat As New StringFormat() With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}
    Private Shared ReadOnly CenterFormat As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}

    Private Shared Function StringNear() As StringFormat
        Return NearFormat
    End Function

    Private Shared Function StringFar() As StringFormat
        Return FarFormat
    End Function

    Private Shared Function StringCenter() As StringFormat
        Return CenterFormat
    End Function

    ''' <summary>
    ''' Items keeps document order. HasRecap is set only on the final page BuildPages or
    ''' BuildLegacyDeliveryPages adds.
    ''' </summary>
    Private Class InvoicePrintPage
        Public Property Items As New List(Of DocumentXItem)
        Public Property HasRecap As Boolean
    End Class

    ''' <summary>
    ''' X is an absolute left edge in page units, not an offset from the previous column.
    ''' </summary>
    Private Class InvoiceColumn
        Public Sub New(x As Integer, width As Integer, title As String)
            Me.X = x
            Me.Width = width
            Me.Title = title
        End Sub

        Public Property X As Integer
        Public Property Width As Integer
        Public Property Title As String
    End Class

End Class
End Namespace
