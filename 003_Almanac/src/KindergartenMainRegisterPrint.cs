/*
 * Prints the kindergarten main register for one school year. Records in the packet are kept only
 * if they belong to the children module and match the packet's year, then sorted by book and by
 * register number. A PrintPage handler lays each record out as a grid of labelled cells, at most
 * two records per page and never mixing books on one page. The handler shares the index and page
 * counters with Print across calls, so each page resumes at the first unprinted row. Missing
 * records, a bad printer, a wrong paper size and a record too large for the page each throw
 * InvalidOperationException with a translated message.
 */
using System.Linq;
using System.Drawing;
using System.Drawing.Printing;
using System.Runtime.Versioning;
using Newtonsoft.Json.Linq;

namespace Almanac;

[SupportedOSPlatform("windows")]
public static class KindergartenMainRegisterPrint
{
    public static void Print(string institution, JObject packet, string printer, bool prescribedSize, Func<string, string> translate)
    {
        // Numeric register numbers sort by value, so 2 comes before 10. Non-numeric ones sort
        // after all numbers as long.MaxValue, and the next ThenBy orders them by their text.
        var rows = packet["records"]!.OfType<JObject>()
            .Where(r => r.Value<string>("module") == "children" && r["fields"]?.Value<string>("year") == packet.Value<string>("year"))
            .OrderBy(r => r["fields"]?["register_book"]?.ToString())
            .ThenBy(r => long.TryParse(r["fields"]?["register_number"]?.ToString(), out var n) ? n : long.MaxValue)
            .ThenBy(r => r["fields"]?["register_number"]?.ToString())
            .ToArray();
        if (rows.Length == 0) throw new InvalidOperationException(translate("Нема записи за печатење."));
        using var document = new PrintDocument();
        document.DocumentName = institution + " - Главна книга";
        document.PrintController = new StandardPrintController();
        document.PrinterSettings.PrinterName = printer;
        if (!document.PrinterSettings.IsValid) throw new InvalidOperationException(translate("Нема достапен печатач."));
        // PaperSize takes hundredths of an inch, so 827 by 1169 is A4 and 1732 by 1339 matches the
        // 440 x 340 mm named on the next line.
        int width = prescribedSize ? 1732 : 827, height = prescribedSize ? 1339 : 1169;
        document.DefaultPageSettings.PaperSize = new(prescribedSize ? "Main register 440 x 340 mm" : "A4", width, height);
        document.DefaultPageSettings.Margins = new(45, 45, 45, 45);
        using var font = new Font("Segoe UI", 10); using var labelFont = new Font("Segoe UI", 9, FontStyle.Bold); using var heading = new Font("Segoe UI", 13, FontStyle.Bold);
        using var pen = new Pen(Color.Black, .6f); int index = 0, page = 0;
        document.PrintPage += (_, e) =>
        {
            // The driver may put a different paper in place of the requested size. A difference of
            // more than 0.15 inch on either side stops the job instead of printing a clipped
            // register.
            bool expectedWidth = Math.Abs(e.PageBounds.Width - width) <= 15;
            bool expectedHeight = Math.Abs(e.PageBounds.Height - height) <= 15;
            if (!expectedWidth || !expectedHeight) throw new InvalidOperationException(translate("Печатачот не го поддржува избраниот формат на хартија."));
            // On a printer, Display units are hundredths of an inch, so every offset below uses
            // the same units as the page bounds.
            var g = e.Graphics!; g.PageUnit = GraphicsUnit.Display; g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            var m = e.MarginBounds; float y = m.Top; page++;
            // The heading shows the book of this page's first row, and the loop below stops when
            // the book changes, so the heading stays true for the whole page.
            var book = rows[index]["fields"]?["register_book"]?.ToString() ?? "";
            string title = institution + "\nГлавна книга на децата · Образец број 1 · Книга " + book;
            float titleH = g.MeasureString(title, heading, m.Width).Height;
            g.DrawString(title, heading, Brushes.Black, new RectangleF(m.Left, y, m.Width, titleH)); y += titleH + 12;
            // Estimates a cell's height as the wrapped label plus the wrapped value, both at the
            // inner width that Cell uses (6 padding on each side), plus 14 for the gaps Cell
            // leaves.
            float H(string label, string value, float w) => g.MeasureString(label, labelFont, (int)w - 12).Height + g.MeasureString(value, font, (int)w - 12).Height + 14;
            void Cell(string label, string value, float x, float top, float w, float h)
            {
                g.DrawRectangle(pen, x, top, w, h);
                float lh = g.MeasureString(label, labelFont, (int)w - 12).Height;
                g.DrawString(label, labelFont, Brushes.Black, new RectangleF(x + 6, top + 5, w - 12, lh));
                g.DrawString(value, font, Brushes.Black, new RectangleF(x + 6, top + lh + 8, w - 12, h - lh - 12));
            }
            // Records where this page started, so the check after the loop can tell whether
            // nothing fit.
            int firstPageBook = index;
            int recordsOnPage = 0;
            while (index < rows.Length && recordsOnPage < 2 && (rows[index]["fields"]?["register_book"]?.ToString() ?? "") == book)
            {
                var r = rows[index]; var f = r["fields"]; string V(string k) => f?[k]?.ToString() ?? "";
                float w = m.Width / 5f;
                var person = new[] { ("Редeн број во Главната книга", V("register_number")), ("Име", V("first_name")), ("Презиме", V("last_name")), ("Име на татко", V("father_name")), ("Име на мајка", V("mother_name")) };
                var birth = new[] { ("Датум и година на раѓање", V("birth_date")), ("Место на раѓање", V("birth_place")), ("Општина, држава", V("municipality") + ", " + V("country")), ("Државјанство", V("citizenship")) };
                // Each row of cells takes the height of its tallest cell, with 58 as the minimum,
                // so the grid lines stay aligned.
                float personH = Math.Max(58, person.Max(n => H(n.Item1, n.Item2, w)));
                float birthH = Math.Max(58, birth.Max(n => H(n.Item1, n.Item2, w)));
                float addressH = Math.Max(36, H("Адреса", V("address"), m.Width));
                var transfer = new[] { ("Име на градинката/центарот за ран детски развој од каде доаѓа детето", V("previous_institution") + "\nМесто: " + V("previous_place") + "\nОпштина: " + V("previous_municipality") + "\nВоспитна година: " + V("previous_year")), ("Број во Главна книга", V("previous_register")), ("Датум", V("transfer_date")), ("Забелешка", V("note")) };
                float transferW = m.Width / 4f; float transferH = Math.Max(82, transfer.Max(n => H(n.Item1, n.Item2, transferW)));
                // The 96 covers the fixed steps drawn below (24 + 10 + 22 + 8 + 26 = 90) plus 6
                // spare.
                float estimate = personH + birthH + addressH + transferH + 96;
                // The 35 kept above the margin leaves room for the footer at m.Bottom - 20. A
                // record that will not fit waits for the next page: with y at 600, an estimate of
                // 500 and a bottom of 1049, 1100 > 1014, so the loop breaks.
                if (y + estimate > m.Bottom - 35) break;
                g.DrawString("Податоци за детето", heading, Brushes.Black, m.Left, y); y += 24;
                // The register-number cell spans both the person row and the birth row, which is
                // why the birth cells start at column 1.
                Cell(person[0].Item1, person[0].Item2, m.Left, y, w, personH + birthH);
                for (int i = 1; i < person.Length; i++) Cell(person[i].Item1, person[i].Item2, m.Left + w * i, y, w, personH);
                y += personH;
                for (int i = 0; i < birth.Length; i++) Cell(birth[i].Item1, birth[i].Item2, m.Left + w * (i + 1), y, w, birthH);
                y += birthH;
                Cell("Адреса", V("address"), m.Left, y, m.Width, addressH); y += addressH + 10;
                g.DrawString("Детето преминало во оваа детска градинка/центар за ран детски развој", labelFont, Brushes.Black, m.Left, y); y += 22;
                for (int i = 0; i < transfer.Length; i++) Cell(transfer[i].Item1, transfer[i].Item2, m.Left + transferW * i, y, transferW, transferH);
                y += transferH + 8;
                // Draft records print this status line in dark red.
                g.DrawString($"Запис #{r["id"]} · Ревизија {r["revision"]} · {r["state"]} · Воспитна година {V("year")}", labelFont, r.Value<string>("state") == "draft" ? Brushes.DarkRed : Brushes.Black, m.Left, y); y += 26;
                index++; recordsOnPage++;
            }
            // Without this check, index would not advance and HasMorePages would stay true, so the
            // same page would be requested again and again.
            if (index == firstPageBook) throw new InvalidOperationException(translate("Печатената страница не може да ги смести податоците."));
            g.DrawString($"Извод од главна книга · {packet["generatedAt"]} · Страница {page}", font, Brushes.Black, m.Left, m.Bottom - 20);
            // Another page makes the handler run again, starting at the shared index where this
            // page stopped.
            e.HasMorePages = index < rows.Length;
        };
        document.Print();
    }
}
