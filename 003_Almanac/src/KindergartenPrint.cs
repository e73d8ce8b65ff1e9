/*
 * Prints any list of kindergarten records as plain text. Each row becomes a header line, one
 * "label: value" line for each field in the definition, and a blank separator, and all of these go
 * into one list before printing starts. The PrintPage handler walks that list with a shared line
 * index and character offset. A long line can therefore break across pages and continue at the
 * character where it stopped.
 */
using System.Linq;
using System.Drawing;
using System.Drawing.Printing;
using System.Runtime.Versioning;
using Newtonsoft.Json.Linq;

namespace Almanac;

[SupportedOSPlatform("windows")]
public static class KindergartenPrint
{
    public static void Print(string institution,string title,JObject definition,IReadOnlyList<JObject> rows,Func<string,string> translate,nint owner,string? printer=null)
    {
        if(rows.Count==0) throw new InvalidOperationException(translate("Нема записи за печатење."));
        var lines=new List<string>();
        foreach(var row in rows)
        {
            lines.Add($"#{row["id"]} · {translate("Ревизија")}: {row["revision"]} · {translate("Статус")}: {row["state"]}");
            foreach(var f in definition["fields"]!.OfType<JObject>())
                lines.Add($"{translate(f.Value<string>("mk")!)}: {row["fields"]?[f.Value<string>("key")!]}");
            lines.Add("");
        }
        using var document=new PrintDocument{DocumentName=institution+" - "+title,PrintController=new StandardPrintController()};
        // With no name given, PrinterSettings keeps the system default printer.
        if(!string.IsNullOrWhiteSpace(printer)) document.PrinterSettings.PrinterName=printer;
        if(!document.PrinterSettings.IsValid) throw new InvalidOperationException(translate("Нема достапен печатач."));
        document.DefaultPageSettings.Margins=new Margins(60,60,60,60);
        using var font=new Font("Segoe UI",10); using var headingFont=new Font("Segoe UI",14,FontStyle.Bold); using var pen=new Pen(Color.Black,.5f);
        int index=0,offset=0,page=0;
        document.PrintPage+=(_,e)=>
        {
            var g=e.Graphics!; g.PageUnit=GraphicsUnit.Display; g.TextRenderingHint=System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit;
            var m=e.MarginBounds; float y=m.Top; page++;
            g.DrawString(institution+"\n"+title,headingFont,Brushes.Black,new RectangleF(m.Left,y,m.Width,64)); y+=70;
            g.DrawLine(pen,m.Left,y,m.Right,y); y+=12;
            int maxY=m.Bottom-38;
            using var format=new StringFormat(StringFormat.GenericDefault){Trimming=StringTrimming.None};
            while(index<lines.Count&&y<maxY)
            {
                // The offset is nonzero only when the previous page cut this line part way
                // through.
                string text=lines[index].Substring(offset);
                // Blank separator lines just move down by one line height.
                if(text.Length==0) { y+=font.GetHeight(g); index++;offset=0;continue;}
                var size=new SizeF(m.Width,maxY-y);
                // chars tells how much text fits in the height that is left. A partial fit is
                // drawn here, and the offset carries the rest to the next page.
                var measured=g.MeasureString(text,font,size,format,out int chars,out int _);
                // Zero means not even one line fits, so the rest waits for the next page.
                if(chars==0) break;
                g.DrawString(text.Substring(0,chars),font,Brushes.Black,new RectangleF(m.Left,y,m.Width,size.Height),format);
                y+=measured.Height+5; offset+=chars;
                if(offset>=lines[index].Length) {index++;offset=0;}
            }
            g.DrawLine(pen,m.Left,m.Bottom-30,m.Right,m.Bottom-30);
            g.DrawString($"{translate("Страница")} {page} · {AlmanacValues.WireDate(AlmanacValues.Today)}",font,Brushes.Black,m.Left,m.Bottom-24);
            e.HasMorePages=index<lines.Count;
        };
        document.Print();
    }
}
