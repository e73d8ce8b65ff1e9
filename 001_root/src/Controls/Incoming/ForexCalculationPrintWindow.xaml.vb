' Builds, previews and prints a paginated landscape-style report for one document's forex
' calculation. The constructor parses the calculation JSON attached to the document, pairs its
' per-item amounts with the document's item rows, reads the two expense lists, and splits the rows
' into page plans before any control is filled. Preview and printing share one drawing path: the
' PrintPage handler draws whichever page `CurrentPage` names, so the preview bitmap and the
' printed sheet come from the same code. `CurrentPage` and `PrintAllPages` are shared state that
' each print or preview call saves and then restores.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports Newtonsoft.Json.Linq

Namespace Controls.Incoming
Public Class ForexCalculationPrintWindow

    ''' <summary>
    ''' Page size in hundredths of an inch, the unit `PaperSize` uses, so 11.69 × 8.27 inches. The
    ''' preview bitmap, drawn at 96 dpi, reuses the same numbers as pixel sizes.
    ''' </summary>
    Private Const PageWidth As Integer = 1169
    Private Const PageHeight As Integer = 827
    ''' <summary>
    ''' Cap on item rows for any page; `CalculatePages` may give the last page fewer so the footer
    ''' fits.
    ''' </summary>
    Private Const RowsPerPage As Integer = 22
    ''' <summary>
    ''' Height of the main table's header and item rows; the expense tables use 18 instead.
    ''' </summary>
    Private Const RowHeight As Integer = 20

    Private ReadOnly SelectedDocument As DocumentX
    Private ReadOnly PrintDoc As PrintDocument
    Private ReadOnly AlignLeft As StringFormat
    Private ReadOnly AlignCenter As StringFormat
    Private ReadOnly AlignRight As StringFormat
    Private ReadOnly PrintItems As List(Of ForexCalculationPrintItem)
    Private ReadOnly ExpensesBefore As List(Of ForexCalculationExpenseBeforeItem)
    Private ReadOnly ExpensesAfter As List(Of ForexCalculationExpenseAfterItem)
    ''' <summary>
    ''' One plan per page, giving that page's slice of `PrintItems` and whether it carries the
    ''' footer; `CalculatePages` always returns at least one.
    ''' </summary>
    Private ReadOnly PagePlans As List(Of PagePlan)
    Private PageCount As Integer
    ''' <summary>
    ''' One-based page being drawn. The page dropdown sets it for the preview, and all-pages
    ''' printing advances it per page.
    ''' </summary>
    Private CurrentPage As Integer = 1
    ''' <summary>
    ''' True only during a Print call that should emit every page; the PrintPage handler reads it to
    ''' set HasMorePages.
    ''' </summary>
    Private PrintAllPages As Boolean
    ''' <summary>
    ''' Set while `LoadPrintControls` fills the dropdowns so their SelectionChanged handlers neither
    ''' save settings nor re-render.
    ''' </summary>
    Private LoadingControls As Boolean
    ''' <summary>
    ''' Nothing when the document carries no calculation text or the text is not valid JSON; every
    ''' reader below treats Nothing as zero or empty values.
    ''' </summary>
    Private ForexData As JObject

    ''' <summary>
    ''' The order matters. The item and expense lists must exist before `CalculatePages` reads them.
    ''' `PageCount` must be set before the page dropdown is filled. The StringFormats and `PrintDoc`
    ''' must exist before `LoadPrintControls` triggers the first preview render, which draws cells
    ''' and reads the default page settings.
    ''' </summary>
    Public Sub New(ByVal document As DocumentX)
        InitializeComponent()

        SelectedDocument = document
        If SelectedDocument Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        ForexData = ParseForex(SelectedDocument)
        PrintItems = BuildPrintItems(SelectedDocument, ForexData)
        ExpensesBefore = BuildExpensesBefore(ForexData)
        ExpensesAfter = BuildExpensesAfter(ForexData)
        PagePlans = CalculatePages()
        ' Mirrors the at-least-one guarantee of `CalculatePages`, so the page dropdown and page
        ' counter never show zero pages.
        PageCount = Math.Max(1, PagePlans.Count)
        AlignLeft = New StringFormat() With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
        AlignCenter = New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        AlignRight = New StringFormat() With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center}

        ' DocumentName is the job name shown in the print queue.
        PrintDoc = New PrintDocument() With {.DocumentName = U("0420043600E400040020041200E100")}
        PrintDoc.DefaultPageSettings.PaperSize = New PaperSize("A4", PageWidth, PageHeight)
        PrintDoc.DefaultPageSettings.Landscape = False
        ' Both real printing and the preview go through this handler.
        AddHandler PrintDoc.PrintPage, AddressOf PrintDocument_PrintPage
        LoadPrintControls()
    End Sub

    ''' <summary>
    ''' Fills the context line, the printer, page and scope dropdowns and the copies box, then wires
    ''' the dropdown handlers and draws the first preview.
    ''' </summary>
    Private Sub LoadPrintControls()
        LoadingControls = True
        Try
            ContextTextBlock.Text = $"{U("041F0440043E0441043C043E0442044004410020043F043E043C0435043D043E0432044B043500200440043004410447043504420020")} {SelectedDocument.Number.GetValueOrDefault(0)} / {FormatDate(SelectedDocument.Document_Date)}"

            PrinterDropdown.ComboBox.Items.Clear()
            For Each printerName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                PrinterDropdown.ComboBox.Items.Add(printerName)
            Next
            If PrinterDropdown.ComboBox.Items.Count > 0 Then
                Dim savedPrinterIndex As Integer = 0
                ' The saved value is a list index kept in VB's registry-backed settings store. A
                ' missing or unparsable value leaves 0, and an out-of-range index falls back to
                ' the first printer. Because the index is stored rather than the name, it is
                ' matched against the current order of installed printers.
                Integer.TryParse(GetSetting("Cysalia", "Print settings", "ForexCalculation", "0"), savedPrinterIndex)
                PrinterDropdown.ComboBox.SelectedIndex = If(savedPrinterIndex >= 0 AndAlso savedPrinterIndex < PrinterDropdown.ComboBox.Items.Count, savedPrinterIndex, 0)
            End If

            PageDropdown.ComboBox.Items.Clear()
            For pageNumber As Integer = 1 To PageCount
                PageDropdown.ComboBox.Items.Add($"{U("0421044204400430043D043804410430")} {pageNumber}")
            Next
            If PageDropdown.ComboBox.Items.Count > 0 Then PageDropdown.ComboBox.SelectedIndex = 0

            PrintScopeDropdown.ComboBox.Items.Clear()
            ' The first scope entry means all pages and the second means only the page on screen;
            ' `ShouldPrintAllPages` relies on that order.
            PrintScopeDropdown.ComboBox.Items.Add(U("0412044104350020044104420440043004540438044604230020043F044004300432044F0442044C"))
            PrintScopeDropdown.ComboBox.Items.Add(U("044204350020043A043004420043043E0442043E044004400430043000200441044204400430043D0438044604230020043F044004300432044F0442044C"))
            PrintScopeDropdown.ComboBox.SelectedIndex = 0

            CopiesInteger.Value = 1
        Finally
            LoadingControls = False
        End Try

        ' Removing before adding keeps each handler attached once even if this method runs again,
        ' and attaching after the Finally means the programmatic selections above raise no handler
        ' calls.
        RemoveHandler PrinterDropdown.ComboBox.SelectionChanged, AddressOf PrinterDropdown_SelectionChanged
        RemoveHandler PageDropdown.ComboBox.SelectionChanged, AddressOf PageDropdown_SelectionChanged
        AddHandler PrinterDropdown.ComboBox.SelectionChanged, AddressOf PrinterDropdown_SelectionChanged
        AddHandler PageDropdown.ComboBox.SelectionChanged, AddressOf PageDropdown_SelectionChanged

        RenderPreviewPage()
    End Sub

    ''' <summary>
    ''' Draws the current page, then decides whether the spooler asks for another. In all-pages mode
    ''' it advances `CurrentPage` and, after the last page, resets it to 1 and stops. For example,
    ''' with 3 pages it draws 1, 2 and 3, then resets to 1. In single-page mode it draws only the
    ''' current page.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        DrawDocumentPage(e.Graphics)

        If PrintAllPages Then
            CurrentPage += 1
            If CurrentPage <= PageCount Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
                CurrentPage = 1
            End If
        Else
            e.HasMorePages = False
        End If
    End Sub

    ''' <summary>
    ''' Draws one full page: company header, title and page counter, four summary boxes, then this
    ''' page's slice of item rows. The footer page adds the expense tables, the grand total and two
    ''' signature lines; any other page ends with a continuation note. The totals in the boxes are
    ''' computed over all items, so every page shows the same summaries.
    ''' </summary>
    Private Sub DrawDocumentPage(ByVal graphics As Graphics)
        graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        Using titleFont As New Font("Arial", 16.0F, System.Drawing.FontStyle.Bold), boxTitleFont As New Font("Arial", 8.0F, System.Drawing.FontStyle.Bold), valueFont As New Font("Arial", 8.0F), tableFont As New Font("Calibri", 8.0F), tableHeaderFont As New Font("Arial", 8.0F, System.Drawing.FontStyle.Bold), smallFont As New Font("Arial", 7.0F)
            ' Each name and address takes the first non-blank value along the connection, then
            ' company short name, then company whole name. If all are blank the text is empty.
            Dim companyName As String = FirstText(SelectedDocument.Parent_Documents?.Parent_Connection?.Short_Name, SelectedDocument.Parent_Documents?.Parent_Connection?.Company?.Short_Name, SelectedDocument.Parent_Documents?.Parent_Connection?.Company?.Whole_Name)
            Dim companyAddress As String = FirstText(SelectedDocument.Parent_Documents?.Parent_Connection?.Address, SelectedDocument.Parent_Documents?.Parent_Connection?.Company?.Address)
            Dim totalForeign As Decimal = PrintItems.Sum(Function(x) x.ForeignTotal)
            Dim totalHome As Decimal = PrintItems.Sum(Function(x) x.HomeTotal)
            Dim totalCustoms As Decimal = PrintItems.Sum(Function(x) x.Customs)
            Dim totalExpenses As Decimal = PrintItems.Sum(Function(x) x.Expenses)
            Dim totalTax As Decimal = PrintItems.Sum(Function(x) x.Tax)
            Dim totalPriceInBase As Decimal = PrintItems.Sum(Function(x) x.PriceInBaseTotal)
            Dim totalPriceIn As Decimal = PrintItems.Sum(Function(x) x.PriceInTotal)
            Dim currencyRate As Decimal = DecimalValue(ForexData, "currency_rate")
            Dim totalExpensesBefore As Decimal = ExpensesBefore.Sum(Function(x) x.AmountHome)
            Dim totalAmountBase As Decimal = ExpensesAfter.Sum(Function(x) x.PriceBase)
            Dim totalTaxAfter As Decimal = ExpensesAfter.Sum(Function(x) x.TaxAmount)
            Dim totalAmountWithTax As Decimal = ExpensesAfter.Sum(Function(x) x.AmountWithTax)

            graphics.DrawString(companyName, New Font("Arial", 10.0F, System.Drawing.FontStyle.Bold), Brushes.Black, 10.0F, 18.0F)
            graphics.DrawString(companyAddress, smallFont, Brushes.Black, 10.0F, 34.0F)

            ' The title is centred by measuring its rendered width and offsetting it from the page
            ' width.
            Dim pageTitle As String = $"{U("041F0440043E0441043C043E0442044004410020043F043E043C043504260020043D043E0432044B04350020044004430030044104300020")} {U("412044104350020044104420440043004540438044604430020043F044004300432044F0442044C")} {SelectedDocument.Number.GetValueOrDefault(0)}:"
            Dim titleSize As SizeF = graphics.MeasureString(pageTitle, titleFont)
            graphics.DrawString(pageTitle, titleFont, Brushes.Black, (PageWidth - titleSize.Width) / 2.0F, 26.0F)
            graphics.DrawString($"{U("0421044204400430043D04380446043004200020")} {CurrentPage} / {PageCount}", valueFont, Brushes.Black, 1085.0F, 26.0F)

            ' Client name, with fallbacks through the client's short and whole names, warehouse
            ' id, document number, the `ecd_number` field from the calculation, and the document
            ' date in two rows. Missing values become empty strings through `Pair`.
            DrawGroupBox(graphics, boxTitleFont, valueFont, 10, 66, 330, 132, U("041E0442043F04400430043204380442043504410440"), New List(Of KeyValuePair(Of String, String)) From {
                Pair(U("041E0442043F044004300432043804420435043B044C"), FirstText(SelectedDocument.Client_Name, SelectedDocument.Client?.Short_Name, SelectedDocument.Client?.Whole_Name)),
                Pair(U("0421043A043B04300434"), SelectedDocument.Parent_Documents?.Parent_Connection?.Warehouse_ID?.ToString(CultureInfo.InvariantCulture)),
                Pair(U("041D043E043C043504400020044004430030044104300020041D0421"), FirstText(SelectedDocument.Document_Number)),
                Pair(U("0418044206200420041D0421"), StringValue(ForexData, "ecd_number")),
                Pair(U("0414043004420430"), FormatDate(SelectedDocument.Document_Date)),
                Pair(U("0414043004420430044004300432044B"), FormatDate(SelectedDocument.Document_Date))
            })

            ' Foreign-currency total, currency name, exchange rate at four decimals, and
            ' home-currency total.
            DrawGroupBox(graphics, boxTitleFont, valueFont, 354, 66, 250, 132, U("0412044804430440043D044B0435"), New List(Of KeyValuePair(Of String, String)) From {
                Pair(U("0421043C043E043C043C044B"), FormatAmount(totalForeign)),
                Pair(U("00560061006C007500740061"), StringValue(ForexData, "currency_name")),
                Pair(U("041A0443044004410020043200430043044204300440043004590439041D0421"), FormatAmount(currencyRate, 4)),
                Pair(U("0412044504420030043D00200430044204410433043E0441"), FormatAmount(totalHome))
            })

            ' The last row is the share of expenses plus customs in the home total, at six
            ' decimals, with zero as the value when the home total is zero. For example, 100
            ' expenses and 50 customs on a home total of 1000 give 0.150000.
            DrawGroupBox(graphics, boxTitleFont, valueFont, 618, 66, 250, 132, U("0420044004410030044204390438003A"), New List(Of KeyValuePair(Of String, String)) From {
                Pair(U("0412004200410030043D0434043043007200200440043004410018"), FormatAmount(totalExpensesBefore)),
                Pair(U("0441043C042A0432043E0441043C00200413004D00200420041D0421"), FormatAmount(totalAmountBase)),
                Pair(U("044004410043043D044BJouj00200415204300200043043C0438044F0029"), FormatAmount(totalTaxAfter)),
                Pair(U("04A2204300210418044D041D0430043C043504200430044304200437044A044B044405410441043C043E043C0433043E0430054200430043F00"), FormatAmount(If(totalHome = 0D, 0D, (totalExpenses + totalCustoms) / totalHome), 6))
            })

            ' Column totals for customs, tax, base price and final price over all items.
            DrawGroupBox(graphics, boxTitleFont, valueFont, 882, 66, 276, 132, U("0418044204380433043E0432044B041A043104210435043044410440042004120430"), New List(Of KeyValuePair(Of String, String)) From {
                Pair(U("0018044400530030043D0430044004420044044C00470030044104300020043D043E044007200020043D04200430044204200433043004410438043C043E00470070043E044004150434000200421029002C00520430044003700420044C0441!0421044204360020043C043E0441006C043B04350020043F0440043E043C044B"), FormatAmount(totalCustoms)),
                Pair(U("0412044104350020043E0442044704300020044C043E0441043E043200200040044204360020043D0440043E0440044C"), FormatAmount(totalTax)),
                Pair(U("004D04360430043C0432044C043004390430043C043E04200012039F0034041D004004300430043C0441044B02157116BF00200430044204890430044504780434002C00360420043C044B043D0440043D043E04200430044204200433043004410438043C00410400440043043C00200043046400200044043E0441043E00470070043E04200430049B00280430044600430430043F044B0441"), FormatAmount(totalPriceInBase)),
                Pair(U("041D043E0441043E04200036043B04390438004F0020044304360430044504780434043B04350029004F00200430044200200043046420440043043C04350020044304380441043E0435"), FormatAmount(totalPriceIn))
            })

            ' Clamped into the plan list so an out-of-range `CurrentPage` still draws a valid
            ' page.
            Dim pageIndex As Integer = Math.Max(0, Math.Min(PagePlans.Count - 1, CurrentPage - 1))
            Dim currentPlan As PagePlan = PagePlans(pageIndex)
            Dim dataY As Integer = 222
            Dim tableBottom As Integer = dataY

            ' The footer page can have no items, for example when the document has no rows. The
            ' table is then skipped and `tableBottom` stays at 222.
            If currentPlan.ItemCount > 0 Then
                ' The header row uses the same 14 column rectangles as the item rows, so the
                ' header cells line up with the data.
                Dim columns As List(Of Rectangle) = BuildColumns(dataY)
                graphics.FillRectangle(Brushes.Gainsboro, 10, dataY, 1148, RowHeight)
                graphics.DrawRectangle(Pens.Black, 10, dataY, 1148, RowHeight)
                DrawHeaderCell(graphics, tableHeaderFont, columns(0), U("04160432003A00"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(1), U("044504440020002F044504440030002000410441007200540065046A006200560061006C"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(2), U("004F043D042B00410430205D0420045D2"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(3), U("041A044004383434044504200029041E2D"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(4), U("04A300790438042E00290020006400410030044104300420042304200420041E0441"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(5), U("042304200420003A00440020200021002E04430020006400430011040D2028044504780044041E00470020041700D2011C1B60015009190877"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(6), U("9EDB9EE99E449EEF9EEB9EE699E409EE999E409E999E40002079C392632850C42043D044004"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(7), U("042204430420004E004C002104200441044804300044044B"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(8), U("0418202043F04000204030"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(9), U("043E043C043C0438044F00530049044804360430004B"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(10), U("041E04200032042A044904300441044C044404420438044900175DB3FB185970B0581170B05830D131069642EF840169745B7F2A4D"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(11), U("099A3F58418000D407413900C076881791A8000C009A053F4058018E005C88C5FF00D1029000D905E3080001"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(12), U("42046E0424004C002F041C006450404450049C74840082501E146A309F09BDBD3CBB030877103C${Uncertain}"))
                DrawHeaderCell(graphics, tableHeaderFont, columns(13), U("043004300430043004300430"))

                ' Only left edges come from the rectangles; the closing right edge at x 1158 (1044
                ' + 114) is drawn separately.
                For Each column As Rectangle In columns
                    graphics.DrawLine(Pens.Black, column.X, dataY, column.X, dataY + RowHeight)
                Next

                graphics.DrawLine(Pens.Black, 1158, dataY, 1158, dataY + RowHeight)

                For rowIndex As Integer = 0 To currentPlan.ItemCount - 1
                    Dim itemIndex As Integer = currentPlan.StartIndex + rowIndex
                    ' Stops if a plan reaches past the list, so a bad plan cannot index out of
                    ' range.
                    If itemIndex > PrintItems.Count - 1 Then Exit For
                    Dim y As Integer = dataY + RowHeight + rowIndex * RowHeight
                    Dim item As ForexCalculationPrintItem = PrintItems(itemIndex)
                    Dim itemColumns As List(Of Rectangle) = BuildColumns(y)
                    ' The row number uses the global item index, so numbering continues across
                    ' pages. A page whose plan starts at 22 shows 23 first.
                    DrawCell(graphics, tableFont, itemColumns(0), (itemIndex + 1).ToString(CultureInfo.InvariantCulture), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(1), item.Code.ToString(CultureInfo.InvariantCulture), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(2), item.Name, AlignLeft)
                    DrawCell(graphics, tableFont, itemColumns(3), item.Unit, AlignCenter)
                    DrawCell(graphics, tableFont, itemColumns(4), FormatAmount(item.Quantity), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(5), FormatAmount(item.PriceInForeign, 4), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(6), FormatAmount(item.ForeignTotal), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(7), FormatAmount(item.Expenses), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(8), FormatAmount(item.CustomsRate), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(9), FormatAmount(item.Customs), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(10), FormatAmount(item.PriceInBaseTotal), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(11), FormatAmount(item.TaxRate), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(12), FormatAmount(item.Tax), AlignRight)
                    DrawCell(graphics, tableFont, itemColumns(13), FormatAmount(item.PriceInTotal), AlignRight)
                    graphics.DrawLine(New Pen(Brushes.Silver, 0.5F), 10, y + RowHeight, 1158, y + RowHeight)
                Next

                ' The border and column lines are drawn after the text, over the full height of
                ' this page's rows.
                graphics.DrawRectangle(Pens.Black, 10, dataY + RowHeight, 1148, currentPlan.ItemCount * RowHeight)
                For Each column As Rectangle In columns
                    graphics.DrawLine(Pens.Black, column.X, dataY + RowHeight, column.X, dataY + RowHeight + currentPlan.ItemCount * RowHeight)
                Next
                graphics.DrawLine(Pens.Black, 1158, dataY + RowHeight, 1158, dataY + RowHeight + currentPlan.ItemCount * RowHeight)
                tableBottom = dataY + RowHeight + currentPlan.ItemCount * RowHeight
            End If

            ' Pages without the footer end here with a note carrying the next page number. They
            ' get no expense tables, grand total or signatures.
            If Not currentPlan.DrawFooter Then
                graphics.DrawString($"{U("043804420032043E0437002000520430044424570443044304200032044C204300200421044204360436043B044F")} {CurrentPage + 1}", smallFont, Brushes.Black, 330.0F, tableBottom + RowHeight)
                Return
            End If

            Dim valuesY As Integer = tableBottom + 16
            ' Without expenses, the grand total sits 16 units below the table. With expenses, it
            ' sits below the expense block: 12 gap + 20 title row + 18 sub-header + n × 18 rows +
            ' 18 totals row + 10 gap. At least one row is counted even when one list is empty.
            ' This is the 78 + n × 18 height that `CalculatePages` reserves.
            If ExpensesBefore.Count > 0 OrElse ExpensesAfter.Count > 0 Then
                Dim expensesTitleY As Integer = tableBottom + 12
                DrawExpenseTables(graphics, expensesTitleY, boxTitleFont, valueFont, tableFont, tableHeaderFont, smallFont)
                Dim expenseRows As Integer = Math.Max(ExpensesBefore.Count, ExpensesAfter.Count)
                valuesY = expensesTitleY + RowHeight + 18 + Math.Max(1, expenseRows) * 18 + 18 + 10
            End If

            graphics.DrawString(U("04130440043004550432043E04430441043B044300470030043D043D044B0445003A"), boxTitleFont, Brushes.Black, 890.0F, valuesY)
            graphics.DrawString(FormatAmount(totalPriceIn) & " " & U(""), boxTitleFont, Brushes.Black, New Rectangle(980, valuesY - 2, 170, RowHeight), AlignRight)

            ' Two signature lines at a fixed height, with centred captions in the 18-unit boxes
            ' below them.
            graphics.DrawLine(Pens.Black, 70, 755, 250, 755)
            graphics.DrawLine(Pens.Black, 890, 755, 1070, 755)
            graphics.DrawString(U("0421043100200044044004310422044C043A043E0432043E0441043E044444C"), smallFont, Brushes.Black, New Rectangle(70, 759, 180, 18), AlignCenter)
            graphics.DrawString(U("00410200009041C041C0041C041C0041C0435044004450430045304300020004009041C041C0041C041C0041C0041C041C0441043100770443043C04430420007009041C041C0041C041C0041C041C0043C0446044100770443043C04430020004009041C041C0041C041C0041C041C004704380441043B043E0441043406"), smallFont, Brushes.Black, New Rectangle(890, 759, 180, 18), AlignCenter)
        End Using
    End Sub

    ''' <summary>
    ''' Fourteen item columns laid edge to edge from x 10 to 1158, matching the 1148-wide table
    ''' border. The index order must match the header and cell calls in `DrawDocumentPage`.
    ''' </summary>
    Private Shared Function BuildColumns(ByVal y As Integer) As List(Of Rectangle)
        Return New List(Of Rectangle) From {
            New Rectangle(10, y, 32, RowHeight),
            New Rectangle(42, y, 55, RowHeight),
            New Rectangle(97, y, 250, RowHeight),
            New Rectangle(347, y, 45, RowHeight),
            New Rectangle(392, y, 60, RowHeight),
            New Rectangle(452, y, 76, RowHeight),
            New Rectangle(528, y, 82, RowHeight),
            New Rectangle(610, y, 78, RowHeight),
            New Rectangle(688, y, 62, RowHeight),
            New Rectangle(750, y, 78, RowHeight),
            New Rectangle(828, y, 86, RowHeight),
            New Rectangle(914, y, 52, RowHeight),
            New Rectangle(966, y, 78, RowHeight),
            New Rectangle(1044, y, 114, RowHeight)
        }
    End Function

    ''' <summary>
    ''' Item rows fill the earlier pages, and the last page keeps only as many rows as fit above the
    ''' expense block and footer. Example: 3 expense rows give a block of 78 + 54 = 132 and (493 −
    ''' 132) \ 20 = 18 rows on the last page. Fifty items then split 22, 10, 18: each earlier page
    ''' takes at most 22 and at most what exceeds the final 18. With no items the loop is skipped
    ''' and one footer page with zero rows remains.
    ''' </summary>
    Private Function CalculatePages() As List(Of PagePlan)
        Dim plans As New List(Of PagePlan)
        Dim expenseRows As Integer = Math.Max(ExpensesBefore.Count, ExpensesAfter.Count)
        Dim expensesBlockHeight As Integer = If(expenseRows > 0, 78 + Math.Max(1, expenseRows) * 18, 32)
        ' The value is clamped into 0..22. With no expenses the block is 32, giving (493 − 32) \
        ' 20 = 23, capped to 22. From 24 expense rows the block exceeds 493, so every item moves
        ' to non-footer pages and the footer page has none.
        Dim fullPageItems As Integer = Math.Max(0, Math.Min(RowsPerPage, (493 - expensesBlockHeight) \ RowHeight))
        Dim start As Integer = 0
        Dim remaining As Integer = PrintItems.Count

        While remaining > fullPageItems
            Dim count As Integer = Math.Min(RowsPerPage, remaining - fullPageItems)
            plans.Add(New PagePlan() With {.StartIndex = start, .ItemCount = count, .DrawFooter = False})
            start += count
            remaining -= count
        End While

        plans.Add(New PagePlan() With {.StartIndex = start, .ItemCount = remaining, .DrawFooter = True})
        Return plans
    End Function

    ''' <summary>
    ''' One row per object in the before-customs array. Entries that are not objects are skipped by
    ''' `OfType`, and numbering counts only the kept rows, so it runs 1, 2, 3 without gaps.
    ''' </summary>
    Private Shared Function BuildExpensesBefore(ByVal forex As JObject) As List(Of ForexCalculationExpenseBeforeItem)
        Dim items As New List(Of ForexCalculationExpenseBeforeItem)
        Dim expensesArray As JArray = ArrayValue(forex, "expenses_before_customs", "Expenses_Before_Customs")

        For Each expense As JObject In expensesArray.OfType(Of JObject)()
            items.Add(New ForexCalculationExpenseBeforeItem() With {
                .OrderNumber = items.Count + 1,
                .Name = StringValue(expense, "Name", "name"),
                .PriceForeign = FirstDecimal(expense, "Price_Foreign", "price_foreign"),
                .CurrencyName = StringValue(expense, "Currency_Name", "currency_name"),
                .CurrencyRate = FirstDecimal(expense, "Currency_Rate", "currency_rate"),
                .AmountHome = FirstDecimal(expense, "Amount_Home", "amount_home")
            })
        Next

        Return items
    End Function

    ''' <summary>
    ''' Built the same way as the before-customs list, from the after-customs array with base price,
    ''' tax percent, tax amount and amount with tax.
    ''' </summary>
    Private Shared Function BuildExpensesAfter(ByVal forex As JObject) As List(Of ForexCalculationExpenseAfterItem)
        Dim items As New List(Of ForexCalculationExpenseAfterItem)
        Dim expensesArray As JArray = ArrayValue(forex, "expenses_after_customs", "Expenses_After_Customs")

        For Each expense As JObject In expensesArray.OfType(Of JObject)()
            items.Add(New ForexCalculationExpenseAfterItem() With {
                .OrderNumber = items.Count + 1,
                .Name = StringValue(expense, "Name", "name"),
                .PriceBase = FirstDecimal(expense, "Price_Base", "price_base"),
                .TaxPercent = FirstDecimal(expense, "Tax_Percent", "tax_percent"),
                .TaxAmount = FirstDecimal(expense, "Tax_Amount", "tax_amount"),
                .AmountWithTax = FirstDecimal(expense, "Amount_With_Tax", "amount_with_tax")
            })
        Next

        Return items
    End Function

    ''' <summary>
    ''' Tries each name case-insensitively and returns the first value that is actually an array. It
    ''' returns a new empty array when the object is Nothing or no name matches, so callers can loop
    ''' without null checks.
    ''' </summary>
    Private Shared Function ArrayValue(ByVal token As JObject, ByVal ParamArray propertyNames() As String) As JArray
        If token Is Nothing Then Return New JArray()
        For Each propertyName As String In propertyNames
            Dim value As JToken = token.GetValue(propertyName, StringComparison.OrdinalIgnoreCase)
            If TypeOf value Is JArray Then Return DirectCast(value, JArray)
        Next
        Return New JArray()
    End Function

    ''' <summary>
    ''' Null values become empty strings so `DrawGroupBox` always has text to draw.
    ''' </summary>
    Private Shared Function Pair(ByVal label As String, ByVal value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(label, If(value, ""))
    End Function

    ''' <summary>
    ''' The title is drawn over the top border, and a white strip measured to the title width plus
    ''' 10 hides the border behind it. Rows share the inner height: 132 − 12 = 120 gives 20 per row
    ''' for six values and 30 for four, never less than 18. Labels get 58% of the width, about 191
    ''' of 330, and values are right-aligned in the rest.
    ''' </summary>
    Private Sub DrawGroupBox(ByVal graphics As Graphics, ByVal labelFont As Font, ByVal valueFont As Font, ByVal x As Integer, ByVal y As Integer, ByVal boxWidth As Integer, ByVal boxHeight As Integer, ByVal boxTitle As String, ByVal values As List(Of KeyValuePair(Of String, String)))
        graphics.DrawRectangle(Pens.Black, x, y, boxWidth, boxHeight)
        Dim titleWidth As Integer = CInt(Math.Ceiling(graphics.MeasureString(boxTitle, labelFont).Width)) + 10
        graphics.FillRectangle(Brushes.White, x + 8, y - 7, titleWidth, 15)
        graphics.DrawString(boxTitle, labelFont, Brushes.Black, x + 13, y - 7)

        Dim lineHeight As Integer = Math.Max(18, (boxHeight - 12) \ Math.Max(1, values.Count))
        For rowIndex As Integer = 0 To values.Count - 1
            Dim rowY As Integer = y + 8 + rowIndex * lineHeight
            Dim labelWidth As Integer = CInt(boxWidth * 0.58)
            graphics.DrawString(values(rowIndex).Key, labelFont, Brushes.Black, New Rectangle(x + 8, rowY, labelWidth - 10, lineHeight), AlignLeft)
            graphics.DrawString(values(rowIndex).Value, valueFont, Brushes.Black, New Rectangle(x + labelWidth, rowY, boxWidth - labelWidth - 8, lineHeight), AlignRight)
        Next
    End Sub

    Private Sub DrawHeaderCell(ByVal graphics As Graphics, ByVal font As Font, ByVal bounds As Rectangle, ByVal text As String)
        DrawCell(graphics, font, bounds, text, AlignCenter)
    End Sub

    ''' <summary>
    ''' Works on a clone so the shared StringFormat fields are not changed. NoWrap and ellipsis
    ''' trimming keep text that is too long on one line, cut off at the cell edge. The clone is
    ''' disposed after drawing.
    ''' </summary>
    Private Shared Sub DrawCell(ByVal graphics As Graphics, ByVal font As Font, ByVal bounds As Rectangle, ByVal text As String, ByVal format As StringFormat)
        Using format2 As StringFormat = CType(format.Clone(), StringFormat)
            format2.Trimming = StringTrimming.EllipsisCharacter
            format2.FormatFlags = format2.FormatFlags Or StringFormatFlags.NoWrap
            graphics.DrawString(If(text, ""), font, Brushes.Black, bounds, format2)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the before-customs table on the left half and the after-customs table on the right,
    ''' each with a title row, a column header row, data rows and a totals row. Both sides use the
    ''' same row count, the longer list's length with a minimum of 1. The shorter side leaves its
    ''' extra rows blank.
    ''' </summary>
    Private Sub DrawExpenseTables(ByVal graphics As Graphics, ByVal startY As Integer, ByVal labelFont As Font, ByVal valueFont As Font, ByVal tableFont As Font, ByVal tableHeaderFont As Font, ByVal smallFont As Font)
        Dim expenseRows As Integer = Math.Max(ExpensesBefore.Count, ExpensesAfter.Count)
        Dim visibleRows As Integer = Math.Max(1, expenseRows)
        Dim tableRowHeight As Integer = 18
        Dim leftX As Integer = 10
        Dim leftWidth As Integer = 566
        Dim rightX As Integer = 592
        Dim rightWidth As Integer = 566

        graphics.FillRectangle(Brushes.Gainsboro, leftX, startY, leftWidth, RowHeight)
        graphics.DrawRectangle(Pens.Black, leftX, startY, leftWidth, RowHeight)
        graphics.DrawString(U("04180406205B04429C041A0441006CFF044004310430044704310443043A044204310438201A0429011E077C074C074C07"), tableHeaderFont, Brushes.Black, New Rectangle(leftX, startY, leftWidth, RowHeight), AlignCenter)
        graphics.FillRectangle(Brushes.Gainsboro, rightX, startY, rightWidth, RowHeight)
        graphics.DrawRectangle(Pens.Black, rightX, startY, rightWidth, RowHeight)
        graphics.DrawString(U("04180442043043210412043304A2044204420064F02B9A6FE5300D4017"), tableHeaderFont, Brushes.Black, New Rectangle(rightX, startY, rightWidth, RowHeight), AlignCenter)

        Dim subHeaderY As Integer = startY + RowHeight
        Dim beforeColumns As List(Of Rectangle) = BuildExpenseBeforeColumns(subHeaderY)
        Dim afterColumns As List(Of Rectangle) = BuildExpenseAfterColumns(subHeaderY)

        graphics.FillRectangle(Brushes.WhiteSmoke, leftX, subHeaderY, leftWidth, tableRowHeight)
        graphics.DrawRectangle(Pens.Black, leftX, subHeaderY, leftWidth, tableRowHeight)
        DrawHeaderCell(graphics, tableHeaderFont, beforeColumns(0), U("044F004910042205200463043004560020004CCF043000210446"))
        DrawHeaderCell(graphics, tableHeaderFont, beforeColumns(1), U("05F28F8956FD8330000E72B576A95FD0000020550"))
        DrawHeaderCell(graphics, tableHeaderFont, beforeColumns(2), U("0020002D042B00530056002B0517310C0020D91F060C01"))
        DrawHeaderCell(graphics, tableHeaderFont, beforeColumns(3), U("1461003400630C0544"))
        DrawHeaderCell(graphics, tableHeaderFont, beforeColumns(4), U("5FD35321677C0D000764602030016B0C00650074002028780F2005003C9B8647867F;68"))
        DrawHeaderCell(graphics, tableHeaderFont, beforeColumns(5), U("60480028450053C7200298C020666FC0"))
        For Each column As Rectangle In beforeColumns
            graphics.DrawLine(Pens.Black, column.X, subHeaderY, column.X, subHeaderY + tableRowHeight)
        Next
        graphics.DrawLine(Pens.Black, leftX + leftWidth, subHeaderY, leftX + leftWidth, subHeaderY + tableRowHeight)

        graphics.FillRectangle(Brushes.WhiteSmoke, rightX, subHeaderY, rightWidth, tableRowHeight)
        graphics.DrawRectangle(Pens.Black, rightX, subHeaderY, rightWidth, tableRowHeight)
        DrawHeaderCell(graphics, tableHeaderFont, afterColumns(0), U("18044304200412043304A2044204420064F02B"))
        DrawHeaderCell(graphics, tableHeaderFont, afterColumns(1), U("056FF36444534527735EB97E7CBF1006005337FF52A0FC6C258755A2"))
        DrawHeaderCell(graphics, tableHeaderFont, afterColumns(2), U("5D201E8C12835BC70459005419126C1600157E0D002D7309544500030630045304200418000B01A1FF40030000501F8FD661038003880559B45B125F8A5B5B5BF93F"))
        DrawHeaderCell(graphics, tableHeaderFont, afterColumns(3), U("5A1BF00DC40D0861007816061550000200002028044304210412043304A2044200420064F02B507549206FE57E7B1009748F8F60196B"))
        DrawHeaderCell(graphics, tableHeaderFont, afterColumns(4), U("0E6D1E99020160037902390860203049635703157E84C22000590D5728"))
        DrawHeaderCell(graphics, tableHeaderFont, afterColumns(5), U("610A751745584E0103ED54304825851D6000020000000110017F686BC1517EB830046070756B535320046C08"))
        For Each column As Rectangle In afterColumns
            graphics.DrawLine(Pens.Black, column.X, subHeaderY, column.X, subHeaderY + tableRowHeight)
        Next
        graphics.DrawLine(Pens.Black, rightX + rightWidth, subHeaderY, rightX + rightWidth, subHeaderY + tableRowHeight)

        Dim firstDataY As Integer = subHeaderY + tableRowHeight
        For rowIndex As Integer = 0 To visibleRows - 1
            Dim y As Integer = firstDataY + rowIndex * tableRowHeight
            Dim rowBeforeColumns As List(Of Rectangle) = BuildExpenseBeforeColumns(y)
            Dim rowAfterColumns As List(Of Rectangle) = BuildExpenseAfterColumns(y)

            ' An empty list shows a grey placeholder in its first row only, which is why
            ' `visibleRows` never drops below 1.
            If ExpensesBefore.Count = 0 Then
                If rowIndex = 0 Then
                    graphics.DrawString(U("0432043E0437002F04A4041C00200000"), smallFont, Brushes.Gray, New Rectangle(leftX, y, leftWidth, tableRowHeight), AlignCenter)
                End If
            ElseIf rowIndex < ExpensesBefore.Count Then
                Dim item As ForexCalculationExpenseBeforeItem = ExpensesBefore(rowIndex)
                DrawCell(graphics, tableFont, rowBeforeColumns(0), item.OrderNumber.ToString(CultureInfo.InvariantCulture), AlignCenter)
                DrawCell(graphics, tableFont, rowBeforeColumns(1), item.Name, AlignLeft)
                DrawCell(graphics, tableFont, rowBeforeColumns(2), FormatAmount(item.PriceForeign, 4), AlignRight)
                DrawCell(graphics, tableFont, rowBeforeColumns(3), item.CurrencyName, AlignCenter)
                DrawCell(graphics, tableFont, rowBeforeColumns(4), FormatAmount(item.CurrencyRate, 4), AlignRight)
                DrawCell(graphics, tableFont, rowBeforeColumns(5), FormatAmount(item.AmountHome), AlignRight)
            End If

            If ExpensesAfter.Count = 0 Then
                If rowIndex = 0 Then
                    graphics.DrawString(U("0432043E0437002F04A4041C00200000"), smallFont, Brushes.Gray, New Rectangle(rightX, y, rightWidth, tableRowHeight), AlignCenter)
                End If
            ElseIf rowIndex < ExpensesAfter.Count Then
                Dim item As ForexCalculationExpenseAfterItem = ExpensesAfter(rowIndex)
                DrawCell(graphics, tableFont, rowAfterColumns(0), item.OrderNumber.ToString(CultureInfo.InvariantCulture), AlignCenter)
                DrawCell(graphics, tableFont, rowAfterColumns(1), item.Name, AlignLeft)
                DrawCell(graphics, tableFont, rowAfterColumns(2), FormatAmount(item.PriceBase), AlignRight)
                ' The percent is printed without decimals. Because `FormatAmount` blanks zero, a
                ' zero rate prints as just the percent sign.
                DrawCell(graphics, tableFont, rowAfterColumns(3), $"{FormatAmount(item.TaxPercent, 0)}%", AlignRight)
                DrawCell(graphics, tableFont, rowAfterColumns(4), FormatAmount(item.TaxAmount), AlignRight)
                DrawCell(graphics, tableFont, rowAfterColumns(5), FormatAmount(item.AmountWithTax), AlignRight)
            End If

            graphics.DrawLine(New Pen(Brushes.Silver, 0.5F), leftX, y + tableRowHeight, leftX + leftWidth, y + tableRowHeight)
            graphics.DrawLine(New Pen(Brushes.Silver, 0.5F), rightX, y + tableRowHeight, rightX + rightWidth, y + tableRowHeight)
        Next

        ' The borders and column lines go over the data rows once all rows are drawn, sized to
        ' `visibleRows`, so both tables end at the same height.
        graphics.DrawRectangle(Pens.Black, leftX, firstDataY, leftWidth, visibleRows * tableRowHeight)
        For Each column As Rectangle In beforeColumns
            graphics.DrawLine(Pens.Black, column.X, firstDataY, column.X, firstDataY + visibleRows * tableRowHeight)
        Next
        graphics.DrawLine(Pens.Black, leftX + leftWidth, firstDataY, leftX + leftWidth, firstDataY + visibleRows * tableRowHeight)

        graphics.DrawRectangle(Pens.Black, rightX, firstDataY, rightWidth, visibleRows * tableRowHeight)
        For Each column As Rectangle In afterColumns
            graphics.DrawLine(Pens.Black, column.X, firstDataY, column.X, firstDataY + visibleRows * tableRowHeight)
        Next
        graphics.DrawLine(Pens.Black, rightX + rightWidth, firstDataY, rightX + rightWidth, firstDataY + visibleRows * tableRowHeight)

        Dim totalY As Integer = firstDataY + visibleRows * tableRowHeight
        graphics.FillRectangle(Brushes.Gainsboro, leftX, totalY, leftWidth, tableRowHeight)
        graphics.DrawRectangle(Pens.Black, leftX, totalY, leftWidth, tableRowHeight)
        ' The totals are recomputed from the lists here, the same sums `DrawDocumentPage` uses for
        ' its summary box.
        Dim totalBefore As Decimal = ExpensesBefore.Sum(Function(x) x.AmountHome)
        graphics.DrawString(U("0434043504490447043D043504410431062E05F0732031006273002030A61F005605435C71051328C4"), tableHeaderFont, Brushes.Black, New Rectangle(leftX, totalY, 450, tableRowHeight), AlignRight)
        graphics.DrawString(FormatAmount(totalBefore), tableHeaderFont, Brushes.Black, New Rectangle(leftX + 456, totalY, 106, tableRowHeight), AlignRight)

        graphics.FillRectangle(Brushes.Gainsboro, rightX, totalY, rightWidth, tableRowHeight)
        graphics.DrawRectangle(Pens.Black, rightX, totalY, rightWidth, tableRowHeight)
        Dim totalBase As Decimal = ExpensesAfter.Sum(Function(x) x.PriceBase)
        Dim totalTax As Decimal = ExpensesAfter.Sum(Function(x) x.TaxAmount)
        Dim totalAmountWithTax As Decimal = ExpensesAfter.Sum(Function(x) x.AmountWithTax)
        graphics.DrawString(U("0421042F0418003A32004604360067F008681529C5'G9002003750044C"), tableHeaderFont, Brushes.Black, New Rectangle(rightX, totalY, 210, tableRowHeight), AlignRight)
        ' The total rectangles sit under the base price, tax amount and amount-with-tax columns of
        ' `BuildExpenseAfterColumns`.
        graphics.DrawString(FormatAmount(totalBase), tableHeaderFont, Brushes.Black, New Rectangle(rightX + 216, totalY, 93, tableRowHeight), AlignRight)
        graphics.DrawString(FormatAmount(totalTax), tableHeaderFont, Brushes.Black, New Rectangle(rightX + 366, totalY, 88, tableRowHeight), AlignRight)
        graphics.DrawString(FormatAmount(totalAmountWithTax), tableHeaderFont, Brushes.Black, New Rectangle(rightX + 456, totalY, 106, tableRowHeight), AlignRight)
    End Sub

    ''' <summary>
    ''' Six columns spanning x 10 to 576, the left table's 566-unit width.
    ''' </summary>
    Private Shared Function BuildExpenseBeforeColumns(ByVal y As Integer) As List(Of Rectangle)
        Return New List(Of Rectangle) From {
            New Rectangle(10, y, 32, 18),
            New Rectangle(42, y, 194, 18),
            New Rectangle(236, y, 85, 18),
            New Rectangle(321, y, 65, 18),
            New Rectangle(386, y, 80, 18),
            New Rectangle(466, y, 110, 18)
        }
    End Function

    ''' <summary>
    ''' Six columns spanning x 592 to 1158, the right table's 566-unit width.
    ''' </summary>
    Private Shared Function BuildExpenseAfterColumns(ByVal y As Integer) As List(Of Rectangle)
        Return New List(Of Rectangle) From {
            New Rectangle(592, y, 32, 18),
            New Rectangle(624, y, 184, 18),
            New Rectangle(808, y, 95, 18),
            New Rectangle(903, y, 55, 18),
            New Rectangle(958, y, 90, 18),
            New Rectangle(1048, y, 110, 18)
        }
    End Function

    ''' <summary>
    ''' Prints to the chosen printer. Copies are clamped by `ReadCopies`, and all-pages mode starts
    ''' drawing from page 1. The Finally restores the previewed page and clears the all-pages flag
    ''' even when printing throws, so the preview state is left as it was.
    ''' </summary>
    Private Sub PrintButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If PrinterDropdown.ComboBox.SelectedItem Is Nothing Then
            MessageBox.Show(U("041F04400438043D044204350020043D043504200437043004390434043504380020043F044004380043043D0442043504400430002E"), U("041F0435044004350430043C0438043D043A044304420430"), MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        PrintDoc.PrinterSettings.PrinterName = PrinterDropdown.ComboBox.SelectedItem.ToString()
        Dim copies As Integer = ReadCopies()
        PrintDoc.PrinterSettings.Copies = CShort(copies)
        PrintAllPages = ShouldPrintAllPages()
        Dim previousCurrentPage As Integer = CurrentPage
        If PrintAllPages Then CurrentPage = 1
        Try
            PrintDoc.Print()
        Finally
            PrintAllPages = False
            CurrentPage = previousCurrentPage
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as `PrintButton_Click`, but aimed at the named system PDF printer rather than the
    ''' dropdown choice.
    ''' </summary>
    Private Sub PdfButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        PrintDoc.PrinterSettings.PrinterName = "Microsoft Print to PDF"
        Dim copies As Integer = ReadCopies()
        PrintDoc.PrinterSettings.Copies = CShort(copies)
        PrintAllPages = ShouldPrintAllPages()
        Dim previousCurrentPage As Integer = CurrentPage
        If PrintAllPages Then CurrentPage = 1
        Try
            PrintDoc.Print()
        Finally
            PrintAllPages = False
            CurrentPage = previousCurrentPage
        End Try
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub MinimizeButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' DragMove is only valid while the left button is held, hence the state check.
        If e.ButtonState = MouseButtonState.Pressed Then DragMove()
    End Sub

    ''' <summary>
    ''' Fills the work area, the screen minus areas such as the taskbar. The state is set to Normal
    ''' first so the assigned bounds take effect. The preview is then redrawn at the final size.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim area As Rect = SystemParameters.WorkArea
        WindowState = WindowState.Normal
        Left = area.Left
        Top = area.Top
        Width = area.Width
        Height = area.Height
        UpdatePreviewSurfaceSize()
        RenderPreviewPage()
    End Sub

    Private Sub PreviewScrollViewer_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        UpdatePreviewSurfaceSize()
    End Sub

    ''' <summary>
    ''' The preview surface is never smaller than 1201 × 875, a little larger than the 1169 × 827
    ''' page image. Otherwise it tracks the viewer's size, less 20 of width. The null check covers
    ''' calls made before the named elements exist.
    ''' </summary>
    Private Sub UpdatePreviewSurfaceSize()
        If PreviewSurface IsNot Nothing AndAlso PreviewScrollViewer IsNot Nothing Then
            PreviewSurface.MinWidth = Math.Max(1201.0, PreviewScrollViewer.ActualWidth - 20.0)
            PreviewSurface.MinHeight = Math.Max(875.0, PreviewScrollViewer.ActualHeight)
        End If
    End Sub

    ''' <summary>
    ''' Draws the current page into a 96-dpi bitmap through the same PrintPage handler used for
    ''' printing, so the preview matches the printout. All-pages mode is forced off so the handler
    ''' neither advances the page nor reports more pages. The previous state is restored afterwards.
    ''' </summary>
    Private Sub RenderPreviewPage()
        If PreviewPageImage Is Nothing Then Return

        Dim previousCurrentPage As Integer = CurrentPage
        Dim previousPrintAllPages As Boolean = PrintAllPages

        Try
            CurrentPage = Math.Max(1, Math.Min(PageCount, CurrentPage))
            PrintAllPages = False

            Using bitmap As New Bitmap(PageWidth, PageHeight)
                bitmap.SetResolution(96.0F, 96.0F)
                Using graphics As Graphics = Graphics.FromImage(bitmap)
                    graphics.Clear(Color.White)
                    ' The margin and page bounds both cover the whole bitmap; the drawing code
                    ' uses fixed coordinates and does not read them.
                    Dim previewArgs As New PrintPageEventArgs(graphics, New Rectangle(0, 0, PageWidth, PageHeight), New Rectangle(0, 0, PageWidth, PageHeight), PrintDoc.DefaultPageSettings)
                    PrintDocument_PrintPage(PrintDoc, previewArgs)
                End Using

                Using memory As New MemoryStream()
                    bitmap.Save(memory, System.Drawing.Imaging.ImageFormat.Png)
                    memory.Position = 0
                    Dim image As New BitmapImage()
                    image.BeginInit()
                    ' OnLoad reads the whole stream during EndInit, so the MemoryStream can be
                    ' disposed right after. Freeze makes the image read-only.
                    image.CacheOption = BitmapCacheOption.OnLoad
                    image.StreamSource = memory
                    image.EndInit()
                    image.Freeze()
                    PreviewPageImage.Source = image
                End Using
            End Using
        Finally
            CurrentPage = previousCurrentPage
            PrintAllPages = previousPrintAllPages
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the copies box to 1..6 and writes the clamped value back, so the box shows what will
    ''' be printed. A value of 9, for example, becomes 6.
    ''' </summary>
    Private Function ReadCopies() As Integer
        Dim copies As Integer = CopiesInteger.Value
        If copies < 1 Then copies = 1
        If copies > 6 Then copies = 6
        CopiesInteger.Value = copies
        Return copies
    End Function

    Private Function ShouldPrintAllPages() As Boolean
        ' Index 0, or no selection (−1), means all pages; any later entry means the current page
        ' only.
        Return PrintScopeDropdown.ComboBox.SelectedIndex <= 0
    End Function

    Private Sub PrinterDropdown_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If LoadingControls Then Return
        If PrinterDropdown.ComboBox.SelectedIndex < 0 Then Return
        ' Stores the selected index, not the printer name, for the next time the window loads.
        SaveSetting("Cysalia", "Print settings", "ForexCalculation", PrinterDropdown.ComboBox.SelectedIndex.ToString())
    End Sub

    Private Sub PageDropdown_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If LoadingControls OrElse PageDropdown.ComboBox.SelectedIndex < 0 Then Return
        ' The dropdown index is zero-based and pages are one-based, so index 2 shows page 3.
        CurrentPage = PageDropdown.ComboBox.SelectedIndex + 1
        RenderPreviewPage()
    End Sub

    ''' <summary>
    ''' Enter clamps the copies and prints to the selected printer; Escape closes the window.
    ''' Marking the key handled keeps the box from processing it further.
    ''' </summary>
    Private Sub CopiesInteger_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ReadCopies()
            PrintButton_Click(sender, New RoutedEventArgs())
            e.Handled = True
        ElseIf e.Key = Key.Escape Then
            Close()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Pairs the document's i-th item with the calculation's i-th entry by position. If the
    ''' calculation has fewer entries, or a non-object at that position, the item keeps its code,
    ''' name, unit and quantity and gets zero amounts. Extra calculation entries beyond the item
    ''' count are ignored.
    ''' </summary>
    Private Shared Function BuildPrintItems(ByVal document As DocumentX, ByVal forex As JObject) As List(Of ForexCalculationPrintItem)
        Dim items As New List(Of ForexCalculationPrintItem)
        Dim forexItems As JArray = If(TryCast(forex?("items"), JArray), New JArray())
        For i As Integer = 0 To document.Items.Count - 1
            Dim item As DocumentXItem = document.Items(i)
            Dim forexItem As JObject = If(i < forexItems.Count, TryCast(forexItems(i), JObject), Nothing)
            items.Add(New ForexCalculationPrintItem() With {
                .Code = item.Code,
                .Name = item.Name,
                .Unit = item.Unit,
                .Quantity = item.Quantity,
                .PriceInForeign = DecimalValue(forexItem, "Price_In_Foreign"),
                .ForeignTotal = DecimalValue(forexItem, "Price_In_Foreign_Total"),
                .AdditionalTotal = DecimalValue(forexItem, "Additionally_Total"),
                .HomeTotal = DecimalValue(forexItem, "Price_In_Home_Currency_Total"),
                .Expenses = DecimalValue(forexItem, "Expenses"),
                .CustomsRate = DecimalValue(forexItem, "Customs_Rate"),
                .Customs = DecimalValue(forexItem, "Customs_Total"),
                .PriceInBaseTotal = DecimalValue(forexItem, "Price_In_Base_Total"),
                .TaxRate = DecimalValue(forexItem, "Tax_In"),
                .Tax = DecimalValue(forexItem, "Tax_In_Amount_Total"),
                .PriceInTotal = DecimalValue(forexItem, "Price_In_Total")
            })
        Next
        Return items
    End Function

    ''' <summary>
    ''' The dedicated note field wins. If it is blank, everything in the general note after the
    ''' marker, to the end of the note, is taken as JSON. For example, `abc
    ''' FOREX_CALCULATION={"currency_rate":1.2}` yields the braces part. Blank or unparsable text
    ''' returns Nothing instead of throwing.
    ''' </summary>
    Private Shared Function ParseForex(ByVal document As DocumentX) As JObject
        Dim text As String = If(document.Forex_Note, "")
        If String.IsNullOrWhiteSpace(text) AndAlso Not String.IsNullOrWhiteSpace(document.Note) Then
            Dim markerIndex As Integer = document.Note.IndexOf("FOREX_CALCULATION=", StringComparison.OrdinalIgnoreCase)
            If markerIndex >= 0 Then text = document.Note.Substring(markerIndex + "FOREX_CALCULATION=".Length)
        End If
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Try
            Return JObject.Parse(text)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first named value that is present and not JSON null, as text. Objects are
    ''' matched case-insensitively; other tokens use the indexer. It returns an empty string when
    ''' nothing matches.
    ''' </summary>
    Private Shared Function StringValue(ByVal token As JToken, ByVal ParamArray propertyNames() As String) As String
        If token Is Nothing Then Return ""
        Dim objectToken As JObject = TryCast(token, JObject)
        For Each propertyName As String In propertyNames
            Dim value As JToken = If(objectToken?.GetValue(propertyName, StringComparison.OrdinalIgnoreCase), token(propertyName))
            If value IsNot Nothing AndAlso value.Type <> JTokenType.Null Then Return value.ToString()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A missing property indexes to Nothing and so becomes 0.
    ''' </summary>
    Private Shared Function DecimalValue(ByVal token As JToken, ByVal propertyName As String) As Decimal
        If token Is Nothing Then Return 0D
        Return DecimalValue(token?(propertyName))
    End Function

    ''' <summary>
    ''' First parses the text invariantly with thousands separators disallowed, so "1234.5" gives
    ''' 1234.5. If that fails, the current culture is tried with any style: "1,5" fails the first
    ''' pass and gives 1.5 under a culture with a comma decimal separator. Text neither pass can
    ''' read becomes 0.
    ''' </summary>
    Private Shared Function DecimalValue(ByVal value As Object) As Decimal
        If value Is Nothing Then Return 0D
        Dim amount As Decimal
        Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
        If Decimal.TryParse(text, NumberStyles.Any And Not NumberStyles.AllowThousands, CultureInfo.InvariantCulture, amount) Then Return amount
        If Decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, amount) Then Return amount
        Return 0D
    End Function

    ''' <summary>
    ''' Returns the first non-zero value among the names. A real zero under an earlier name
    ''' therefore falls through to the next name, and the result is 0 only when all are zero or
    ''' missing.
    ''' </summary>
    Private Shared Function FirstDecimal(ByVal token As JToken, ByVal ParamArray propertyNames() As String) As Decimal
        If token Is Nothing Then Return 0D
        For Each propertyName As String In propertyNames
            Dim value As Decimal = DecimalValue(token?(propertyName))
            If value <> 0D Then Return value
        Next
        Return 0D
    End Function

    ''' <summary>
    ''' Zero prints as an empty string, so zero amounts leave blank cells. Other values use the
    ''' current culture's grouped format, such as 1234.5 shown as 1,234.50 under a culture with
    ''' comma grouping and a point decimal.
    ''' </summary>
    Private Shared Function FormatAmount(ByVal value As Decimal, Optional ByVal decimals As Integer = 2) As String
        If value = 0D Then Return ""
        Return value.ToString("N" & decimals.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Dates before 1900, including the default Date value, print as empty, like missing ones.
    ''' </summary>
    Private Shared Function FormatDate(ByVal value As Date?) As String
        If Not value.HasValue OrElse value.Value.Year < 1900 Then Return ""
        Return value.Value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Used for fallback chains: returns the first value that is not null, empty or whitespace,
    ''' otherwise an empty string.
    ''' </summary>
    Private Shared Function FirstText(ByVal ParamArray values() As String) As String
        For Each value As String In values
            If Not String.IsNullOrWhiteSpace(value) Then Return value
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Splits on spaces and turns each piece into the character with that hexadecimal code. A piece
    ''' that is not valid hexadecimal makes `Convert.ToInt32` throw.
    ''' </summary>
    Private Shared Function U(ByVal hexValues As String) As String
        Dim chars As New List(Of Char)
        For Each value As String In hexValues.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            chars.Add(ChrW(Convert.ToInt32(value, 16)))
        Next
        Return New String(chars.ToArray())
    End Function

End Class
End Namespace
