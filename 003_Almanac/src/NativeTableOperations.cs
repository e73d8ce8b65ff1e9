/*
 * Edits in place a table stored as JSON nodes (rows, then cells, under "content"; spans in
 * "attrs"). It can merge the selected cell with its right or lower neighbour, split it into single
 * cells, or delete its row or column. Cells are first placed on a grid, the action edits that
 * list, and the rows are then rebuilt from it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
namespace Almanac;
internal static class NativeTableOperations
{
    internal static void Apply(JObject table, JObject selected, string action)
    {
        var rows = (table["content"] as JArray ?? []).OfType<JObject>().ToArray();
        var cells = new List<Cell>(); var occupied = new HashSet<(int,int)>();
        // Each cell takes the first column in its row not covered by an earlier rowspan. Rowspan
        // is clamped to the rows left, and colspan to 1..20. For example, a rowspan-2 cell at
        // (0,0) pushes row 1's first cell to column 1.
        for (int r=0;r<rows.Length;r++)
        { int c=0; foreach (var cell in (rows[r]["content"] as JArray ?? []).OfType<JObject>()) { while(occupied.Contains((r,c))) c++; int rs=Math.Clamp(cell["attrs"]?.Value<int?>("rowspan")??1,1,Math.Max(1,rows.Length-r)); int cs=Math.Clamp(cell["attrs"]?.Value<int?>("colspan")??1,1,20); cells.Add(new(cell,r,c,rs,cs)); for(int rr=r;rr<r+rs;rr++) for(int cc=c;cc<c+cs;cc++) occupied.Add((rr,cc)); c+=cs; } }
        // Only the very same JObject instance counts as selected; otherwise nothing changes.
        var active = cells.FirstOrDefault(c=>ReferenceEquals(c.Node,selected)); if (active is null) return;
        int columns = Math.Max(1, cells.Select(c=>c.Column+c.Columns).DefaultIfEmpty(1).Max()); int tableRows = rows.Length;
        // The neighbour must start just past the active cell and match its row or column span; its
        // content is appended, and the spans add.
        if(action is "mergeRight" or "mergeDown") { bool right=action=="mergeRight"; var other=cells.FirstOrDefault(c=>right?c.Column==active.Column+active.Columns&&c.Row==active.Row&&c.Rows==active.Rows:c.Row==active.Row+active.Rows&&c.Column==active.Column&&c.Columns==active.Columns); if(other is null)return; var content=active.Node["content"] as JArray ?? new JArray(); foreach(var child in other.Node["content"] as JArray ?? []) content.Add(child.DeepClone()); active.Node["content"]=content; cells.Remove(other); cells[cells.IndexOf(active)]=active with{Rows=right?active.Rows:active.Rows+other.Rows,Columns=right?active.Columns+other.Columns:active.Columns}; }
        else if(action=="split") { cells.Remove(active); for(int r=active.Row;r<active.Row+active.Rows;r++) for(int c=active.Column;c<active.Column+active.Columns;c++) cells.Add(new(r==active.Row&&c==active.Column?active.Node:Empty(),r,c,1,1)); }
        else if(action is "row" or "column") { bool row=action=="row"; int at=row?active.Row:active.Column; if(row?tableRows<=1:columns<=1)return; var next=new List<Cell>(); foreach(var c in cells){int start=row?c.Row:c.Column,span=row?c.Rows:c.Columns; if(at>=start&&at<start+span) {if(span!=1) next.Add(row?c with{Rows=c.Rows-1}:c with{Columns=c.Columns-1});} else next.Add(start<=at?c:row?c with{Row=c.Row-1}:c with{Column=c.Column-1});} cells=next; if(row) tableRows--;}
        // The cells are written back row by row, ordered by column, with their current spans and
        // no colwidth. This also happens for an unrecognised action.
        var tableContent=new JArray(); for(int r=0;r<tableRows;r++){var rowContent=new JArray();foreach(var c in cells.Where(c=>c.Row==r).OrderBy(c=>c.Column)){var attrs=c.Node["attrs"] as JObject ?? new JObject();attrs["rowspan"]=c.Rows;attrs["colspan"]=c.Columns;attrs.Remove("colwidth");c.Node["attrs"]=attrs;rowContent.Add(c.Node.DeepClone());}tableContent.Add(new JObject{["type"]="tableRow",["content"]=rowContent});}
        table["content"]=tableContent;
    }
    /// <summary>
    /// Blank cell with one empty paragraph, filling positions that a split uncovers.
    /// </summary>
    private static JObject Empty()=>new(){["type"]="tableCell",["content"]=new JArray(new JObject{["type"]="paragraph"})};
    private sealed record Cell(JObject Node,int Row,int Column,int Rows,int Columns);
}
