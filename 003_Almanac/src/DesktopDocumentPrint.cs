/*
 * Prints a JSON document made of text blocks, tables and page breaks to a chosen printer through
 * System.Drawing. ShowAsync lets the user pick a printer in a WinUI dialog, and PrintSnapshotAsync
 * skips the dialog; both deep-clone the document and run Print on a background task. Print sets up
 * an A4 PrintDocument and, on the first PrintPage event, calls Layout with the printer's Graphics
 * to turn the whole document into per-page lists of Ink drawing items. Each page event then only
 * replays its list. Fonts come from one cache keyed by size, style and family, are shared by
 * layout and drawing, and are disposed after printing ends.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Drawing.Text;
using System.Globalization;
using System.Linq;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Almanac
{
    internal static class DesktopDocumentPrint
    {
        /// <summary>
        /// Fills a combo box with the installed printer names and shows it in a dialog under the
        /// document title. Printing starts only when the primary button is pressed and a printer
        /// name is selected. Exceptions thrown by Print, such as an invalid printer, surface
        /// through the awaited task.
        /// </summary>
        internal static async Task ShowAsync(Newtonsoft.Json.Linq.JObject document, Microsoft.UI.Xaml.XamlRoot root, Microsoft.UI.Xaml.ElementTheme theme, TranslateX.LanguageX language)
        {
            Microsoft.UI.Xaml.Controls.ComboBox printers = new()
                {
                    Header = KindergartenService.Translate("Печатач", language),
                    HorizontalAlignment = Microsoft.UI.Xaml.HorizontalAlignment.Stretch,
                    MinWidth = 340,
                };
            foreach (string installed in System.Drawing.Printing.PrinterSettings.InstalledPrinters)
            {
                printers.Items.Add(installed);
            }

            // A fresh PrinterSettings starts on the system default printer, so that printer is
            // preselected.
            printers.SelectedItem = new System.Drawing.Printing.PrinterSettings().PrinterName;
            Microsoft.UI.Xaml.Controls.StackPanel panel = new() { Spacing = 12 };
            panel.Children.Add(new Microsoft.UI.Xaml.Controls.TextBlock { Text = document.Value<string>("title"), TextWrapping = Microsoft.UI.Xaml.TextWrapping.Wrap });
            panel.Children.Add(printers);
            Microsoft.UI.Xaml.Controls.ContentDialogResult result = await new Microsoft.UI.Xaml.Controls.ContentDialog
            {
                XamlRoot = root,
                RequestedTheme = theme,
                Title = KindergartenService.Translate("Печати", language),
                Content = panel,
                PrimaryButtonText = KindergartenService.Translate("Печати", language),
                CloseButtonText = KindergartenService.Translate("Откажи", language),
            }.ShowAsync();
            if (result == Microsoft.UI.Xaml.Controls.ContentDialogResult.Primary && printers.SelectedItem is string printer)
            {
                // The deep clone gives the background print its own copy, so edits made to the
                // document while it prints do not reach the layout.
                Newtonsoft.Json.Linq.JObject snapshot = (Newtonsoft.Json.Linq.JObject)document.DeepClone();
                await Task.Run(() => Print(snapshot, printer));
            }
        }

        /// <summary>
        /// Prints to the named printer without a dialog; the clone is taken synchronously before
        /// the task starts, so it captures the document as it is at the call.
        /// </summary>
        internal static Task PrintSnapshotAsync(Newtonsoft.Json.Linq.JObject document, string printer)
        {
            Newtonsoft.Json.Linq.JObject snapshot = (Newtonsoft.Json.Linq.JObject)document.DeepClone();
            return Task.Run(() => Print(snapshot, printer));
        }

        /// <summary>
        /// Runs synchronously and returns only when the print job has been sent. The page lambda
        /// and the local Font function share the font cache, the lazily built page list and the
        /// page index.
        /// </summary>
        private static void Print(Newtonsoft.Json.Linq.JObject document, string printer)
        {
            using (PrintDocument print = new PrintDocument
            {
                DocumentName = document.Value<string>("title") ?? "Almanac",
                PrintController = new StandardPrintController(),
            })
            {
                // IsValid is false when the name matches no installed printer; the job is then
                // refused before any page is laid out.
                print.PrinterSettings.PrinterName = printer;
                if (!print.PrinterSettings.IsValid)
                {
                    throw new InvalidOperationException("Печатачот не е достапен.");
                }

                // If the printer lists no A4 size, its default paper size stays in use.
                foreach (PaperSize size in print.PrinterSettings.PaperSizes)
                {
                    if (size.Kind == PaperKind.A4)
                    {
                        print.DefaultPageSettings.PaperSize = size;
                        break;
                    }
                }

                // Margins are in hundredths of an inch, so 71 on each side is about 18 mm.
                print.DefaultPageSettings.Margins = new System.Drawing.Printing.Margins(71, 71, 71, 71);
                // Pieces and Inks keep references to these fonts, so they must live until Print
                // returns; they are disposed only in the finally block.
                Dictionary<(float Size, FontStyle Style, string Family), Font> fonts = new();
                // Stays null until the first PrintPage event, because a printer Graphics to
                // measure text with exists only then.
                List<List<Ink>>? pages = null;
                int page = 0;
                print.PrintPage += (_, e) =>
                {
                    Graphics graphics = e.Graphics ?? throw new InvalidOperationException("Нема графичка површина за печатење.");
                    // For printers, Display units are hundredths of an inch, the same unit as
                    // MarginBounds, so layout coordinates and drawing coordinates line up.
                    graphics.PageUnit = GraphicsUnit.Display;
                    graphics.TextRenderingHint = TextRenderingHint.SingleBitPerPixelGridFit;
                    // The ??= runs Layout once, on the first page; later events reuse its result.
                    pages ??= Layout(document, graphics, e.MarginBounds, Font);
                    using StringFormat format = (StringFormat)StringFormat.GenericTypographic.Clone();
                    // These flags match MeasureString in Layout, so text is drawn with the same
                    // widths it was measured at.
                    format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces | StringFormatFlags.NoWrap;
                    foreach (Ink item in pages[page])
                    {
                        // Border items only outline a table cell; their text, font and clip are
                        // not used.
                        if (item.Border)
                        {
                            using Pen pen = new(Color.Gray, 0.6f);
                            graphics.DrawRectangle(pen, item.Bounds.X, item.Bounds.Y, item.Bounds.Width, item.Bounds.Height);
                            continue;
                        }

                        // Saving and restoring the state scopes each item's clip to that item
                        // alone.
                        System.Drawing.Drawing2D.GraphicsState state = graphics.Save();
                        if (item.Clip is System.Drawing.RectangleF clip)
                        {
                            // Intersecting keeps the existing clip, so a cell's text cannot draw
                            // outside both the page clip and its cell.
                            graphics.SetClip(clip, System.Drawing.Drawing2D.CombineMode.Intersect);
                        }

                        if (item.Background is Color background && background.A > 0)
                        {
                            using SolidBrush fill = new(background);
                            graphics.FillRectangle(fill, item.Bounds);
                        }

                        using SolidBrush ink = new(item.Color);
                        graphics.DrawString(item.Text, item.Font, ink, item.Bounds.Location, format);
                        graphics.Restore(state);
                    }
                    using SolidBrush pageInk = new(Color.DimGray);
                    // Writes a footer such as "2 / 5" 45 units left of the right margin and 18
                    // units below the bottom margin, inside the bottom margin area.
                    graphics.DrawString(
                        $"{page + 1} / {pages.Count}",
                        Font(8, FontStyle.Regular),
                        pageInk,
                        e.MarginBounds.Right - 45,
                        e.MarginBounds.Bottom + 18);
                    // With 3 pages, the third event raises page to 3, which is not below 3, so
                    // printing stops.
                    e.HasMorePages = ++page < pages.Count;
                };
                try
                {
                    print.Print();
                }
                finally
                {
                    foreach (Font font in fonts.Values)
                    {
                        font.Dispose();
                    }
                }

                // Size is clamped to 6..48 points both in the key and in the created font, so
                // requests for 4 and 6 points share one Font; a blank family falls back to Arial.
                // It is passed to Layout as a delegate.
                Font Font(float size, FontStyle style, string family = null)
                {
                    var key = (Math.Clamp(size, 6, 48), style, string.IsNullOrWhiteSpace(family) ? "Arial" : family);
                    if (!fonts.TryGetValue(key, out Font? font))
                    {
                        fonts[key] = font = new Font(key.Item3, key.Item1, key.Item2, GraphicsUnit.Point);
                    }

                    return font;
                }
            }
        }

        /// <summary>
        /// Walks the blocks in order with a cursor y in page units and appends Ink items to the
        /// last page. Page breaks, tables and paragraphs each take their own branch.
        /// </summary>
        private static List<List<Ink>> Layout(Newtonsoft.Json.Linq.JObject document, Graphics graphics, System.Drawing.Rectangle bounds, Func<float, FontStyle, string, Font> font)
        {
            // Starting with one empty page means a document with no blocks still prints one blank
            // page labelled "1 / 1".
            List<List<Ink>> pages = new() { new List<Ink>() };
            float y = bounds.Top;
            // Used to decide whether a table row fits on a fresh page; a row taller than this is
            // split.
            int editorUsableHeight = bounds.Height - 4;
            void NewPage()
            {
                // A page break on an empty page only returns to its top, so consecutive breaks or
                // a break at the very top never yield blank pages.
                if (pages[^1].Count == 0)
                {
                    y = bounds.Top;
                    return;
                }

                pages.Add(new List<Ink>());
                y = bounds.Top;
            }

            // A missing blocks array acts as empty, and entries that are not objects are skipped.
            foreach (Newtonsoft.Json.Linq.JObject block in (document["blocks"] as Newtonsoft.Json.Linq.JArray ?? new Newtonsoft.Json.Linq.JArray()).OfType<Newtonsoft.Json.Linq.JObject>())
            {
                if (block.Value<string>("type") == "pageBreak")
                {
                    NewPage();
                    continue;
                }

                if (block.Value<string>("type") == "table")
                {
                    Newtonsoft.Json.Linq.JArray[] rows = (block["rows"] as Newtonsoft.Json.Linq.JArray ?? new Newtonsoft.Json.Linq.JArray()).OfType<Newtonsoft.Json.Linq.JArray>().ToArray();
                    List<(Newtonsoft.Json.Linq.JObject Block, int Top, int Left, int Span, int Width)> cells = new();
                    // Holds (row, column) slots already taken, including slots reserved by row
                    // spans from earlier rows. Each cell is placed at the first column where its
                    // whole width is free.
                    HashSet<(int, int)> occupied = new();
                    int tableColumns = 1;
                    for (int row = 0; row < rows.Length; row++)
                    {
                        int column = 0;
                        foreach (Newtonsoft.Json.Linq.JObject cell in rows[row].OfType<Newtonsoft.Json.Linq.JObject>())
                        {
                            // colspan is clamped to 1..20, and rowspan is limited so it ends at
                            // the last row: in row 3 of 5 rows (index 3), rowspan is at most 2.
                            int width = Math.Clamp(cell.Value<int?>("colspan") ?? 1, 1, 20);
                            int height = Math.Clamp(cell.Value<int?>("rowspan") ?? 1, 1, Math.Max(1, rows.Length - row));
                            while (Enumerable.Range(column, width).Any(value => occupied.Contains((row, value))))
                            {
                                column++;
                            }

                            // Caps the grid at 40 columns counted from the left edge of the table.
                            if (column + width > 40)
                            {
                                throw new System.IO.InvalidDataException("Табелата има премногу колони.");
                            }

                            cells.Add((cell, row, column, height, width));
                            for (int cellRow = row; cellRow < row + height; cellRow++)
                            {
                                for (int cellColumn = column; cellColumn < column + width; cellColumn++)
                                {
                                    occupied.Add((cellRow, cellColumn));
                                }
                            }

                            column += width;
                            // The table width in columns is the furthest right edge reached by any
                            // cell.
                            tableColumns = Math.Max(tableColumns, column);
                        }
                    }

                    // Each column starts with weight 100; a cell's colwidth array overrides the
                    // weights of the columns it spans, and a later cell overwrites an earlier one.
                    float[] widths = Enumerable.Repeat(100f, tableColumns).ToArray();
                    foreach ((Newtonsoft.Json.Linq.JObject cell, _, int column, _, int span) in cells)
                    {
                        if (cell["colwidth"] is Newtonsoft.Json.Linq.JArray custom)
                        {
                            for (int value = 0; value < Math.Min(span, custom.Count); value++)
                            {
                                if (float.TryParse(custom[value]?.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, out float size) && size > 0)
                                {
                                    widths[column + value] = size;
                                }
                            }
                        }
                    }

                    // Weights are scaled to the printable width: weights 100 and 300 on a width of
                    // 650 give 162.5 and 487.5.
                    float sizeSum = widths.Sum();
                    for (int index = 0; index < tableColumns; index++)
                    {
                        widths[index] = bounds.Width * widths[index] / sizeSum;
                    }

                    // Cell text is wrapped to the spanned width minus 14, for 7 units of padding
                    // on each side, and to no less than 12.
                    float ColumnWidth(int first, int count) => widths.Skip(first).Take(count).Sum();

                    (Newtonsoft.Json.Linq.JObject Block, int Top, int Left, int Span, int Width, List<Line> Lines)[] measured = cells.Select(c => (c.Block, c.Top, c.Left, c.Span, c.Width, Lines: Lines(c.Block["runs"] as Newtonsoft.Json.Linq.JArray ?? new Newtonsoft.Json.Linq.JArray(), Math.Max(12, ColumnWidth(c.Left, c.Width) - 14)))).ToArray();
                    // Rows start 24 units tall. Cells are processed by ascending rowspan, so
                    // single-row cells size their rows first; a spanning cell's shortfall goes to
                    // its last row. A cell needing 80 over rows of 24 and 30 makes the second row
                    // 56.
                    float[] heights = Enumerable.Repeat(24f, rows.Length).ToArray();
                    foreach ((_, int top, _, int span, _, List<Line> lines) in measured.OrderBy(c => c.Span))
                    {
                        float need = lines.Sum(line => line.Height) + 14;
                        float available = Enumerable.Skip(heights, top).Take(span).Sum();
                        if (need > available)
                        {
                            heights[top + span - 1] += need - available;
                        }
                    }

                    // Prefix sums of row heights; offsets[row] is a row's top inside the table and
                    // offsets[^1] is the total table height.
                    float[] offsets = new float[rows.Length + 1];
                    for (int row = 0; row < rows.Length; row++)
                    {
                        offsets[row + 1] = offsets[row] + heights[row];
                    }

                    float offset = 0;
                    // Draws the table in slices from offset to end, one slice per page, until the
                    // whole height has been placed; 0.1 absorbs float rounding.
                    while (offset < offsets[^1] - 0.1f)
                    {
                        // With under 28 units left on the page, the table starts on a new page.
                        if (bounds.Bottom - y < 28)
                        {
                            NewPage();
                        }

                        float room = bounds.Bottom - y;
                        // When the next row would fit on an empty page but not in the room left,
                        // the row moves to a new page instead of being split.
                        float next = offsets.FirstOrDefault(value => value > offset + 0.1f, offsets[^1]);
                        if (next - offset <= editorUsableHeight && next - offset > room)
                        {
                            NewPage();
                            room = bounds.Bottom - y;
                        }

                        float fallbackEnd = Math.Min(offsets[^1], offset + room);
                        // End is the furthest row boundary inside the room; when even one row does
                        // not fit, the slice is cut at offset plus room or at the table end.
                        float end = offsets.Where(value => value > offset + 0.1f && value <= offset + room).DefaultIfEmpty(fallbackEnd).Max();
                        foreach ((Newtonsoft.Json.Linq.JObject cell, int top, int column, int span, int width, List<Line> lines) in measured)
                        {
                            float topY = offsets[top];
                            float bottom = offsets[top + span];
                            // Cells that do not overlap the current slice are skipped.
                            if (bottom <= offset || topY >= end)
                            {
                                continue;
                            }

                            float left = bounds.Left + widths.Take(column).Sum();
                            float cellWidth = widths.Skip(column).Take(width).Sum();
                            // The border covers only the part of the cell inside this slice,
                            // shifted from table coordinates to the page cursor y.
                            pages[^1].Add(new Ink(null, null, Color.Gray, new System.Drawing.RectangleF(left, y + Math.Max(topY, offset) - offset, cellWidth, Math.Min(bottom, end) - Math.Max(topY, offset)), true));
                            // yy tracks line tops in table coordinates, starting 7 below the cell
                            // top.
                            float yy = topY + 7;
                            // The clip is inset by 1 horizontally and limited to the slice, so a
                            // line that straddles a slice edge is emitted on both pages and
                            // clipped on each.
                            System.Drawing.RectangleF bar = new(left + 1, y + Math.Max(topY, offset) - offset, cellWidth - 2, Math.Min(bottom, end) - Math.Max(topY, offset));
                            foreach (Line line in lines)
                            {
                                if (yy + line.Height > offset && yy < end)
                                {
                                    // The last line of a justified cell is drawn left-aligned.
                                    Emit(line, left + 7, y + yy - offset, cellWidth - 14, line == lines.LastOrDefault() && cell.Value<string>("align") == "justify" ? "left" : cell.Value<string>("align"), bar);
                                }

                                yy += line.Height;
                            }
                        }

                        y += end - offset;
                        offset = end;
                        // When table height remains after this slice, the rest continues on a new
                        // page.
                        if (offset < offsets[^1] - 0.1f)
                        {
                            NewPage();
                        }
                    }

                    // Leaves a 10-unit gap after the table.
                    y += 10;
                    continue;
                }

                // Paragraph indent is clamped between zero and a third of the printable width.
                float indent = Math.Clamp(block.Value<float?>("indent") ?? 0, 0, bounds.Width / 3);

                List<Line> blockLines = Lines(block["runs"] as Newtonsoft.Json.Linq.JArray ?? new Newtonsoft.Json.Linq.JArray(), bounds.Width - indent);
                foreach (Line line in blockLines)
                {
                    // A line that does not fit moves to a new page; a line taller than a page is
                    // still placed after the move, because NewPage on an empty page only resets y.
                    if (y + line.Height > bounds.Bottom)
                    {
                        NewPage();
                    }

                    // The last line of a justified paragraph is drawn left-aligned.
                    Emit(line, bounds.Left + indent, y, bounds.Width - indent, line == blockLines.LastOrDefault() && block.Value<string>("align") == "justify" ? "left" : block.Value<string>("align"));
                    y += line.Height;
                }

                y += 10;
            }

            return pages;

            // Shifts a line for center or right alignment, or spreads the leftover width over its
            // whitespace pieces when justifying. Width 400, line width 340 and 4 space pieces give
            // 15 extra each, and every later piece moves right by the extra added so far.
            void Emit(Line line, float left, float top, float width, string align = null, System.Drawing.RectangleF? clip = null)
            {
                float offset = align == "center" ? Math.Max(0, (width - line.Width) / 2) : align == "right" ? Math.Max(0, width - line.Width) : 0;
                // Lines ended by an explicit newline or the end of the runs have CanJustify false
                // and are never stretched.
                int spaces = line.CanJustify && align == "justify" ? line.Pieces.Count(p => string.IsNullOrWhiteSpace(p.Text)) : 0;
                float extra = spaces > 0 ? Math.Max(0, width - line.Width) / spaces : 0;
                float added = 0;
                foreach (Piece piece in line.Pieces)
                {
                    float spacing = string.IsNullOrWhiteSpace(piece.Text) ? extra : 0;
                    pages[^1].Add(new Ink(piece.Text, piece.Font, piece.Color, new System.Drawing.RectangleF(left + offset + piece.X + added, top, piece.Width + spacing, line.Height), false, clip, piece.Background));
                    added += spacing;
                }
            }

            // Wraps all runs into one list of lines. Piece X is measured from the line start, and
            // a line's height is the largest font height times its run's line factor. The first
            // line starts from the plain 11-point height, lines after a break from 1.2 times it.
            List<Line> Lines(Newtonsoft.Json.Linq.JArray source, float width)
            {
                List<Line> lines = new();
                List<Piece> pieces = new();
                float x = 0, height = font(11, FontStyle.Regular, null).GetHeight(graphics);
                foreach (Newtonsoft.Json.Linq.JObject run in source.OfType<Newtonsoft.Json.Linq.JObject>())
                {
                    // Missing style keys read as false, so a plain run gets FontStyle.Regular.
                    FontStyle style = (run.Value<bool>("bold") ? FontStyle.Bold : 0) | (run.Value<bool>("italic") ? FontStyle.Italic : 0) | (run.Value<bool>("underline") ? FontStyle.Underline : 0) | (run.Value<bool>("strike") ? FontStyle.Strikeout : 0);
                    Font f = font(run.Value<float?>("size") ?? 11, style, run.Value<string>("fontFamily"));
                    Color color = Color.Black;
                    Color background = Color.Transparent;
                    // The line factor defaults to 1.15 and is clamped to 1..3.
                    float lineFactor = Math.Clamp(run.Value<float?>("lineHeight") ?? 1.15f, 1, 3);
                    // ColorTranslator.FromHtml throws on strings it cannot parse; the empty catch
                    // keeps the transparent or black default instead.
                    try
                    {
                        string runBackground = run.Value<string>("backgroundColor");
                        if (!string.IsNullOrEmpty(runBackground))
                        {
                            background = ColorTranslator.FromHtml(runBackground);
                        }
                    }
                    catch { }
                    try
                    {
                        string value = run.Value<string>("color");
                        if (!string.IsNullOrEmpty(value))
                        {
                            color = ColorTranslator.FromHtml(value);
                        }
                    }
                    catch { }

                    // Carriage returns are removed so CRLF acts like LF. Tokens are a newline, a
                    // run of other whitespace or a run of non-whitespace: "a  b\nc" gives "a", "
                    // ", "b", a newline and "c".
                    foreach (System.Text.RegularExpressions.Match match in System.Text.RegularExpressions.Regex.Matches((run.Value<string>("text") ?? "").Replace("\r", ""), @"\n|[^\S\n]+|[^\s]+"))
                    {
                        string value = match.Value;
                        // An explicit newline closes the line without allowing justification.
                        if (value == "\n")
                        {
                            BreakLine(false);
                            continue;
                        }

                        float pieceWidth = MeasureString(value, f);
                        // A token that overflows starts a new line, unless the line is still
                        // empty.
                        if (x + pieceWidth > width && pieces.Count > 0)
                        {
                            BreakLine();
                        }

                        if (pieceWidth <= width)
                        {
                            // Whitespace at the start of a line is dropped, so wrapped lines do
                            // not begin with a gap.
                            if (x != 0 || !string.IsNullOrWhiteSpace(value))
                            {
                                pieces.Add(new Piece(value, f, color, x, pieceWidth, background));
                                x += pieceWidth;
                                height = Math.Max(height, f.GetHeight(graphics) * lineFactor);
                            }
                            continue;
                        }

                        // A token wider than the whole line is split into text elements, so
                        // surrogate pairs and combining marks stay together; these pieces use a
                        // 1.2 height factor instead of the run's factor.
                        var elements = StringInfo.GetTextElementEnumerator(value);
                        while (elements.MoveNext())
                        {
                            string part = elements.GetTextElement();
                            float partWidth = MeasureString(part, f);
                            if (x + partWidth > width && pieces.Count > 0)
                            {
                                BreakLine();
                            }

                            pieces.Add(new Piece(part, f, color, x, partWidth, background));
                            x += partWidth;
                            height = Math.Max(height, f.GetHeight(graphics) * 1.2f);
                        }
                    }
                }
                // Flushes the last pieces; an empty run list still yields one empty line, so an
                // empty paragraph or cell takes height.
                if (pieces.Count > 0 || lines.Count == 0)
                {
                    BreakLine(false);
                }

                return lines;

                // The Line takes the current pieces list and a new list is started, so no two
                // lines share a list.
                void BreakLine(bool justify = true)
                {
                    lines.Add(new Line(pieces, height, x, justify));
                    pieces = new List<Piece>();
                    x = 0;
                    height = font(11, FontStyle.Regular, null).GetHeight(graphics) * 1.2f;
                }
            }

            // Measures with the same flags used for drawing; MeasureTrailingSpaces gives
            // whitespace pieces a real width, and NoWrap with int.MaxValue keeps the result on one
            // line.
            float MeasureString(string text, Font f)
            {
                using StringFormat format = (StringFormat)StringFormat.GenericTypographic.Clone();
                format.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces | StringFormatFlags.NoWrap;
                SizeF size = graphics.MeasureString(text, f, int.MaxValue, format);
                return size.Width;
            }
        }

        private sealed record Run(
            string Text,
            float Size,
            FontStyle Style,
            Color Color);

        /// <summary>
        /// A measured fragment of text; X is its offset from the line start.
        /// </summary>
        private sealed record Piece(
            string Text,
            Font Font,
            Color Color,
            float X,
            float Width,
            Color Background);

        /// <summary>
        /// Width is the x reached when the line was closed, the sum of its piece widths.
        /// </summary>
        private sealed record Line(
            List<Piece> Pieces,
            float Height,
            float Width,
            bool CanJustify);

        /// <summary>
        /// One drawing instruction in page coordinates. Border items draw only a gray outline;
        /// others draw Text at Bounds, under an optional clip and over an optional background fill.
        /// </summary>
        private sealed record Ink(
            string Text,
            Font Font,
            Color Color,
            System.Drawing.RectangleF Bounds,
            bool Border = false,
            System.Drawing.RectangleF? Clip = null,
            Color? Background = null);
    }
}
