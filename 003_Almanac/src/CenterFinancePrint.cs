/*
 * Builds abstract print documents as JSON trees from finance records: one for an issued invoice or
 * credit note, one for a management report. Each Document method checks the input shape, then
 * assembles a "blocks" array of paragraph and table objects whose runs carry text, a bold flag and
 * a font size. Every fixed label passes through KindergartenService.Translate for the chosen
 * language, and amounts are formatted with that language's culture. The invoice path re-sums its
 * line amounts and refuses to print when they disagree with the header totals. The report path
 * turns integer totals into two-decimal MKD amounts and adds header lines that describe its
 * filters.
 */
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac
{
    // Print layout for finance documents. These elements define an abstract
    // print composition; they contain no pixels, font handles, printer
    // commands or local printer identity.
    internal static class CenterFinancePrint
    {
        /// <summary>
        /// Returns an object with "title" and "blocks". Only an issued invoice or credit note with
        /// a non-blank number gets past the first check; anything else throws before output is
        /// built.
        /// </summary>
        internal static JObject Document(JObject invoice, LanguageX language)
        {
            if(invoice.Value<string>("entity") is not ("invoice" or "credit_note") || invoice.Value<string>("state") != "issued"
               || string.IsNullOrWhiteSpace(invoice.Value<string>("number")))
                throw new AlmanacValueException(false);
            bool credit = invoice.Value<string>("entity") == "credit_note";
            JObject payload = (JObject)invoice["payload"];
            // A credit note reaches its tax profile through the source invoice's own payload, so
            // its path is deeper; an absent node on either path makes the indexer chain throw.
            JObject tax = (JObject)(credit ? payload["source"]["invoice"]["payload"]["source"]["taxProfile"]["payload"]["input"]
                : payload["source"]["taxProfile"]["payload"]["input"]);
            JObject payer = (JObject)payload["source"]["payer"]["fields"];
            JArray title = new JArray();
            // The array named title holds the whole block sequence, not just the heading; the
            // table and the closing sections are appended to it in order.
            title.Add(Paragraph(Text(credit ? "Кредитен документ" : "Фактура") + " " + invoice.Value<string>("number"), true));
            title.Add(Paragraph(Text("Датум на издавање") + ": " + payload.Value<string>("issuedOn"), false));
            title.Add(Paragraph(tax.Value<string>("issuerName"), true));
            title.Add(Paragraph(tax.Value<string>("issuerAddress"), false));
            title.Add(Paragraph(Text("Регистрациски број") + ": " + tax.Value<string>("registration") + " · " + Text("Даночен број") + ": " + tax.Value<string>("taxNumber"), false));
            title.Add(Paragraph(Text("Банкарска сметка") + ": " + tax.Value<string>("bankAccount"), false));
            title.Add(Paragraph(Text("Плаќач") + ": " + payer.Value<string>("name"), true));
            title.Add(Paragraph(payer.Value<string>("address") + " · " + payer.Value<string>("city"), false));
            // A credit note prints the original invoice number and its basis reference with that
            // basis's SHA-256; an invoice prints its due date instead.
            if(credit) {
                title.Add(Paragraph(Text("Првична фактура") + ": " + payload["source"]["invoice"].Value<string>("number"), true));
                title.Add(Paragraph(Text("Основа за кредитен документ") + ": " + payload["input"].Value<string>("basisReference"), false));
                title.Add(Paragraph("SHA-256: " + payload["input"].Value<string>("basisSha256"), false));
            }
            else title.Add(Paragraph(Text("Рок на плаќање") + ": " + payload["input"].Value<string>("dueDate"), false));

            JArray rows = new JArray();
            // Header row with five columns; every data row added below supplies five cells in the
            // same order.
            rows.Add(new JArray(Cell(Text("Услуга"), true), Cell(Text("Количина") + " / " + Text("Единечна бруто цена"), true),
                                Cell(Text("Нето"), true), Cell(Text("Данок"), true), Cell(Text("Вкупно"), true)));
            // Running sums of the integers returned by CenterFinanceContract.Money, added with
            // checked so that overflow throws instead of wrapping.
            long gross = 0, net = 0, charged = 0;
            foreach(JObject l in ((JArray)payload["lines"]).OfType<JObject>()) {
                long g = CenterFinanceContract.Money(l.Value<string>("gross"), true);
                long n = CenterFinanceContract.Money(l.Value<string>("net"), true);
                long t = CenterFinanceContract.Money(l.Value<string>("tax"), true);
                // Each line must balance on its own: a net of 1000 and a tax of 180 require a
                // gross of exactly 1180, or the whole document is rejected.
                if(n + t != g) throw new AlmanacValueException(false);
                gross = checked(gross + g); net = checked(net + n); charged = checked(charged + t);
                // Cells hold the description with service period and charge number on separate
                // lines, the quantity over the unit gross, net, tax, and gross. A discount line
                // goes before the gross only when the discount is non-empty and not "0.00".
                rows.Add(new JArray(Cell(l.Value<string>("description") + "\n" + l.Value<string>("serviceFrom") + " – " + l.Value<string>("serviceUntil") + "\n" + l.Value<string>("chargeNumber")),
                                    Cell(l.Value<long>("quantity").ToString(CultureInfo.InvariantCulture) + "\n" + Amount(l.Value<string>("unitGross"), language)),
                                    Cell(Amount(l.Value<string>("net"), language)), Cell(Amount(l.Value<string>("tax"), language)),
                                    Cell((string.IsNullOrEmpty(l.Value<string>("discount")) || l.Value<string>("discount") == "0.00" ? "" : Text("Намалување") + ": " + Amount(l.Value<string>("discount"), language) + "\n")
                                        + Amount(l.Value<string>("gross"), language))));
            }
            // The line sums must equal the header amount, net and tax exactly. An empty lines
            // array sums to zero, so it passes only when all three header values are zero.
            if(gross != CenterFinanceContract.Money(payload.Value<string>("amount"), true) || net != CenterFinanceContract.Money(payload.Value<string>("net"), true)
               || charged != CenterFinanceContract.Money(payload.Value<string>("tax"), true)) throw new AlmanacValueException(false);

            title.Add(new JObject{ ["type"]="table", ["rows"]=rows });
            title.Add(Paragraph(Text("Вкупно нето") + ": " + Amount(payload.Value<string>("net"), language), false));
            title.Add(Paragraph(Text("Вкупно данок") + ": " + Amount(payload.Value<string>("tax"), language), false));
            // Only the grand total line carries the MKD suffix.
            title.Add(Paragraph(Text(credit ? "Вкупно кредитирано" : "Вкупно") + ": " + Amount(payload.Value<string>("amount"), language) + " MKD", true));

            // "taxable" and "exempt" pick their own labels, and any other mode falls to the third.
            // rateBps is in basis points: 1800 / 100m gives 18.00, formatted with the language's
            // culture.
            title.Add(Paragraph(Text("Даночна основа") + ": " + Text(tax.Value<string>("mode") == "taxable" ? "Оданочиво" : tax.Value<string>("mode") == "exempt" ? "Ослободено со основа" : "Нерегистриран за ДДВ со основа")
                          + " · " + (tax.Value<int>("rateBps") / 100m).ToString("0.00", AlmanacValues.Culture(language)) + "%", false));
            title.Add(Paragraph(Text("Референца на даночна основа") + ": " + tax.Value<string>("basisReference"), false));
            title.Add(Paragraph(Text(credit ? "Кредитниот документ не е фискална сметка." : "Фактурата не е фискална сметка."), false));
            // The title string repeats the document type and number shown in the first block.
            return new JObject{ ["title"]=Text(credit ? "Кредитен документ" : "Фактура") + " " + invoice.Value<string>("number"), ["blocks"]=title };

            string Text(string text) => KindergartenService.Translate(text, language);
        }
        /// <summary>
        /// Parses an invariant-culture decimal string and reformats it with two decimals in the
        /// language's culture, so "1234.5" prints as 1234.50 with that culture's separator. Null or
        /// unparseable input throws.
        /// </summary>
        private static string Amount(string value, LanguageX language)
            => decimal.Parse(value, CultureInfo.InvariantCulture).ToString("0.00", AlmanacValues.Culture(language));
        /// <summary>
        /// Every run is size 11. Cell carries no "type" because it sits inside a table row array.
        /// </summary>
        internal static JObject Run(string text, bool bold = false) => new JObject { ["text"]=text, ["bold"]=bold, ["size"]=11 };
        internal static JObject Paragraph(string text, bool bold = false) => new JObject { ["type"]="paragraph", ["runs"]=new JArray(Run(text, bold)) };
        internal static JObject Cell(string text, bool bold = false) => new JObject { ["runs"]=new JArray(Run(text, bold)) };
    }

    internal static class CenterFinanceReportPrint
    {
        internal static JObject Document(JObject report, LanguageX language)
        {
            // Accepts only the two listed formats, and only when totals is an object and groups is
            // an array.
            if(report.Value<string>("format") is not ("almanac.finance.management.v1" or "almanac.finance.management.locations.v1")
               || report["totals"] is not JObject || report["groups"] is not JArray)
                throw new AlmanacValueException(false);
            // The blocks are appended in order, and the Insert calls below place extra lines
            // between the heading and the period line.
            JArray blocks = new JArray();
            blocks.Add(Paragraph(Text("Управен финансиски извештај"), true));
            blocks.Add(Paragraph(report.Value<string>("from") + " – " + report.Value<string>("until")));
            blocks.Add(Paragraph(Text("Генерирано") + ": " + report.Value<string>("generatedAtUtc")));
            blocks.Add(Paragraph(Text("Документи") + ": " + report.Value<long>("recordCount") + " · " + Text("Ставки") + ": " + report.Value<long>("rowCount")));
            blocks.Add(Paragraph(Text("Датумите избираат активни документи според деловниот датум, а за задолжување според почетокот на услугата. Салдата се тековни во моментот на генерирање, не историски салда на крајот на периодот.")));
            // The closing note is chosen by format: one wording for the locations format, another
            // for the older format.
            blocks.Add(Paragraph(Text(report.Value<string>("format") == "almanac.finance.management.locations.v1"
                ? "Локациите се од одобрени финансиски распределби. Изворите без распределба се неевидентирани. Нераспределените приливи и поврати не се приход по програма. Ова не е сметководствен биланс или даночна пријава."
                : "Локацијата не е зачувана во старите финансиски извори и се прикажува како неевидентирана. Нераспределените приливи и поврати не се припишуваат на програма. Овој извештај не е сметководствен биланс или даночна пријава.")));
            // A filter id of zero means no filter, and a translated "all" label is printed for it.
            long programFilter = report.Value<long>("programId"), periodFilter = report.Value<long>("periodId");
            // The group dimensions are collected so that filter ids can be resolved to names. The
            // first group with a matching id supplies the name.
            JObject[] groupDimensions = ((JArray)report["groups"]).OfType<JObject>().Select(g => (JObject)g["dimensions"]).ToArray();
            // When no group matches, program stays null and the line built below prints "#"
            // followed by the id.
            string program = programFilter == 0 ? Text("Сите програми и нераспределени средства")
                : groupDimensions.FirstOrDefault(g => g.Value<long>("programId") == programFilter)?.Value<string>("programName");
            string period = periodFilter == 0 ? Text("Сите") : groupDimensions.FirstOrDefault(g => g.Value<long>("periodId") == periodFilter)?.Value<string>("periodName");
            // Each Insert shifts the later blocks down, so indices 1, 2, 3 and, for the locations
            // format, 4 put the institution name, company id, program and period, and location in
            // that order after the heading. A null display name falls back to companyGuid.
            blocks.Insert(1, Paragraph(Text("Назив на установата") + ": " + (report.Value<string>("institutionDisplayName") ?? report.Value<string>("companyGuid"))));
            blocks.Insert(2, Paragraph("ID: " + report.Value<string>("companyGuid")));
            blocks.Insert(3, Paragraph(Text("Програма") + ": " + (string.IsNullOrWhiteSpace(program) ? "#" + programFilter : program) + " · "
                                 + Text("Период") + ": " + (string.IsNullOrWhiteSpace(period) ? "#" + periodFilter : period)));
            if(report.Value<string>("format") == "almanac.finance.management.locations.v1") {
                long locationFilter = report.Value<long>("locationId");
                // Here the "#id" fallback is applied inline with ??, so a blank but non-null name
                // prints as blank. Program and period treat whitespace as missing.
                string location = locationFilter == 0 ? Text("Сите локации и неевидентирани извори")
                    : groupDimensions.FirstOrDefault(g => g.Value<long>("locationId") == locationFilter)?.Value<string>("locationName")
                      ?? "#" + locationFilter;
                blocks.Insert(4, Paragraph(Text("Локација") + ": " + location));
            }
            JArray total = new JArray();
            // The totals table prints every measure in ReportMeasures order, including zeros.
            total.Add(new JArray(Cell(Text("Вкупни мерки"), true), Cell("MKD", true)));
            foreach(string k in CenterFinanceContract.ReportMeasures)
                total.Add(new JArray(Cell(Text(CenterFinanceDialog.ManagementCaption(k))), Cell(Amount(report["totals"].Value<long>(k)))));
            blocks.Add(new JObject { ["type"]="table", ["rows"]=total });
            foreach(JObject g in ((JArray)report["groups"]).OfType<JObject>()) {
                JObject d = (JObject)g["dimensions"];
                // Each group heading joins program, period and location, and a zero id prints the
                // matching unallocated label instead of a name.
                blocks.Add(Paragraph((d.Value<long>("programId") == 0 ? Text("Нераспределено по програма") : d.Value<string>("programName")) + " · "
                              + (d.Value<long>("periodId") == 0 ? Text("Нераспределено по период") : d.Value<string>("periodName")) + " · "
                              + (d.Value<long>("locationId") == 0 ? Text("Локација: неевидентирана")
                                 : Text("Локација") + ": " + d.Value<string>("locationName")), true));
                JArray rows = new JArray();
                // Group tables skip zero measures and are left out entirely when every measure is
                // zero.
                foreach(string k in CenterFinanceContract.ReportMeasures)
                    if(g["totals"].Value<long>(k) != 0)
                        rows.Add(new JArray(Cell(Text(CenterFinanceDialog.ManagementCaption(k))), Cell(Amount(g["totals"].Value<long>(k)))));
                if(rows.Count > 0) blocks.Add(new JObject { ["type"]="table", ["rows"]=rows });
            }
            // Ends with the checksum of the report's CSV form.
            blocks.Add(Paragraph("SHA-256: " + report.Value<string>("csvSha256")));
            return new JObject { ["title"]=Text("Управен финансиски извештај"), ["blocks"]=blocks };

            string Text(string text) => KindergartenService.Translate(text, language);
            // Takes integer minor units: 12345 becomes 123.45 with the culture's separator,
            // followed by " MKD".
            string Amount(long minor) => (minor / 100m).ToString("0.00", AlmanacValues.Culture(language)) + " MKD";
        }
        /// <summary>
        /// Report table cells use size 10, smaller than the size-11 paragraphs and the invoice
        /// cells.
        /// </summary>
        internal static JObject Cell(string text, bool bold = false)
            => new JObject { ["runs"]=new JArray(new JObject { ["text"]=text, ["bold"]=bold, ["size"]=10 }) };
        internal static JObject Paragraph(string text, bool bold = false)
            => new JObject { ["type"]="paragraph", ["runs"]=new JArray(new JObject { ["text"]=text, ["bold"]=bold, ["size"]=11 }) };
    }
}
