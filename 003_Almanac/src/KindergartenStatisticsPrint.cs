/*
 * Turns the statutory_returns records for the packet's year into annex tables and prints them in
 * landscape A4 using System.Drawing printing. Print first builds every table: records are grouped
 * into one table per report batch, then pivoted into rows (non-axis dimensions) and columns (axis
 * values times metrics), with summed cells and totals. A PrintPage handler then draws those
 * tables. Its tableIndex, rowIndex and page counters persist between calls, so a long table
 * continues on the next page and each table starts on a fresh page. Choice and Field turn keys and
 * values into Macedonian labels from the module's field definitions.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

public static class KindergartenStatisticsPrint
{
    /// <summary>
    /// One printable table. Rows already includes the ВКУПНО totals row when there is one. Draft is
    /// set when any source record is not in the final state.
    /// </summary>
    private sealed record Table(
        string Title,
        string Details,
        string[] Headers,
        string[][] Rows,
        bool Draft);

    public static void Print(string institution, JObject packet, string printer, Func<string, string> translate)
    {
        // Field definitions of the statutory_returns module, by key. This throws if the module is
        // absent or a key repeats.
        var fields = ((JArray)packet["modules"]!).OfType<JObject>().ToDictionary(d => d.Value<string>("key")!)["statutory_returns"]!["fields"]!
            .OfType<JObject>().ToDictionary(f => f.Value<string>("key")!);
        // Every record by id, including other modules. Choice also uses it to resolve reference
        // fields, and a duplicate id throws.
        Dictionary<long, JObject> all = ((JArray)packet["records"]!).OfType<JObject>().ToDictionary(r => r.Value<long>("id"));
        List<Table> tables = [];
        // The year is compared as a string against the packet's own year.
        bool CurrentRecord(JObject r) => r.Value<string>("module") == "statutory_returns" && r["fields"]?.Value<string>("year") == packet.Value<string>("year");
        JObject[] selected = all.Values.Where(CurrentRecord).ToArray();
        if (selected.Length == 0) throw new InvalidOperationException(translate("Нема записи за печатење."));
        // Serializing the values as a JSON array gives a composite grouping key. Facility splits
        // tables only for annexes 13, 13a, 15 and 15a; other annexes use an empty string there.
        static string MajorKey(JObject r) => JsonConvert.SerializeObject(new string?[]
        {
            r["fields"]?["annex"]?.ToString(),
            r["fields"]?["report_number"]?.ToString(),
            r["fields"]?["date"]?.ToString(),
            r["fields"]?["reporting_year"]?.ToString(),
            r["fields"]?["municipality"]?.ToString(),
            r["fields"]?["employment_type"]?.ToString(),
            r["fields"]?["annex"]?.ToString() is "13" or "13a" or "15" or "15a" ? r["fields"]?["facility"]?.ToString() : ""
        });
        foreach (var batch in selected.GroupBy(MajorKey))
        {
            // Annex, dates and municipality are part of the key and so shared by the batch.
            // Prepared_by and director, used below, come from this first record only.
            JToken first = batch.First()["fields"]!;
            string annexKey = first["annex"]!.ToString();
            JObject annex = ((JArray)packet["annexes"]!).OfType<JObject>().First(a => a.Value<string>("key") == annexKey);
            string[] dims = annex["dimensions"]!.Values<string>().Select(k => k!).ToArray();
            string[] metrics = annex["metrics"]!.Values<string>().Select(k => k!).ToArray();
            // Axis dimensions are spread across columns. Annexes not listed get no axes and
            // therefore a single column group.
            string[] axes = annexKey switch { "1" or "2" or "6" => ["age_band"], "3" or "4" => ["category"], "8" => ["language"], "9" => ["community"], "11" => ["coverage_form", "age_band"], "12" or "13" or "12a" or "13a" => ["qualification", "sex"], "14" or "15" or "14a" or "15a" => ["community", "sex"], _ => [] };
            // Employment type is left out of the rows because it is shown in the details line
            // instead.
            string[] rowDimensions = dims.Except(axes).Where(k => k != "employment_type").ToArray();
            var columns = new List<string[]>();
            if (axes.Length == 1)
            {
                string[]? values = annexKey switch { "1" => ["0-12", "12-18", "18-24"], "2" => ["2-3", "3-4", "4-5", "5-6"], "6" => ["under2", "preschool"], "8" => ["mk", "sq", "tr", "other"], "9" => ["mk", "sq", "tr", "rom", "sr", "bs", "other"], _ => null };
                // Annexes without a fixed order take the distinct values found in the batch,
                // sorted. A missing value becomes an empty-string column.
                values ??= batch.Select(r => r["fields"]?[axes[0]]?.ToString() ?? "").Distinct().Order().ToArray();
                foreach (string value in values) columns.Add([value]);
            }
            else if (axes.Length == 2 && axes[0] is "qualification" or "community")
            {
                // Community annexes give 8×2 = 16 column groups. Annexes 12/13 give 3×2 = 6, and
                // 12a/13a give 8×2 = 16.
                foreach (string firstValue in axes[0] == "community" ? new[] { "mk", "sq", "tr", "vl", "sr", "rom", "bs", "other" } : annexKey is "12" or "13" ? new[] { "ВСС", "ВШС", "ССС" } : new[] { "ВСС", "ВШС", "ССС", "НСС", "ВКВ", "КВ", "ПКВ", "НКВ" })
                    foreach (string sex in new[] { "male", "female" }) columns.Add([firstValue, sex]);
            }
            else if (annexKey == "11")
            {
                // Five forms times two bands, plus the two extra pairs below, make 12 column
                // groups for annex 11.
                foreach (string form in new[] { "full_day", "half_day", "short", "extended", "other" })
                    foreach (string band in new[] { "under2", "preschool" }) columns.Add([form, band]);
                columns.Add(["outside", "preschool"]); columns.Add(["school_age", "school"]);
            }
            else columns.Add([]);
            var headers = new List<string> { string.Join(" / ", rowDimensions.Select(Field)) };
            // Each header joins the axis value labels with the metric label, for example
            // "<community> / <sex> / <metric>".
            headers.AddRange(columns.SelectMany(values => metrics.Select(metric => string.Join(" / ", values.Select((v, i) => Choice(axes[i], v)).Append(Field(metric))))));
            if (!annexKey.Equals("16") && !annexKey.Equals("17") && !annexKey.Equals("18") && axes.Length > 0) headers.AddRange(metrics.Select(metric => $"Вкупно / {Field(metric)}"));
            var rows = new List<string[]>();
            // Rows group records by the JSON of their row-dimension values.
            foreach (var row in batch.GroupBy(r => JsonConvert.SerializeObject(rowDimensions.Select(k => r["fields"]?[k]?.ToString() ?? ""))))
            {
                var line = new List<string> { string.Join(" / ", rowDimensions.Select(k => Choice(k, row.First()["fields"]?[k]?.ToString() ?? ""))) };
                foreach (string[] column in columns)
                {
                    // A record belongs to a column when every axis value matches. With no axes All
                    // is vacuously true, so the cell takes the whole row.
                    JObject[] cell = row.Where(r => axes.Select((key, i) => (key, i)).All(pair => (r["fields"]?[pair.key]?.ToString() ?? "") == column[pair.i])).ToArray();
                    // A dash means no matching record or a blank value. Otherwise values are
                    // parsed and summed invariantly, so 3 and 4 give "7", and non-numeric text
                    // throws.
                    foreach (string metric in metrics) line.Add(cell.Length == 0 || cell.Any(r => string.IsNullOrWhiteSpace(r["fields"]?[metric]?.ToString())) ? "—" : cell.Sum(r => decimal.Parse(r["fields"]![metric]!.ToString(), System.Globalization.CultureInfo.InvariantCulture)).ToString("0", System.Globalization.CultureInfo.InvariantCulture));
                }
                // One dash anywhere in the row makes its totals a dash too. The total sums every
                // record in the row, even those matching no column.
                bool oneMissing = line.Skip(1).Contains("—");
                if (!annexKey.Equals("16") && !annexKey.Equals("17") && !annexKey.Equals("18") && axes.Length > 0) foreach (string metric in metrics) line.Add(oneMissing || row.Any(r => string.IsNullOrWhiteSpace(r["fields"]?[metric]?.ToString())) ? "—" : row.Sum(r => decimal.Parse(r["fields"]![metric]!.ToString(), System.Globalization.CultureInfo.InvariantCulture)).ToString("0", System.Globalization.CultureInfo.InvariantCulture));
                rows.Add(line.ToArray());
            }
            if (!annexKey.Equals("16") && !annexKey.Equals("17") && !annexKey.Equals("18"))
            {
                var totals = new List<string> { "ВКУПНО" };
                // A column total is a dash if any row has a dash in that column. Otherwise the
                // already formatted cells are parsed back and summed.
                for (int column = 1; column < headers.Count; column++) totals.Add(rows.Any(r => r[column] == "—") ? "—" : rows.Sum(r => decimal.Parse(r[column], System.Globalization.CultureInfo.InvariantCulture)).ToString("0", System.Globalization.CultureInfo.InvariantCulture));
                rows.Add(totals.ToArray());
            }
            string details = $"Општина: {first["municipality"]} · Година: {first["reporting_year"]} · Преглед: {first["report_number"]} · Дата: {first["date"]}\nИзработил: {first["prepared_by"]} · Директор: {first["director"]}";
            string? employment = first["employment_type"]?.ToString();
            if (!string.IsNullOrEmpty(employment)) details += " · " + Choice("employment_type", employment);
            // Draft is also true for records with no state at all.
            tables.Add(new($"Прилог {annexKey.ToUpperInvariant()} · {annex["mk"]}", details, [.. headers], [.. rows], batch.Any(r => r.Value<string>("state") != "final")));
        }
        // StandardPrintController prints without a progress dialog.
        using var document = new PrintDocument { DocumentName = institution + " - Статистички прегледи", PrintController = new StandardPrintController() };
        document.PrinterSettings.PrinterName = printer;
        // IsValid is false when no installed printer has this name.
        if (!document.PrinterSettings.IsValid) throw new InvalidOperationException(translate("Нема достапен печатач."));
        document.DefaultPageSettings.Landscape = true;
        // PaperSize and Margins are in hundredths of an inch, so the page is 8.27×11.69 in with
        // 0.4 in margins.
        document.DefaultPageSettings.PaperSize = new PaperSize("A4", 827, 1169);
        document.DefaultPageSettings.Margins = new Margins(40, 40, 40, 40);
        using var font = new Font("Segoe UI", 7);
        using var bold = new Font("Segoe UI", 7, FontStyle.Bold);
        using var heading = new Font("Segoe UI", 12, FontStyle.Bold);
        using var pen = new Pen(Color.Black, .5f);
        int tableIndex = 0, rowIndex = 0, page = 0;
        // A field with options shows the option's label. A reference field shows the referenced
        // record's name or title. Anything unmatched falls back to the raw value, and an undefined
        // key throws.
        string Choice(string key, string value) => fields[key]["options"] is JArray options
            ? options.OfType<JObject>().FirstOrDefault(option => option.Value<string>("value") == value)?.Value<string>("mk") ?? value
            : fields[key].Value<string>("type") == "reference" && long.TryParse(value, out long reference) && all.TryGetValue(reference, out JObject? record) ? record["fields"]?["name"]?.ToString() ?? record["fields"]?["title"]?.ToString() ?? value : value;
        string Field(string k) => fields[k].Value<string>("mk")!;
        document.PrintPage += (_, e) =>
        {
            // On a printer, Display units are hundredths of an inch, matching MarginBounds.
            var g = e.Graphics!; g.PageUnit = GraphicsUnit.Display; g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            Rectangle b = e.MarginBounds; Table table = tables[tableIndex]; float y = b.Top;
            string header = institution + "\n" + table.Title; float h = g.MeasureString(header, heading, b.Width).Height;
            g.DrawString(header, heading, Brushes.Black, new RectangleF(b.Left, y, b.Width, h)); y += h + 8;
            float d = g.MeasureString(table.Details, font, b.Width).Height; g.DrawString(table.Details, font, Brushes.Black, new RectangleF(b.Left, y, b.Width, d)); y += d + 8;
            g.DrawString(table.Draft ? "РАБОТЕН ПРЕГЛЕД — содржи незаверени записи" : "Електронски статистички преглед", bold, table.Draft ? Brushes.DarkRed : Brushes.Black, b.Left, y); y += 18;
            // The first column takes 22% of the width, and the rest is split evenly among the
            // other headers.
            float firstWidth = b.Width * .22f, width = (b.Width - firstWidth) / (table.Headers.Length - 1);
            // Height of a wrapped bold header cell, with 4 units of padding on each side.
            float Harden(string text, int i) => g.MeasureString(text, bold, (int)(i == 0 ? firstWidth : width) - 8).Height + 8;
            float headHeight = table.Headers.Select(Harden).Max();
            void DrawRow(string[] cells, float height, Font rowFont)
            {
                float x = b.Left;
                for (int i = 0; i < cells.Length; i++) { float cw = i == 0 ? firstWidth : width; g.DrawRectangle(pen, x, y, cw, height); g.DrawString(cells[i], rowFont, Brushes.Black, new RectangleF(x + 4, y + 4, cw - 8, height - 8)); x += cw; }
                y += height;
            }
            DrawRow(table.Headers, headHeight, bold);
            // Remembers where this page started so a page that fits no row can be detected.
            int firstRow = rowIndex;
            while (rowIndex < table.Rows.Length)
            {
                string[] row = table.Rows[rowIndex]; float height = row.Select((t, i) => g.MeasureString(t, font, (int)(i == 0 ? firstWidth : width) - 8).Height + 10).Max();
                // 75 units at the bottom are kept free for the legend, signature line and footer.
                // The totals row is recognised by its first cell and drawn bold.
                if (y + height > b.Bottom - 75) break; DrawRow(row, height, row[0] == "ВКУПНО" ? bold : font); rowIndex++;
            }
            // Without this check, a row taller than a page would request pages forever.
            if (rowIndex == firstRow) throw new InvalidOperationException(translate("Печатената страница не може да ги смести податоците."));
            g.DrawString("— = нема внесена вредност; 0 = внесена нула.\nИзработил/потпис: __________________    (М.П.)    Директор/потпис: __________________", font, Brushes.Black, new RectangleF(b.Left, b.Bottom - 65, b.Width, 42));
            g.DrawString($"{packet["generatedAt"]} · Страница {++page}", font, Brushes.Black, b.Left, b.Bottom - 18);
            // The next table always begins on a new page, with rowIndex reset.
            if (rowIndex == table.Rows.Length) { tableIndex++; rowIndex = 0; }
            e.HasMorePages = tableIndex < tables.Count;
        };
        document.Print();
    }
}
