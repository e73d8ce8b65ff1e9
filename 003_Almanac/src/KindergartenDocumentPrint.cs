/*
 * Prints one institution's records for a chosen module and year, taken from a JSON packet, onto a
 * printer as bordered label/value tables. Print first flattens the records into a list of Section
 * values: the main record, plus linked dossier, group-diary attachment and correction sections
 * where they apply. The PrintPage handler then walks that list using the captured counters
 * chapter, cell and offset, so one section can span several pages. Each new section starts on a
 * fresh page. Field values are turned into display text by the local Value function, and the local
 * Section function builds and appends each entry.
 */
using System.Drawing;
using System.Drawing.Printing;

using Newtonsoft.Json.Linq;

namespace Almanac;

/// <summary>Prints the current institution snapshot on the prescriptive form.</summary>
public static class KindergartenDocumentPrint
{
    public static void Print(
        string institution, JObject definition, JObject packet, string printer,
        Func<string, string> translate, bool prescribedSize
    ) {
        // Module definitions are keyed by their "key"; a duplicate key makes ToDictionary throw.
        Dictionary<string, JObject> ids = packet["modules"].OfType<JObject>().ToDictionary(d => d.Value<string>("key"));
        // The definition passed in supplies only its key; the packet's copy of that module is what
        // gets printed, and a key missing from the packet throws KeyNotFoundException.
        definition = ids[definition.Value<string>("key")];
        List<JObject> rows = [.. packet["records"].OfType<JObject>()];
        // Lets references and child_id values be resolved to whole records; duplicate record ids
        // throw here.
        Dictionary<long, JObject> byId = rows.ToDictionary(r => r.Value<long>("id"));
        string module = definition.Value<string>("key");
        // The year is matched as text, so only records whose fields.year string equals the
        // packet's year are printed.
        List<JObject> selected = [.. rows.Where(r => r.Value<string>("module") == module && r["fields"]?.Value<string>("year") == packet.Value<string>("year"))];
        if (selected.Count == 0) throw new InvalidOperationException(translate("Нема записи за печатење."));
        List<Section> sections = [];
        HashSet<string> addedGroups = [];
        foreach (JObject row in selected) {
            if (definition["legalForm"] is JObject legal) {
                // Legal forms get a fixed header section first, then one section per prescribed
                // form section, each showing only its listed keys.
                Section(row, definition, $"Електронски извод за Образец бр. {legal["number"]} · {definition["mk"]}", ["year", "title", "group_id", "child_id", "register_book", "entry_date", "director", "book_opened", "book_closed"]);
                foreach (JObject sourceSection in legal["sections"].OfType<JObject>()) Section(row, definition, sourceSection.Value<string>("mk")!, [.. sourceSection["fields"].Values<string>()!]);
                // Only keys named in the form sections count as covered, so header keys can also
                // show up in the additional-data section below.
                HashSet<string> covered = [.. legal["sections"].OfType<JObject>().SelectMany(s => s["fields"].Values<string>()!)];
                Section(row, definition, "Дополнителни податоци и заверка", [.. definition["fields"].OfType<JObject>().Select(f => f.Value<string>("key")!).Where(k => !covered.Contains(k))]);
            } else {
                Section(row, definition, definition.Value<string>("mk")!);
            }
            if (module == "portfolios") {
                string? childId = row["fields"]?["child_id"]?.ToString();
                // A non-numeric or unknown child_id skips the child section but still lets linked
                // records match by text.
                if (long.TryParse(childId, out long id) && byId.TryGetValue(id, out JObject? child)) {
                    Section(child, ids["children"], "Досие · Податоци за детето");
                }
                // Linked dossier records are matched by the child_id text; a portfolio with no
                // child_id has no linked records.
                foreach (JObject linked in rows.Where(r => !string.IsNullOrEmpty(childId) && (r["fields"]?["child_id"]?.ToString() == childId) && r.Value<string>("module") is "guardians" or "health" or "development_assessments" or "enrollments")) {
                    JObject def = ids[linked.Value<string>("module")];
                    Section(linked, def, "Досие · " + def.Value<string>("mk"));
                    if (linked.Value<string>("module") == "development_assessments") {
                        // Observations belong to an assessment when their assessment_id text
                        // equals the assessment's id text.
                        foreach (JObject item in rows.Where(r => r.Value<string>("module") == "development_observations" && (r["fields"]?["assessment_id"]?.ToString() == linked["id"]?.ToString())))
                            Section(item, ids["development_observations"], "Досие · Развојни индикатори");
                    }
                }
            }
            // HashSet.Add returns false for a group already seen, so plans, enrollments and
            // attendance are attached once per group rather than once per diary row. A row with no
            // group_id uses the empty-string key.
            if (module is "group_diary_under2" or "group_diary_2to6" && addedGroups.Add(row["fields"]?["group_id"]?.ToString() ?? "")) {
                foreach (JObject item in rows.Where(r => (r["fields"]?["group_id"]?.ToString() == row["fields"]?["group_id"]?.ToString()) && r.Value<string>("module") is "plans" or "enrollments" or "attendance"))
                    Section(item, ids[item.Value<string>("module")], "Прилог кон групниот дневник · " + ids[item.Value<string>("module")]["mk"]?.ToString());
            }
            // Every correction whose id equals this record's id adds a register section: four
            // fixed cells, then each module field's value read from the correction's own "fields".
            foreach (JObject correction in packet["corrections"].OfType<JObject>().Where(c => c.Value<long>("id") == row.Value<long>("id"))) {
                List<(string Title, string Text)> corrected = [("Решение", correction["decision"]!.ToString()), ("Причина", correction["reason"]!.ToString()), ("Дата", correction["date"]!.ToString()), ("Корисник", correction["userId"]!.ToString())];
                corrected.AddRange(definition["fields"].OfType<JObject>().Select(f => ((string Title, string Text))(f.Value<string>("mk")!, Value(correction, f))));
                sections.Add(new("Регистар на исправки · ревизија " + correction["revision"]?.ToString(), $"Запис #{row["id"]}", "Решението и оригиналната исправка се чуваат со хартиениот документ.", corrected));
            }
        }
        using PrintDocument document = new() { DocumentName = institution + " - " + definition["mk"], PrintController = new StandardPrintController() };
        document.PrinterSettings.PrinterName = printer;
        if (!document.PrinterSettings.IsValid) throw new InvalidOperationException(translate("Нема достапен печатач."));
        JObject? legalForm = definition["legalForm"] as JObject;
        // Millimetres become hundredths of an inch, the unit PaperSize uses; for example 210 mm /
        // 25.4 * 100 = 826.8, which rounds to 827. Without a legal form, or when prescribedSize is
        // off, the size falls back to A4 (827 x 1169).
        int width = prescribedSize && legalForm is not null ? (int)Math.Round(legalForm.Value<double>("widthMm") / 25.4 * 100) : 827, height = prescribedSize && legalForm is not null ? (int)Math.Round(legalForm.Value<double>("heightMm") / 25.4 * 100) : 1169;
        document.DefaultPageSettings.PaperSize = new(prescribedSize ? "Kindergarten prescribed dimensions" : "A4", width, height);
        document.DefaultPageSettings.Margins = new(55, 55, 55, 55);
        using Font font = new("Segoe UI", 10), labelFont = new("Segoe UI", 10, FontStyle.Bold), heading = new("Segoe UI", 13, FontStyle.Bold);
        // Printing state shared across PrintPage calls: chapter is the section index, cell is the
        // row inside it, offset is the character position within that cell's text, and page is the
        // running page number.
        int chapter = 0, cell = 0, offset = 0, page = 0;
        using Pen pen = new(Color.Black, .6f);
        document.PrintPage += (sender, e) => {
            // A page more than 0.15 inch off the requested size means the driver swapped the
            // paper. The exception propagates out of document.Print().
            if (Math.Abs(e.PageBounds.Width - width) > 15 || Math.Abs(e.PageBounds.Height - height) > 15) throw new InvalidOperationException(translate("Печатачот не го поддржува избраниот формат на хартија."));
            Graphics graphics = e.Graphics;
            // On a printer the Display unit is 1/100 inch, which matches MarginBounds, so all
            // coordinates below share one unit.
            graphics.PageUnit = GraphicsUnit.Display;
            graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            Rectangle bounds = e.MarginBounds;
            Section section = sections[chapter];
            page++;
            float y = bounds.Top;
            string title = institution + "\n" + section.Title + "\nВоспитна година: " + packet["year"];
            float titleHeight = graphics.MeasureString(title, heading, bounds.Width).Height;
            graphics.DrawString(title, heading, Brushes.Black, new RectangleF(bounds.Left, y, bounds.Width, titleHeight)); y += titleHeight + 8;
            float identityHeight = graphics.MeasureString(section.Identity, font, bounds.Width).Height;
            graphics.DrawString(section.Identity, font, Brushes.Black, new RectangleF(bounds.Left, y, bounds.Width, identityHeight)); y += identityHeight + 12;
            // Only record sections whose state is "draft" carry this identity suffix, so they get
            // the warning banner.
            if (section.Identity.Contains(" · draft", StringComparison.Ordinal)) { graphics.DrawString("РАБОТЕН ИЗВОД — содржи незаверени записи", labelFont, Brushes.DarkRed, bounds.Left, y); y += 24; }
            // 112 units above the margin are kept free for the certification text, drawn at
            // Bottom-102, and the page line, drawn at Bottom-22.
            int bottom = bounds.Bottom - 112; float labelWidth = bounds.Width * .30f, textWidth = bounds.Width - labelWidth;
            int firstCell = cell, firstOffset = offset;
            using StringFormat format = new(StringFormat.GenericDefault) { Trimming = StringTrimming.None };
            while (cell < section.Cells.Count && y < bottom) {
                var (label, raw) = section.Cells[cell]; string remaining = raw[offset..];
                // A row needs at least the label's height plus 12 of padding; if that no longer
                // fits, the cell moves to the next page.
                float minimum = graphics.MeasureString(label, labelFont, (int)labelWidth - 12).Height + 12;
                if (bottom - y < minimum) break;
                SizeF available = new(textWidth - 12, bottom - y - 12);
                // drawnLength reports how many characters fit in the remaining height, so long
                // text is split across pages at that point.
                SizeF size = graphics.MeasureString(remaining, font, available, format, out int drawnLength, out _);
                // Non-empty text with nothing fitting stops the page. Empty text still draws its
                // label row, because 0 >= 0 then advances the cell.
                if (remaining.Length > 0 && drawnLength == 0) break;
                float height = Math.Max(minimum, size.Height + 12);
                graphics.DrawRectangle(pen, bounds.Left, y, bounds.Width, height);
                graphics.DrawLine(pen, bounds.Left + labelWidth, y, bounds.Left + labelWidth, y + height);
                graphics.DrawString(label, labelFont, Brushes.Black, new RectangleF(bounds.Left + 6, y + 6, labelWidth - 12, height - 12));
                if (drawnLength > 0) graphics.DrawString(remaining[..drawnLength], font, Brushes.Black, new RectangleF(bounds.Left + labelWidth + 6, y + 6, textWidth - 12, height - 12), format);
                y += height; offset += drawnLength;
                if (offset >= raw.Length) { cell++; offset = 0; }
            }
            // A page that advanced neither cell nor offset would repeat forever, so printing is
            // aborted instead.
            if (cell < section.Cells.Count && cell == firstCell && offset == firstOffset) throw new InvalidOperationException(translate("Печатената страница не може да ги смести податоците."));
            // A finished section ends the page, leaving the rest blank, so the next section begins
            // on a new page. A section with no cells prints only its heading.
            if (cell == section.Cells.Count) { chapter++; cell = 0; offset = 0; }
            graphics.DrawString("Заверката и местото на оригиналот се наведени во податоците на записот.\nПотпис: __________________       Печат: __________________", font, Brushes.Black, new RectangleF(bounds.Left, bounds.Bottom - 102, bounds.Width, 72));
            graphics.DrawString($"Електронски извод · {packet["generatedAt"]} · Страница {page}", font, Brushes.Black, bounds.Left, bounds.Bottom - 22);
            e.HasMorePages = chapter < sections.Count;
        };
        document.Print();

        // Option fields show the option's mk label, falling back to the stored text. Numeric
        // references show the target record as "#id · title · year". Anything else prints as
        // stored.
        string Value(JObject row, JObject field) {
            string raw = row["fields"]?[field.Value<string>("key")!]?.ToString() ?? "";
            if (field["options"] is JArray options)
                return options.OfType<JObject>().FirstOrDefault(c => c.Value<string>("value") == raw)?.Value<string>("mk") ?? raw;
            if (field.Value<string>("type") == "reference" && long.TryParse(raw, out long id) && byId.TryGetValue(id, out JObject? related))
                return $"#{id} · {related["fields"]?["title"]} · {related["fields"]?["year"]}";
            return raw;
        }
        void Section(JObject row, JObject schema, string title, IEnumerable<string>? keys = null) {
            // Field order follows the schema, not the keys list; keys that match no schema field
            // are ignored.
            IEnumerable<JObject> fields = schema["fields"].OfType<JObject>().Where(f => keys is null || keys.Contains(f.Value<string>("key")!));
            JToken values = row["fields"]!;
            sections.Add(new(title, $"#{row["id"]} · Ревизија {row["revision"]} · {row["state"]}", $"Одговорно лице: {values["certified_by"]}    Дата: {values["certified_date"]}\nОригинал со потпис/печат: {values["signed_original"]}", [.. fields.Select(f => ((string Title, string Text))(f.Value<string>("mk")!, Value(row, f)))]));
        }
    }

    /// <summary>
    /// Cells holds the label/text pairs consumed by PrintPage. Title heads every page of the
    /// section, and Identity is the line printed below it.
    /// </summary>
    private sealed record Section(string Title, string Identity, string Certification, List<(string Title, string Text)> Cells);
}
