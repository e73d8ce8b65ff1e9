/*
 * Edits a JSON block document as a stack of WinUI blocks, and in lesson mode also shows it as an
 * outline list with a live preview. On load, each JSON block is turned by AddBlock into a view
 * plus a reader function; the Document property calls every reader in order to rebuild the JSON.
 * Paragraphs and headings are RichEditBoxes. Tables, lists and cells contain nested instances of
 * this same editor, which forward changes, focus and media requests up to their parent. Every edit
 * goes through Mark, which recomputes Document, updates the dirty flag, the outline labels, the
 * preview timer and a bounded undo history, then raises Changed.
 */
using Microsoft.UI.Dispatching;
using Microsoft.UI.Input;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using TranslateX;
using Windows.Media.Core;
using Windows.Storage.Streams;
using Windows.UI;
using Colors = Microsoft.UI.Colors;
namespace Almanac;
/// <summary>
/// A StackPanel subclass: the tool rows, the block stack and, in outline mode, the three-column
/// lesson layout are added as its children.
/// </summary>
sealed class NativeDocumentEditor:Microsoft.UI.Xaml.Controls.StackPanel{
/// <summary>
/// Kept so that RestoreHistory rebuilds blocks with the same read-only setting the constructor
/// used.
/// </summary>
readonly bool _readOnly;
/// <summary>
/// Serialized JSON of the last saved state; Dirty is true whenever the current Document serializes
/// to a different string.
/// </summary>
string _savedDocument="";
/// <summary>
/// Undo snapshots, oldest first, capped at 100 entries by CaptureHistory; _historyAt indexes the
/// snapshot currently shown.
/// </summary>
readonly List<JObject>_history=[];
int _historyAt;
/// <summary>
/// Maps a lessonKind attribute to the caption shown above the block, in the outline and in preview
/// callouts; kinds not listed get no caption.
/// </summary>
static readonly Dictionary<string,string>LessonBlockLabels=new(){["definition"]="Дефиниција",["example"]="Пример",["question"]="Прашање",["note"]="Забелешка",["formula"]="Формула",["exercise"]="Задача со променливи"};
/// <summary>
/// Maps block types to outline and preview labels; AddOutlineEntry checks it only after
/// LessonBlockLabels.
/// </summary>
static readonly Dictionary<string,string>LessonTypes=new(){["heading"]="Наслов",["subtitle"]="Поднаслов",["paragraph"]="Текст",["table"]="Табела",["bulletList"]="Листа",["orderedList"]="Нумерирана листа",["lessonImage"]="Слика",["lessonVideo"]="Видео",["pageBreak"]="Нова страница"};
readonly LanguageX _language;
/// <summary>
/// Each paragraph or heading box maps to its own JSON node; the indent and paragraph-style tools
/// change that node's attrs in place, and the reader later clones them.
/// </summary>
readonly Dictionary<RichEditBox,JObject>_paragraphs=[];
/// <summary>
/// Line spacing set on a box, written back as the lineHeight style attribute; boxes without an
/// entry are written as 1.15.
/// </summary>
readonly Dictionary<RichEditBox,float>_lineHeights=[];
readonly StackPanel _blocks=new(){Spacing=12};
/// <summary>
/// One entry per top-level block, in display order; the order must match _blocks.Children and, in
/// outline mode, _lessonElements.Items, because moves and selection use shared indices.
/// </summary>
readonly List<(FrameworkElement View,Func<JObject>Read)>_readers=[];
/// <summary>
/// Child editors inside tables and lists; used by Owner to find which editor owns a focused box,
/// and to pass on ResolveMediaAsync.
/// </summary>
readonly List<NativeDocumentEditor>_nested=[];
/// <summary>
/// Boxes whose formatting was changed by a tool; their readers rebuild the content from the box
/// even when the plain text still matches what was loaded.
/// </summary>
readonly HashSet<RichEditBox>_formatted=[];
/// <summary>
/// The box that last got focus, in this editor or any nested one; toolbar actions apply to its
/// selection and do nothing while it is null.
/// </summary>
RichEditBox?_active;
/// <summary>
/// While true, Mark returns at once, so loading or restoring blocks does not record history, set
/// Dirty or raise Changed.
/// </summary>
bool _loading;
Func<string,Task<LessonMediaPreview?>>? _resolveMedia;
/// <summary>
/// Field definitions keyed by field key; the same dictionary instance is passed to nested editors,
/// so a field found in any cell is known to all of them.
/// </summary>
readonly Dictionary<string,JObject>_fields;
readonly bool _compact;
readonly bool _lessonMode;
ListView?_lessonElements;
StackPanel?_lessonPreview;
/// <summary>
/// Latest document waiting to be drawn in the preview; it is cleared after each render.
/// </summary>
JObject? _pendingLessonPreview;
/// <summary>
/// One-shot 250 ms timer, restarted on every update, so a burst of edits renders the preview only
/// once.
/// </summary>
DispatcherQueueTimer? _lessonPreviewTimer;
string T(string text)=>KindergartenService.Translate(text,_language);
internal event System.EventHandler? Changed;
internal event System.EventHandler<string>? MediaRequested;
internal bool Dirty{get;private set;}
/// <summary>
/// Setting this also sets it on every nested editor that exists now; editors created later copy it
/// when they are made.
/// </summary>
internal Func<string,Task<LessonMediaPreview?>>? ResolveMediaAsync{get=>_resolveMedia;set{_resolveMedia=value;foreach(var n in _nested)n.ResolveMediaAsync=value;}}
/// <summary>
/// lessonOutline builds the three-column outline layout and puts the toolbar and blocks in its
/// centre panel; compact (used for table cells) leaves out the toolbar and the per-block move
/// controls.
/// </summary>
internal NativeDocumentEditor(JObject document,LanguageX language,bool readOnly=false,bool compact=false,Dictionary<string,JObject>? fields=null,bool lessonMode=false,bool lessonOutline=false){
// _loading is set before any block is added, so the Mark calls made during construction have no
// effect.
_language=language;_compact=compact;_lessonMode=lessonMode;_fields=fields??[];Spacing=12;_readOnly=readOnly;_loading=true;
// Every later child goes into host: the editor panel returned by CreateLessonOutline, or this
// panel itself.
var host=lessonOutline?CreateLessonOutline(readOnly):this;
if(!readOnly&&!compact){var tools=new FlowPanel{Spacing=6};
// Each toolbar button runs its action, flags the active box as formatted so its reader
// re-serializes it, then calls Mark.
void tool(string label,Action action){var b=EditorButton(label);b.Click+=(_,_)=>{action();if(_active!=null)_formatted.Add(_active);Mark();};tools.Children.Add(b);}
// Underline has no Toggle, so it switches between None and Single by reading the current value.
tool("Задебелено",()=>{if(_active!=null)_active.Document.Selection.CharacterFormat.Bold=FormatEffect.Toggle;});tool("Курзив",()=>{if(_active!=null)_active.Document.Selection.CharacterFormat.Italic=FormatEffect.Toggle;});tool("Прецртано",()=>{if(_active!=null)_active.Document.Selection.CharacterFormat.Strikethrough=FormatEffect.Toggle;});tool("Подвлечено",()=>{if(_active!=null)_active.Document.Selection.CharacterFormat.Underline=_active.Document.Selection.CharacterFormat.Underline==UnderlineType.None?UnderlineType.Single:UnderlineType.None;});
// Size, colour and font pickers apply only while a box is active; a selection made with no active
// box is ignored.
var sizes=new ComboBox{Width=90,PlaceholderText=T("Големина")};foreach(var s in new[]{8,9,10,11,12,14,16,18,20,24,28,32,36,48})sizes.Items.Add(s);sizes.SelectionChanged+=(_,_)=>{if(_active!=null&&sizes.SelectedItem is int s){_active.Document.Selection.CharacterFormat.Size=s;_formatted.Add(_active);Mark();}};tools.Children.Add(sizes);
var colors=new ComboBox{PlaceholderText=T("Боја"),MinWidth=100};foreach(var (name,color)in new[]{("Црна",Colors.Black),("Црвена",Colors.DarkRed),("Сина",Colors.DarkBlue),("Зелена",Colors.DarkGreen)})colors.Items.Add(new ComboBoxItem{Content=T(name),Tag=color});colors.SelectionChanged+=(_,_)=>{if(_active!=null&&colors.SelectedItem is ComboBoxItem item){_active.Document.Selection.CharacterFormat.ForegroundColor=(Color)item.Tag;_formatted.Add(_active);Mark();}};tools.Children.Add(colors);
var family=new ComboBox{PlaceholderText=T("Фонт"),MinWidth=140};foreach(var name in new[]{"Arial","Calibri","Times New Roman","Georgia","Verdana"})family.Items.Add(name);family.SelectionChanged+=(_,_)=>{if(_active!=null&&family.SelectedItem is string name){_active.Document.Selection.CharacterFormat.Name=name;_formatted.Add(_active);Mark();}};tools.Children.Add(family);
// Only absolute https URIs are applied. The link is stored in double quotes, and the reader
// removes them again with Trim('"').
var link=new TextBox{PlaceholderText="https://",Width=200};tools.Children.Add(link);tool("Врска",()=>{if(_active!=null&&Uri.TryCreate(link.Text.Trim(),UriKind.Absolute,out var uri)&&uri.Scheme=="https")_active.Document.Selection.Link="\""+uri.AbsoluteUri+"\"";});
foreach(var(label,align)in new[]{("Лево",ParagraphAlignment.Left),("Средина",ParagraphAlignment.Center),("Десно",ParagraphAlignment.Right),("Порамни",ParagraphAlignment.Justify)})tool(label,()=>{if(_active!=null)_active.Document.Selection.ParagraphFormat.Alignment=align;});
// In outline mode the block-insert buttons are left out, because the outline column has its own;
// the advanced tools go into a flyout, and a symbol row is added.
if(!lessonOutline){tool("Пасус",()=>AddBlock(CreateBlock("paragraph")));tool("Наслов",()=>AddBlock(CreateBlock("heading")));tool("Листа",()=>AddBlock(CreateBlock("bulletList")));tool("Нумерирана листа",()=>AddBlock(CreateBlock("orderedList")));tool("Табела",()=>AddBlock(CreateBlock("table")));tool("Нова страница",()=>AddBlock(CreateBlock("pageBreak")));tool("Слика",()=>MediaRequested?.Invoke(this,"lessonImage"));tool("Видео",()=>MediaRequested?.Invoke(this,"lessonVideo"));} host.Children.Add(tools);if(lessonOutline){var advancedTools=new FlowPanel{Spacing=6,MaxWidth=480};AddAdvancedTools(advancedTools);var advanced=EditorButton("Форматирање");advanced.Flyout=new Flyout{Content=advancedTools};tools.Children.Add(advanced);
// Symbol buttons replace the active selection; the box's own TextChanged handler then notices the
// text change and calls Mark.
var symbols=new FlowPanel{Spacing=4};foreach(var symbol in new[]{"·","τ","√","≤","≥","≠","∞","π","±","×","÷"}){var button=new Button{Content=symbol};button.Click+=(_,_)=>_active?.Document.Selection.SetText(TextSetOptions.None,symbol);symbols.Children.Add(button);}host.Children.Add(symbols);
}else AddAdvancedTools(tools);}
// Each block is cloned before it is added, so edits never change the caller's JObject. An empty
// non-outline document gets one empty paragraph, so there is always somewhere to type. The first
// Document built becomes both the saved state and history entry zero.
host.Children.Add(_blocks);_loading=true;foreach(var node in (document["content"]as JArray??[]).OfType<JObject>())AddBlock((JObject)node.DeepClone(),readOnly);if(_readers.Count==0&&!lessonOutline)AddBlock(new(){["type"]="paragraph"},readOnly);if(_lessonElements!=null&&_readers.Count>0)_lessonElements.SelectedIndex=0;_loading=false;var initial=Document;_savedDocument=initial.ToString();_history.Add(initial);UpdateOutlineLabels(initial);}
/// <summary>
/// Id of the lesson whose document this is; set once a new lesson has been saved.
/// </summary>
internal long LessonId{get;set;}
/// <summary>
/// Takes the current Document as the new baseline for Dirty; it does not change the undo history.
/// </summary>
internal void MarkSaved(){_savedDocument=Document.ToString();Dirty=false;}
/// <summary>
/// Registers the field first, so that the reader later turns the inserted {{key}} text back into a
/// contractField node (in lesson mode, unknown keys stay plain text). With no active box, a new
/// paragraph holding the field node is added instead.
/// </summary>
internal void InsertField(string key,string label){_fields[key]=new(){["key"]=key,["label"]=label};if(_active!=null)_active.Document.Selection.SetText(TextSetOptions.None,"{{"+key+"}}");else AddBlock(new(){["type"]="paragraph",["content"]=new JArray(new JObject{["type"]="contractField",["attrs"]=_fields[key].DeepClone()})},false);Mark();}
/// <summary>
/// Each inline item is inserted at the running offset "start", and its marks are applied to exactly
/// that range. Inserted text takes the format of the text before it, so the range is first reset to
/// the empty box's format. The order of insert, format, then advance start keeps the ranges
/// aligned. Hard breaks count as one character and fields as their full {{key}} text. Indent is a
/// level count, 45.35 px per level. Colours that fail to parse are ignored.
/// </summary>
internal void AddBlock(JObject node,bool readOnly=false){var box=new StackPanel{Spacing=7};var type=node.Value<string>("type")??"paragraph";Func<JObject>reader;var lessonKind=node["attrs"]?.Value<string>("lessonKind");if(lessonKind=="exercise")reader=BuildExerciseBlock(box,node,readOnly);else if(type is"paragraph"or"heading"){if(lessonKind is not null&&LessonBlockLabels.TryGetValue(lessonKind,out var title))box.Children.Add(new TextBlock{Text=T(title),FontWeight=Microsoft.UI.Text.FontWeights.SemiBold});var editor=new RichEditBox{MinHeight=type=="heading"||lessonKind=="formula"?50:90,TextWrapping=TextWrapping.Wrap,FontFamily=new(lessonKind=="formula"?"Cambria Math":"Arial"),FontSize=type=="heading"||lessonKind=="formula"?21:15,Foreground=new SolidColorBrush(Colors.Black),Background=new SolidColorBrush(Colors.White)};_paragraphs[editor]=node;editor.Margin=new((node["attrs"]?.Value<int?>("indent")??0)*45.35,0,0,0);var contents=(node["content"]as JArray??[]).OfType<JObject>().ToArray();var plain=editor.Document.GetRange(0,0).CharacterFormat.GetClone();int start=0;foreach(var item in contents){var itemType=item.Value<string>("type");var text=itemType=="contractField"?"{{"+item["attrs"]?.Value<string>("key")+"}}":itemType=="hardBreak"?"\n":item.Value<string>("text")??"";if(itemType=="contractField"&&item["attrs"]is JObject field)_fields[field.Value<string>("key")!]=(JObject)field.DeepClone();editor.Document.GetRange(start,start).SetText(TextSetOptions.None,text);var format=editor.Document.GetRange(start,start+text.Length).CharacterFormat;format.SetClone(plain);foreach(var mark in(item["marks"]as JArray??[]).OfType<JObject>()){switch(mark.Value<string>("type")){case"bold":format.Bold=FormatEffect.On;break;case"italic":format.Italic=FormatEffect.On;break;case"underline":format.Underline=UnderlineType.Single;break;case"strike":format.Strikethrough=FormatEffect.On;break;case"link":var href=mark["attrs"]?.Value<string>("href");if(!string.IsNullOrEmpty(href))editor.Document.GetRange(start,start+text.Length).Link="\""+href+"\"";break;case"textStyle":var background=mark["attrs"]?.Value<string>("backgroundColor");if(!string.IsNullOrEmpty(background))try{var bg=System.Drawing.ColorTranslator.FromHtml(background);format.BackgroundColor=Color.FromArgb(bg.A,bg.R,bg.G,bg.B);}catch{}
// A valid positive lineHeight applies multiple-line spacing and is recorded in _lineHeights, so
// saving writes the same value back out.
if(float.TryParse(mark["attrs"]?.Value<string>("lineHeight"),NumberStyles.Float,CultureInfo.InvariantCulture,out var line)&&line>0){editor.Document.Selection.ParagraphFormat.SetLineSpacing(LineSpacingRule.Multiple,line);_lineHeights[editor]=line;}
// Only the number is taken from fontSize, so "12pt" becomes 12; a value with no digits leaves the
// size unchanged.
if(float.TryParse(Regex.Match(mark["attrs"]?.Value<string>("fontSize")??"","[\\d.]+").Value,NumberStyles.Float,CultureInfo.InvariantCulture,out var size))format.Size=size;var fontFamily=mark["attrs"]?.Value<string>("fontFamily");if(!string.IsNullOrEmpty(fontFamily))format.Name=fontFamily;
// Colours go through System.Drawing's HTML parser, so both names and #RRGGBB work; a value that
// fails to parse leaves the colour unchanged.
var rgb=mark["attrs"]?.Value<string>("color");if(!string.IsNullOrEmpty(rgb))try{var drawing=System.Drawing.ColorTranslator.FromHtml(rgb);format.ForegroundColor=Color.FromArgb(drawing.A,drawing.R,drawing.G,drawing.B);}catch{}break;}}
// Example: a bold "Hi" followed by field "name" gives ranges 0–2, then 2–10 for "{{name}}", ending
// with start at 10.
start+=text.Length;}
// loadedText is the box text right after loading. changed becomes true on the first differing
// TextChanged and stays true, even if the text is later typed back. An unchanged, unformatted box
// returns its original node clone, which keeps attributes the box cannot show. Otherwise the text
// is walked one character at a time; the trailing paragraph mark is dropped so it does not become
// an extra break, and {{key}} text becomes a field node unless lesson mode does not know the key.
var paragraph=editor.Document.Selection.ParagraphFormat;var align=node["attrs"]?.Value<string>("textAlign");paragraph.Alignment=align is"center"?ParagraphAlignment.Center:align is"right"?ParagraphAlignment.Right:align is"justify"?ParagraphAlignment.Justify:ParagraphAlignment.Left;editor.Document.GetText(TextGetOptions.None,out var loadedText);editor.IsReadOnly=readOnly;bool changed=false;editor.GotFocus+=(_,_)=>{_active=editor;ActiveChanged?.Invoke(editor);};editor.TextChanged+=(_,_)=>{editor.Document.GetText(TextGetOptions.None,out var text);if(changed||text!=loadedText){changed=true;Mark();}};box.Children.Add(editor);reader=()=>{editor.Document.GetText(TextGetOptions.None,out var text);if(!changed&&!_formatted.Contains(editor)&&text==loadedText)return(JObject)node.DeepClone();if(text.EndsWith("\r"))text=text[..^1];var content=new JArray();int position=0;while(position<text.Length){var field=Regex.Match(text[position..],@"^\{\{([a-z][a-z0-9_]{0,70})\}\}");if(field.Success&&(!_lessonMode||_fields.ContainsKey(field.Groups[1].Value))){var key=field.Groups[1].Value;content.Add(new JObject{["type"]="contractField",["attrs"]=_fields.TryGetValue(key,out var existing)?existing.DeepClone():new JObject{["key"]=key}});position+=field.Length;continue;}
// Each \n or \r becomes its own hardBreak, so "a\r\rb" gives two breaks between the text nodes.
if((text[position]=='\n'||text[position]=='\r')){content.Add(new JObject{["type"]="hardBreak"});position++;continue;}
// Formatting is read from a one-character range at the current position, so marks are found per
// character before neighbouring characters are merged.
var format=editor.Document.GetRange(position,position+1).CharacterFormat;var marks=new JArray();if(format.Bold==FormatEffect.On)marks.Add(new JObject{["type"]="bold"});if(format.Italic==FormatEffect.On)marks.Add(new JObject{["type"]="italic"});if(format.Underline!=UnderlineType.None)marks.Add(new JObject{["type"]="underline"});if(format.Strikethrough==FormatEffect.On)marks.Add(new JObject{["type"]="strike"});
var css=format.ForegroundColor;
// Whenever the size is positive, a textStyle mark carries size, font, colour and line height; the
// background is left null when it is transparent or white. The next character joins the previous
// text node only when their marks are deeply equal, so "ab" in one style becomes a single node
// with text "ab".
if (format.Size>0) marks.Add (new JObject { ["type"]="textStyle",["attrs"]=new JObject { ["fontSize"]=$"{format.Size.ToString(CultureInfo.InvariantCulture)}pt",["fontFamily"]=format.Name,["color"]=$"#{css.R:X2}{css.G:X2}{css.B:X2}",["backgroundColor"]=format.BackgroundColor.A!=0&&format.BackgroundColor!=Colors.White?$"#{format.BackgroundColor.R:X2}{format.BackgroundColor.G:X2}{format.BackgroundColor.B:X2}":null,["lineHeight"]=_lineHeights.GetValueOrDefault(editor,1.15f).ToString(CultureInfo.InvariantCulture)} });var link=editor.Document.GetRange(position,position+1).Link?.Trim('"');if(!string.IsNullOrWhiteSpace(link))marks.Add(new JObject{["type"]="link",["attrs"]=new JObject{["href"]=link}});var character=text[position++].ToString();var previous=content.Last as JObject;if(previous?.Value<string>("type")=="text"&&JToken.DeepEquals(previous["marks"],marks))previous["text"]=previous.Value<string>("text")+character;else content.Add(new JObject{["type"]="text",["text"]=character,["marks"]=marks});}
// Alignment is read from the selection's paragraph format and merged into a clone of the original
// attrs, so attributes such as lessonKind and indent are kept.
var result=(JObject)node.DeepClone();result["content"]=content;var nodeAttrs=result["attrs"]as JObject??new();nodeAttrs["textAlign"]=editor.Document.Selection.ParagraphFormat.Alignment==ParagraphAlignment.Center?"center":editor.Document.Selection.ParagraphFormat.Alignment==ParagraphAlignment.Right?"right":editor.Document.Selection.ParagraphFormat.Alignment==ParagraphAlignment.Justify?"justify":"left";result["attrs"]=nodeAttrs;return result;};}
else if(type=="table"){var table=(JObject)node.DeepClone();var grid=new Grid{ColumnSpacing=2,RowSpacing=2};box.Children.Add(grid);var cells=new List<(JObject Node,NativeDocumentEditor Editor)>();JObject? selectedCell=null;
// Copies each cell editor's current content back into the table JSON. It must run before any
// structural change or read, because refresh rebuilds every cell from the JSON and would lose
// unsynced edits.
void syncCells(){foreach(var(cell,nested)in cells)cell["content"]=nested.Document["content"]!.DeepClone();}
// Rebuilds the grid from the table JSON. Old cell editors are removed from _nested first, so Owner
// and media updates never reach discarded views. occupied holds the slots covered by earlier row
// spans: if row 0's first cell has rowspan 2, slots (0,0) and (1,0) are taken, and row 1's first
// cell lands in column 1. colspan is clamped to 1–20 and rowspan to the rows that remain.
void refresh(){foreach(var cell in cells)_nested.Remove(cell.Editor);selectedCell=null;grid.Children.Clear();grid.ColumnDefinitions.Clear();grid.RowDefinitions.Clear();cells.Clear();var occupied=new HashSet<(int,int)>();var rows=(table["content"]as JArray??[]).OfType<JObject>().ToArray();for(int i=0;i<rows.Length;i++)grid.RowDefinitions.Add(new RowDefinition{Height=GridLength.Auto});for(int i=0;i<rows.Length;i++){int column=0;foreach(var cell in(rows[i]["content"]as JArray??[]).OfType<JObject>()){while(occupied.Contains((i,column)))column++;int width=Math.Clamp(cell["attrs"]?.Value<int?>("colspan")??1,1,20);int height=Math.Clamp(cell["attrs"]?.Value<int?>("rowspan")??1,1,Math.Max(1,rows.Length-i));
while(grid.ColumnDefinitions.Count<column+width)grid.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});
// colwidth values become star weights, so widths [100,200] give the two spanned columns a 1:2
// share; invalid or non-positive values keep the default 1*.
if(cell["attrs"]?["colwidth"] is JArray widths)for(int w=0;w<Math.Min(width,widths.Count);w++)if(double.TryParse(widths[w]?.ToString(),NumberStyles.Float,CultureInfo.InvariantCulture,out var value)&&value>0)grid.ColumnDefinitions[column+w].Width=new(value,GridUnitType.Star);
// Each cell is a compact nested editor sharing the same field dictionary; its Changed calls this
// editor's Mark, so cell edits reach the top-level dirty flag and history.
var nested=new NativeDocumentEditor(new(){["type"]="doc",["content"]=cell["content"]?.DeepClone()??new JArray()},_language,readOnly,true,_fields,_lessonMode){Changed=(_,_)=>Mark()};
                    // Focusing a box in a cell records that cell as the target of the table tools
                    // and passes the box up as active.
                    void activeForCell(RichEditBox editor){selectedCell=cell;_active=editor;ActiveChanged?.Invoke(editor);nested._formatted.Add(editor);}
                    nested.ActiveChanged += activeForCell;nested.ResolveMediaAsync=ResolveMediaAsync;_nested.Add(nested);cells.Add((cell,nested));
// The border uses the computed grid position and span; the cell editor is its child.
var border=new Border{BorderBrush=(Brush)Application.Current.Resources["CardStrokeColorDefaultBrush"],BorderThickness=new(1),Padding=new(5),Child=nested};Grid.SetRow(border,i);Grid.SetColumn(border,column);Grid.SetColumnSpan(border,width);Grid.SetRowSpan(border,height);grid.Children.Add(border);
// Every slot this cell covers is marked taken, and the column moves past its full width.
for(int r=i;r<i+height;r++)for(int c=column;c<column+width;c++)occupied.Add((r,c));column+=width;}}}refresh();
// A new row gets as many empty cells as the grid has columns (at least one); a new column adds one
// cell to the end of every row, whatever spans the rows already have.
if(!readOnly){var tools=new FlowPanel{Spacing=5};box.Children.Add(tools);AddTableTools(tools,table,()=>selectedCell,()=>syncCells(),()=>refresh());foreach(var(label,addRow)in new[]{("Додај ред",true),("Додај колона",false)}){var button=EditorButton(label);button.Click+=(_,_)=>{syncCells();var content=(table["content"]as JArray??[]);if(addRow)content.Add(new JObject{["type"]="tableRow",["content"]=new JArray(Enumerable.Range(0,Math.Max(1,grid.ColumnDefinitions.Count)).Select(_=>NewTableCell()))});else foreach(var row in content.OfType<JObject>())((JArray)row["content"]!).Add(NewTableCell());table["content"]=content;refresh();Mark();};tools.Children.Add(button);}}
// Reading a table syncs the cells first, then returns a clone, so later edits do not change the
// returned JSON.
reader=()=>{syncCells();return(JObject)table.DeepClone();};}
else if(type is"tableRow"or"listItem"or"tableCell"or"tableHeader"or"orderedList"or"bulletList"or"blockquote"){var children=new List<(JObject Node,NativeDocumentEditor Editor)>();
// Each child block is wrapped in its own one-block doc and given to a nested editor, which renders
// it through AddBlock again; a listItem therefore recurses until it reaches paragraphs. Media
// requests and focus changes are passed upward.
foreach(var child in(node["content"]as JArray??[]).OfType<JObject>()){var childNode=new JObject{["type"]="doc",["content"]=new JArray(child.DeepClone())};var nested=new NativeDocumentEditor(childNode,_language,readOnly,false,_fields,_lessonMode){Changed=(_,_)=>Mark()};_nested.Add(nested);nested.ResolveMediaAsync=ResolveMediaAsync;nested.MediaRequested+=(_,kind)=>MediaRequested?.Invoke(this,kind);nested.ActiveChanged+=(editor)=>{_active=editor;ActiveChanged?.Invoke(editor);nested._formatted.Add(editor);};children.Add((child,nested));box.Children.Add(new Border{BorderThickness=new(type.StartsWith("table")?1:0),BorderBrush=(Brush)Application.Current.Resources["CardStrokeColorDefaultBrush"],Padding=new(8),Child=nested});}
// A new item is tracked as a bare listItem whose editor holds a plain paragraph; the reader below
// wraps it into a proper listItem.
if(!readOnly&&(type is"bulletList"or"orderedList")){var add=EditorButton("Додај ставка");add.Click+=(_,_)=>{var childNode=new JObject{["type"]="paragraph"};var nested=new NativeDocumentEditor(new(){["type"]="doc",["content"]=new JArray(childNode)},_language,false,false,_fields,_lessonMode){Changed=(_,_)=>Mark()};_nested.Add(nested);nested.ResolveMediaAsync=ResolveMediaAsync;nested.MediaRequested+=(_,kind)=>MediaRequested?.Invoke(this,kind);nested.ActiveChanged+=(editor)=>{_active=editor;ActiveChanged?.Invoke(editor);nested._formatted.Add(editor);};children.Add((new JObject{["type"]="listItem"},nested));box.Children.Add(nested);Mark();};box.Children.Add(add);}
// For a loaded item, the nested doc's first block is already a listItem, so its content is used as
// it is. For an added item, the first block is a paragraph, so the content is wrapped in a new
// listItem node.
reader=()=>{var result=(JObject)node.DeepClone();result["content"]=new JArray(children.SelectMany(c=>c.Item1.Value<string>("type")=="listItem"&&c.Editor.Document["content"]?.First?["type"]?.ToString()!="listItem"?new[]{new JObject{["type"]="listItem",["content"]=c.Editor.Document["content"]}}:c.Editor.Document["content"]!.OfType<JObject>()));return result;};}
else{box.Children.Add(new TextBlock{Text=T(type=="pageBreak"?"Нова страница":type=="lessonImage"?"Слика":type=="lessonVideo"?"Видео":"Содржина"),TextWrapping=TextWrapping.Wrap});if(type is"lessonImage"or"lessonVideo"){var show=EditorButton("Отвори");box.Children.Add(show);show.Click+=async(_,_)=>{show.IsEnabled=false;try{var attachmentId=node["attrs"]?.Value<string>("attachmentId");if(!string.IsNullOrEmpty(attachmentId)){if(ResolveMediaAsync is null)return;var media=await ResolveMediaAsync(attachmentId);if(!box.IsLoaded){media.Stream.Dispose();return;}if(type=="lessonImage"){using IRandomAccessStream stream=media.Stream;var image=new BitmapImage();await image.SetSourceAsync(stream);box.Children.Add(new Image{Source=image,MaxHeight=400,Stretch=Microsoft.UI.Xaml.Media.Stretch.Uniform});}else{try{var source=MediaSource.CreateFromStream(media.Stream,media.ContentType);MediaPlayerElement? player=null;player=new(){Source=source,AreTransportControlsEnabled=true,Height=320};player.Unloaded+=(_,_)=>{player.Source=null;source.Dispose();media.Stream.Dispose();};box.Children.Add(player);}catch{media.Stream.Dispose();throw;}}
}else if(Uri.TryCreate(node["attrs"]?.Value<string>("src"),UriKind.Absolute,out var uri)&&uri.Scheme=="https"){box.Children.Add(type=="lessonImage"?new Image{Source=new BitmapImage(uri),MaxHeight=400,Stretch=Microsoft.UI.Xaml.Media.Stretch.Uniform}:new MediaPlayerElement{Source=MediaSource.CreateFromUri(uri),AreTransportControlsEnabled=true,Height=320});}else return;show.Visibility=Visibility.Collapsed;}catch(Exception ex){box.Children.Add(new TextBlock{Text=ex.Message,TextWrapping=TextWrapping.Wrap});}finally{show.IsEnabled=true;}};}
// Page breaks, media and unknown block types are written back unchanged. The open button only adds
// a viewer to the view. Resolved media streams are disposed if the block is no longer loaded,
// after an image is decoded, or when the video player unloads.
reader=()=>(JObject)node.DeepClone();}
// The container, not the inner box, is the view stored in _readers; move and remove actions look
// it up by reference.
var container=new StackPanel{Spacing=5};container.Children.Add(box);
// Per-block move and remove controls exist only outside compact and outline modes. A move swaps
// the entry in _readers and _blocks together so their indices stay aligned; a move past either end
// does nothing, and shift 0 removes the block.
if(!readOnly&&!_compact&&_lessonElements is null){var controls=new FlowPanel{Spacing=5};foreach(var(label,shift)in new[]{("Нагоре",-1),("Надолу",1),("Отстрани",0)}){var button=EditorButton(label);button.Click+=(_,_)=>{var index=_readers.FindIndex(r=>r.View==container);if(shift==0){_readers.RemoveAt(index);_blocks.Children.Remove(container);}else{var other=index+shift;if(other<0||other>=_readers.Count)return;var item=_readers[index];_readers.RemoveAt(index);_readers.Insert(other,item);_blocks.Children.Remove(container);_blocks.Children.Insert(other,container);}Mark();};controls.Children.Add(button);}container.Children.Add(controls);}
// A heading with level 3 is listed in the outline as a subtitle; Mark here is a no-op while
// loading.
_readers.Add((container,reader));_blocks.Children.Add(container);AddOutlineEntry(container,type is"heading"&&node["attrs"]?.Value<int?>("level")is 3?"subtitle":type,lessonKind);Mark();}
/// <summary>
/// Each table action needs a selected cell. It syncs the cell contents, lets NativeTableOperations
/// change the table JSON, then rebuilds the grid.
/// </summary>
void AddTableTools(Microsoft.UI.Xaml.Controls.Panel tools,JObject table,Func<JObject?>selected,Action capture,Action render){void run(string label,string action){var button=EditorButton(label);button.Click+=(_,_)=>{var cell=selected();if(cell is null)return;capture();NativeTableOperations.Apply(table,cell,action);render();Mark();};tools.Children.Add(button);}
// The width is clamped to 24–1200 and repeated once per spanned column, so 150 with colspan 2
// stores [150,150]; refresh then uses these values as star weights.
run("Избриши ред","row");run("Избриши колона","column");run("Спои со десната ќелија","mergeRight");run("Спои со долната ќелија","mergeDown");run("Раздели ќелија","split");var width=new NumberBox{Header=T("Ширина на колона (px)"),Minimum=24,Maximum=1200,Value=100,Width=160};tools.Children.Add(width);var apply=EditorButton("Примени ширина");apply.Click+=(_,_)=>{var cell=selected();if(cell is null||double.IsNaN(width.Value))return;capture();var attrs=(cell["attrs"]as JObject??new());attrs["colwidth"]=new JArray(Enumerable.Repeat((int)Math.Clamp(width.Value,24,1200),attrs.Value<int?>("colspan")??1));cell["attrs"]=attrs;render();Mark();};tools.Children.Add(apply);}
void AddAdvancedTools(Microsoft.UI.Xaml.Controls.Panel tools){void run(string label,Action action){var button=EditorButton(label);button.Click+=(_,_)=>action();tools.Children.Add(button);}
// Outline mode has its own undo and redo buttons in the centre column, so they are only added here
// without it.
if(_lessonElements==null){run("Врати",()=>RestoreHistory(-1));run("Повтори",()=>RestoreHistory(1));}
      // A colour that fails to parse changes nothing and moves focus back to the colour box.
      var highlight=new TextBox{Header=T("Боја на означување"),PlaceholderText="#FFFF00",Width=145};tools.Children.Add(highlight);run("Означи",()=>Formatting((editor,_)=>{try{var color=System.Drawing.ColorTranslator.FromHtml(highlight.Text);editor.Document.Selection.CharacterFormat.BackgroundColor=Color.FromArgb(color.A,color.R,color.G,color.B);}catch{highlight.Focus(FocusState.Programmatic);}}));
      var foreground=new TextBox{Header=T("Боја на текстот"),PlaceholderText="#000000",Width=145};tools.Children.Add(foreground);run("Примени боја",()=>Formatting((editor,_)=>{try{var color=System.Drawing.ColorTranslator.FromHtml(foreground.Text);editor.Document.Selection.CharacterFormat.ForegroundColor=Color.FromArgb(color.A,color.R,color.G,color.B);}catch{foreground.Focus(FocusState.Programmatic);}}));
      // The spacing is recorded on the owning editor, because the active box may belong to a
      // nested cell or list editor whose reader looks in its own _lineHeights.
      var spacing=new ComboBox{Header=T("Проред"),Width=100};foreach(var value in new[]{1f,1.15f,1.5f,2})spacing.Items.Add(value);spacing.SelectionChanged+=(_,_)=>{if(spacing.SelectedItem is float value)Formatting((editor,owner)=>{editor.Document.Selection.ParagraphFormat.SetLineSpacing(LineSpacingRule.Multiple,value);owner._lineHeights[editor]=value;});};tools.Children.Add(spacing);
      // Indent is clamped to 0–8 levels and written straight into the box's JSON node, so it
      // survives the reader's clone; for example, 8 plus one stays 8.
      foreach(var delta in new[]{-1,1})run(delta<0?"Намали вовлекување":"Зголеми вовлекување",()=>Formatting((editor,owner)=>{var node=owner._paragraphs[editor];var attrs=node["attrs"]as JObject??new();var indent=Math.Clamp((attrs.Value<int?>("indent")??0)+delta,0,8);attrs["indent"]=indent;node["attrs"]=attrs;editor.Margin=new(indent*45.35,0,0,0);}));
      // Paragraph style changes the node type and level, then sets the size and bold for all the
      // box's text: levels 1, 2 and 3 give 24, 18 and 14, and level 0 gives 11 with bold off.
      // Clear formatting resets the selection to black Arial 11, with 1.15 spacing and no link.
      var heading=new ComboBox{Header=T("Стил на пасус"),Width=150};foreach(var kind in new[]{0,1,2,3})heading.Items.Add(new ComboBoxItem{Content=T(kind==0?"Пасус":"Наслов")+(kind==0?"":" "+kind),Tag=kind});heading.SelectionChanged+=(_,_)=>{if(heading.SelectedItem is ComboBoxItem item)Formatting((editor,owner)=>{var kind=(int)item.Tag!;var node=owner._paragraphs[editor];node["type"]=kind==0?"paragraph":"heading";var attrs=node["attrs"]as JObject??new();attrs["level"]=kind;node["attrs"]=attrs;var range=editor.Document.GetRange(0,int.MaxValue);range.CharacterFormat.Size=kind==1?24:kind==2?18:kind==3?14:11;range.CharacterFormat.Bold=kind>0?FormatEffect.On:FormatEffect.Off;});};tools.Children.Add(heading);run("Исчисти форматирање",()=>Formatting((editor,owner)=>{var f=editor.Document.Selection.CharacterFormat;f.Bold=f.Italic=f.Strikethrough=FormatEffect.Off;f.Underline=UnderlineType.None;f.BackgroundColor=Colors.White;f.ForegroundColor=Colors.Black;f.Name="Arial";f.Size=11;editor.Document.Selection.Link="";owner._lineHeights[editor]=1.15f;editor.Document.Selection.ParagraphFormat.SetLineSpacing(LineSpacingRule.Multiple,1.15f);}));
      // Zoom scales only the block stack's rendering; the document and its sizes do not change.
      var zoom=new ComboBox{Header=T("Зголемување"),Width=100};foreach(var value in new[]{75,100,125,150,200})zoom.Items.Add(value);zoom.SelectedItem=100;zoom.SelectionChanged+=(_,_)=>{if(zoom.SelectedItem is int percent)_blocks.RenderTransform=new ScaleTransform{ScaleX=percent/100.0,ScaleY=percent/100.0};};tools.Children.Add(zoom);}
/// <summary>
/// Finds which editor owns the active box, because tool state (_lineHeights, _paragraphs,
/// _formatted) lives on that editor; if no owner is found, nothing happens.
/// </summary>
void Formatting(Action<RichEditBox,NativeDocumentEditor>action){var editor=_active;if(editor==null)return;var owner=Owner(editor);if(owner==null)return;action(editor,owner);owner._formatted.Add(editor);Mark();}
/// <summary>
/// Depth-first search: this editor first, then each nested editor in turn, taking the first match.
/// </summary>
NativeDocumentEditor? Owner(RichEditBox editor)=>_paragraphs.ContainsKey(editor)?this:_nested.Select(n=>n.Owner(editor)).FirstOrDefault(n=>n!=null);
/// <summary>
/// Document calls every reader in display order, so each call can run cell syncs and re-serialize
/// boxes. PlainText joins text, shows fields as {{key}} and breaks as \n, and adds a newline after
/// each paragraph or heading.
/// </summary>
internal JObject Document=>new JObject{["type"]="doc",["content"]=new JArray(_readers.Select(r=>r.Read()))};internal static string PlainText(JToken? node)=>node is JObject item?item.Value<string>("type")switch{"text"=>item.Value<string>("text")??"","contractField"=>"{{"+item["attrs"]?["key"]+"}}","hardBreak"=>"\n",_=>string.Join("",(item["content"]as JArray??[]).Select(PlainText))+(item.Value<string>("type")is"paragraph"or"heading"?"\n":"")}:"";
/// <summary>
/// The one path by which user changes reach the dirty flag, the outline labels, the history and
/// Changed.
/// </summary>
void Mark() {
    if (_loading) return;
    var current = Document;
    // Compares serialized JSON, so returning to the exact saved content clears Dirty again.
    Dirty=current.ToString()!=_savedDocument;
    UpdateOutlineLabels(current);
    CaptureHistory(current);
    Changed?.Invoke(this,EventArgs.Empty);
}

/// <summary>
/// Skips a snapshot equal to the current one, drops any redo entries beyond the current position,
/// then appends. Example: with 5 entries at index 2, a new edit removes entries 3 and 4 and leaves
/// 4 entries with the position at 3.
/// </summary>
void CaptureHistory(JObject current) {
    if (_history.Count>0&&JToken.DeepEquals(_history[_historyAt],current))return;
    if (_historyAt+1<_history.Count)_history.RemoveRange(_historyAt+1,_history.Count-_historyAt-1);
    _history.Add((JObject)current.DeepClone());
    // After trimming the oldest entry, the position is still set to the last index, so it remains
    // correct.
    if (_history.Count>100)_history.RemoveAt(0);
    _historyAt=_history.Count-1;
}

/// <summary>
/// Undo and redo rebuild every block from the snapshot, with _loading set so that AddBlock records
/// no history; the redo entries therefore remain.
/// </summary>
void RestoreHistory(int shift) {
    int desired=_historyAt+shift;
    if (desired<0||desired>=_history.Count)return;
    _historyAt=desired;
    _loading=true;
    // Remembers the outline selection, so the same position can be selected again after the
    // rebuild.
    int selected=_lessonElements?.SelectedIndex??-1;
    try {
        _lessonElements?.Items.Clear();
        // All per-box maps and the active box refer to views that are about to be discarded, so
        // they are cleared with the blocks.
        _blocks.Children.Clear();_readers.Clear();_nested.Clear();_paragraphs.Clear();_lineHeights.Clear();_formatted.Clear();_active=null;
        foreach(var node in (_history[desired]["content"]as JArray??[]).OfType<JObject>())AddBlock((JObject)node.DeepClone(),_readOnly);
        // The old selection is clamped into range, because the restored snapshot may have fewer
        // blocks.
        if(_lessonElements!=null&&_readers.Count>0)_lessonElements.SelectedIndex=Math.Clamp(selected,0,_readers.Count-1);
    } finally {_loading=false;}
    // Does the same work as Mark except CaptureHistory, because recording the restored state would
    // erase the redo branch.
    var document=Document;Dirty=document.ToString()!=_savedDocument;UpdateOutlineLabels(document);Changed?.Invoke(this,EventArgs.Empty);
}
/// <summary>
/// Raised when a box in this editor gets focus; parents subscribe to it to track the active box
/// across nesting levels.
/// </summary>
event Action<RichEditBox>? ActiveChanged;
/// <summary>
/// A cell must contain a paragraph so the nested editor has a box to type in.
/// </summary>
static JObject NewTableCell()=>new() {["type"]="tableCell",["content"]=new JArray(new JObject { ["type"]="paragraph" })};
/// <summary>
/// Builds a new empty block for a toolbar or outline kind. Any kind not listed becomes a paragraph
/// tagged with that lessonKind, so "definition" becomes a paragraph captioned as a definition. A
/// new table has 3 rows of 2 cells.
/// </summary>
static JObject CreateBlock(string kind)=>kind switch
{
"paragraph"=>new JObject { ["type"]="paragraph" },
"heading" or "subtitle"=>new JObject { ["type"]="heading",["attrs"]=new JObject { ["level"]=kind=="subtitle"?3:1 } },
"pageBreak"=>new JObject { ["type"]=kind },"bulletList" or "orderedList"=>new JObject { ["type"]=kind,["content"]=new JArray(new JObject { ["type"]="listItem",["content"]=new JArray(new JObject{["type"]="paragraph"}) }) },
"table"=>new JObject { ["type"]=kind,["content"]=new JArray(Enumerable.Range(0,3).Select(_=>new JObject{["type"]="tableRow",["content"]=new JArray(Enumerable.Range(0,2).Select(_=>new JObject{["type"]="tableCell",["content"]=new JArray(new JObject{["type"]="paragraph"})}))}))},
_=>new JObject { ["type"]="paragraph",["attrs"]=new JObject{["lessonKind"]=kind} }
};
/// <summary>
/// The question text is the node's plain text without trailing newlines; variables and answer
/// formula come from the node's attrs.
/// </summary>
Func<JObject>BuildExerciseBlock(Microsoft.UI.Xaml.Controls.StackPanel box,JObject node,bool readOnly){var attrs=node["attrs"]as JObject??new();var question=PlainText(node).TrimEnd('\n');box.Children.Add(new TextBlock{Text=T("Задача со променливи"),FontWeight=Microsoft.UI.Text.FontWeights.SemiBold});
// Read-only exercises show only the question and are written back unchanged.
if(readOnly){box.Children.Add(new TextBlock{Text=question,TextWrapping=TextWrapping.Wrap});return()=>(JObject)node.DeepClone();}
// Editing any field clears the stale preview and calls Mark. Generate runs the exercise once and
// shows the result in the language's culture; format, data, arithmetic and argument errors show a
// message instead.
var questionBox=new TextBox { Header=T("Текст на задачата"),Text=question,PlaceholderText="{{a}} + {{b}} = ?",AcceptsReturn=true,TextWrapping=TextWrapping.Wrap,MaxLength=12000 };var variablesBox=new TextBox { Header=T("Променливи и опсези"),Text=attrs.Value<string>("variables")??"",PlaceholderText="a=1..9; b=2..8",MaxLength=1000 };var answerBox=new TextBox { Header=T("Формула за одговор"),Text=attrs.Value<string>("answer")??"",PlaceholderText="{{a}} + {{b}}",MaxLength=500 };var preview=new TextBlock{TextWrapping=TextWrapping.Wrap};var generate=EditorButton("Генерирај пример");foreach(var exerciseBox in new[]{questionBox,variablesBox,answerBox}){box.Children.Add(exerciseBox);exerciseBox.TextChanged+=(_,_)=>{preview.Text="";Mark();};}box.Children.Add(generate);box.Children.Add(preview);generate.Click+=(_,_)=>{try{var(text,value)=GenerateExercise(questionBox.Text,variablesBox.Text,answerBox.Text);preview.Text=text+"\n"+T("Одговор")+" · "+Convert.ToString(value,AlmanacValues.Culture(_language));}catch(Exception ex)when(ex is FormatException or DataException or ArithmeticException or ArgumentException){preview.Text=T("Проверете ги променливите и формулата.");}};
// The question is stored as a single unmarked text node, or as empty content when blank, with
// variables and answer in attrs.
return()=>{var result=(JObject)node.DeepClone();var resultAttrs=result["attrs"]as JObject??new();resultAttrs["variables"]=variablesBox.Text;resultAttrs["answer"]=answerBox.Text;result["attrs"]=resultAttrs;result["content"]=questionBox.Text.Length==0?new JArray():new JArray(new JObject{["type"]="text",["text"]=questionBox.Text});return result;};}

/// <summary>
/// Definitions are separated by ';' or new lines, each written as name=low..high. A malformed
/// entry, a bound outside ±1,000,000, low above high, or a repeated name throws FormatException.
/// Each value is drawn inclusively, so "a=1..9" can give 1 up to 9.
/// </summary>
static (string text,object value)GenerateExercise(string question,string definitions,string answer){var values=new Dictionary<string,int>(StringComparer.Ordinal);foreach(var item in definitions.Split([';','\n'],StringSplitOptions.RemoveEmptyEntries|StringSplitOptions.TrimEntries)){var match=Regex.Match(item,@"^([a-z][a-z0-9_]{0,30})\s*=\s*(-?[0-9]+)\s*\.\.\s*(-?[0-9]+)$");if(!match.Success||!int.TryParse(match.Groups[2].Value,out var low)||!int.TryParse(match.Groups[3].Value,out var high)||low<-1000000||high>1000000||low>high||!values.TryAdd(match.Groups[1].Value,Random.Shared.Next(low,high+1)))throw new FormatException();}
if(string.IsNullOrWhiteSpace(question))throw new FormatException();
// Every {{name}} in the question must be a defined variable; an undefined name, or braces left
// over afterwards, makes the whole exercise invalid.
var output=Regex.Replace(question,@"\{\{([a-z][a-z0-9_]{0,30})\}\}",m=>values.TryGetValue(m.Groups[1].Value,out var value)?value.ToString(CultureInfo.InvariantCulture):throw new FormatException());if(output.Contains("{{")||output.Contains("}}"))throw new FormatException();
// The answer formula gets the same substitution, so with a=3 and b=5, "{{a}} + {{b}}" becomes "3 +
// 5".
var expression=Regex.Replace(answer,@"\{\{([a-z][a-z0-9_]{0,30})\}\}",m=>values.TryGetValue(m.Groups[1].Value,out var value)?value.ToString(CultureInfo.InvariantCulture):throw new FormatException()).Trim();
// After substitution only digits, + - * / %, parentheses, dots and whitespace may remain, and the
// length must be 1–1000; this keeps the text passed to DataTable.Compute to plain arithmetic.
if(expression.Length>1000||expression.Length==0||!Regex.IsMatch(expression,@"\A[0-9+*/%().\s-]+\z"))throw new FormatException();
// DataTable.Compute evaluates the expression with invariant culture, so "3 + 5" gives 8; DBNull
// results and infinite or NaN doubles are rejected.
using var table=new DataTable{Locale=CultureInfo.InvariantCulture};var result=table.Compute(expression,"");if(result is DBNull||result is double number&&!double.IsFinite(number))throw new FormatException();return(output,result);}
/// <summary>
/// In lesson mode each label is mapped to an icon glyph, and unknown labels get a fallback glyph;
/// in other modes the translated label itself is the content.
/// </summary>
Microsoft.UI.Xaml.Controls.Button EditorButton(string label){var breezeIcons=new Dictionary<string,string> { ["Задебелено"]="\uE8DD",["Курзив"]="\uE8DB",["Прецртано"]="\uEDE0",["Подвлечено"]="\uE8DC",["Врска"]="\uE71B",["Лево"]="\uE8E4",["Средина"]="\uE8E3",["Десно"]="\uE8E2",["Порамни"]="\uE8E1",["Пасус"]="\uE8E9",["Наслов"]="\uE8D2",["Листа"]="\uE8FD",["Нумерирана листа"]="\uEA1C",["Табела"]="\uE80A",["Нова страница"]="\uE7C3",["Слика"]="\uEB9F",["Видео"]="\uE714",["Врати"]="\uE7A7",["Повтори"]="\uE7A6",["Означи"]="\uE7E6",["Примени боја"]="\uE8D3",["Намали вовлекување"]="\uE8E7",["Зголеми вовлекување"]="\uE8E8",["Исчисти форматирање"]="\uE894",["Отвори"]="\uE8E5",["Форматирање"]="\uE713",["Нагоре"]="\uE74A",["Надолу"]="\uE74B",["Отстрани"]="\uE711",["Додај ред"]="\uE8A7",["Додај колона"]="\uE8A6",["Избриши ред"]="\uE8C5",["Избриши колона"]="\uE8C6",["Спои со десната ќелија"]="\uE72A",["Спои со долната ќелија"]="\uE74B",["Раздели ќелија"]="\uE8A0",["Примени ширина"]="\uE8AB",["Генерирај пример"]="\uE768"
};
// The translated label is always set as tooltip and automation name, so icon-only buttons still
// have readable text.
var button=new Button{Content=_lessonMode?new FontIcon{Glyph=breezeIcons.GetValueOrDefault(label,"\uE710"),FontSize=14}:T(label)};ToolTipService.SetToolTip(button,T(label));AutomationProperties.SetName(button,T(label));return button;}
/// <summary>
/// Lays out a 160 px structure column, a centre editing column and a preview column weighted 1.35*.
/// The centre's editor panel is returned and becomes the host for the toolbar and block stack.
/// </summary>
Microsoft.UI.Xaml.Controls.StackPanel CreateLessonOutline(bool readOnly){var layout=new Microsoft.UI.Xaml.Controls.Grid{ColumnSpacing=16,RowSpacing=12};layout.ColumnDefinitions.Add(new(){Width=new GridLength(160)});layout.ColumnDefinitions.Add(new(){Width=new GridLength(1,GridUnitType.Star)});layout.ColumnDefinitions.Add(new(){Width=new GridLength(1.35,GridUnitType.Star)});layout.RowDefinitions.Add(new(){Height=GridLength.Auto});layout.RowDefinitions.Add(new(){Height=GridLength.Auto});
var structure=new StackPanel{Spacing=8};var center=new StackPanel{Spacing=8};_lessonElements=new() { MaxHeight=330,SelectionMode=Microsoft.UI.Xaml.Controls.ListViewSelectionMode.Single };var editor=new StackPanel{Spacing=10,Visibility=Microsoft.UI.Xaml.Visibility.Collapsed};center.Children.Add(editor);Grid.SetColumn(center,1);layout.Children.Add(structure);layout.Children.Add(center);var preview=CreateLessonPreview();Grid.SetColumn(preview,2);layout.Children.Add(preview);Children.Add(layout);
// Below 850 px wide, the preview moves under the other two columns and spans both; 700 px
// therefore stacks it. The check returns early when the preview is already in the right place.
layout.SizeChanged+=(_,args)=>{bool stacked=args.NewSize.Width<850;if(Grid.GetRow(preview)==1==stacked)return;layout.ColumnDefinitions[2].Width=stacked?new(0):new(1.35,GridUnitType.Star);Grid.SetRow(preview,stacked?1:0);Grid.SetColumn(preview,stacked?0:2);Grid.SetColumnSpan(preview,stacked?2:1);};
// Move and remove buttons keyed by shift (-1 up, 1 down, 0 remove), so the selection handler can
// enable each one.
Dictionary<int,Microsoft.UI.Xaml.Controls.Button>actions=[];
structure.Children.Add(new TextBlock{Text=T(readOnly?"Лекција":"Додај елемент")});
// One add button per block type and lesson kind; image and video only raise MediaRequested,
// leaving the caller to provide the node.
if(!readOnly)foreach(var(kind,label)in LessonTypes.Concat(LessonBlockLabels)){var button=new Button{Content=new TextBlock{Text=T(label),TextWrapping=TextWrapping.Wrap},HorizontalAlignment=Microsoft.UI.Xaml.HorizontalAlignment.Stretch};button.Click+=(_,_)=>{if(kind is "lessonImage" or "lessonVideo")MediaRequested?.Invoke(this,kind);else AddBlock(CreateBlock(kind));};structure.Children.Add(button);}
// Move and remove start disabled until an outline entry is selected.
if(!readOnly){var buttons=new Microsoft.UI.Xaml.Controls.StackPanel{Orientation=Microsoft.UI.Xaml.Controls.Orientation.Horizontal,Spacing=6};foreach(var(label,shift)in new[]{("Нагоре",-1),("Надолу",1),("Отстрани",0)}){var button=EditorButton(label);button.IsEnabled=false;button.Click+=(_,_)=>MoveLessonElement(shift);buttons.Children.Add(button);actions.Add(shift,button);}
      foreach(var(label,shift)in new[]{("Врати",-1),("Повтори",1)}){var button=EditorButton(label);button.Click+=(_,_)=>RestoreHistory(shift);buttons.Children.Add(button);}
      // Selecting an entry shows only the matching block and clears the active box. Up is enabled
      // past the first entry, down before the last, and remove whenever something is selected.
      center.Children.Add(buttons);}center.Children.Add(_lessonElements);_lessonElements.SelectionChanged+=(_,_)=>{_active=null;int selected=_lessonElements.SelectedIndex;for(int i=0;i<_readers.Count;i++)_readers[i].View.Visibility=selected==i?Microsoft.UI.Xaml.Visibility.Visible:Microsoft.UI.Xaml.Visibility.Collapsed;editor.Visibility=selected>=0?Microsoft.UI.Xaml.Visibility.Visible:Microsoft.UI.Xaml.Visibility.Collapsed;if(actions.Count==0)return;actions[-1].IsEnabled=selected>0;actions[1].IsEnabled=selected>=0&&selected<_readers.Count-1;actions[0].IsEnabled=selected>=0;};return editor;}
/// <summary>
/// Blocks in outline mode start hidden until selected. The label comes from the lesson kind first,
/// then the type, then a generic label. Tag keeps the translated label for UpdateOutlineLabels. A
/// block added outside loading becomes the selection.
/// </summary>
void AddOutlineEntry(FrameworkElement view,string type,string? kind){if(_lessonElements==null)return;view.Visibility=Microsoft.UI.Xaml.Visibility.Collapsed;string label=LessonBlockLabels.GetValueOrDefault(kind??"")??LessonTypes.GetValueOrDefault(type)??"Содржина";_lessonElements.Items.Add(new ListViewItem{Content=T(label),Tag=T(label)});if(!_loading)_lessonElements.SelectedIndex=_lessonElements.Items.Count-1;}
/// <summary>
/// Removes the entry at the selected index from the outline, readers and blocks together; unless
/// shift is 0, it reinserts it at the target. Selection is clamped, so removing the last of 3
/// entries selects index 1.
/// </summary>
void MoveLessonElement(int shift){var list=_lessonElements!;int index=list.SelectedIndex;int target=index+shift;if(index<0||target<0||target>=_readers.Count)return;var view=list.Items[index];var item=_readers[index];list.SelectedIndex=-1;list.Items.RemoveAt(index);_readers.RemoveAt(index);_blocks.Children.RemoveAt(index);if(shift!=0){_readers.Insert(target,item);_blocks.Children.Insert(target,item.View);list.Items.Insert(target,view);}list.SelectedIndex=Math.Min(target,_readers.Count-1);Mark();}
/// <summary>
/// Each entry shows its number, label and the first non-blank line of its text, cut to 26
/// characters plus an ellipsis. The document is queued and the preview timer restarted.
/// </summary>
void UpdateOutlineLabels(JObject document){if(_lessonElements is null||document["content"]is not JArray content)return;for(int i=0;i<content.Count;i++){var item=(ListViewItem)_lessonElements.Items[i];string first=PlainText(content[i]).Split(['\r','\n'],StringSplitOptions.RemoveEmptyEntries|StringSplitOptions.TrimEntries).FirstOrDefault()??"";if(first.Length>26)first=first[..26]+"…";item.Content=first.Length==0?$"{i+1}. {(string)item.Tag!}":$"{i+1}. {(string)item.Tag!} · {first}";}_pendingLessonPreview=document;_lessonPreviewTimer?.Stop();_lessonPreviewTimer?.Start();}
/// <summary>
/// The preview is a white, vertically scrolling page, so it shows dark text on white whatever the
/// app theme.
/// </summary>
StackPanel CreateLessonPreview(){ _lessonPreview=new(){Spacing=12,Padding=new(28),MinHeight=480};var card=new ScrollViewer{Content=_lessonPreview,MaxHeight=660,Background=new SolidColorBrush(Colors.White),VerticalScrollBarVisibility=ScrollBarVisibility.Auto,HorizontalScrollBarVisibility=ScrollBarVisibility.Disabled};
      // Because the timer does not repeat, each tick redraws the preview from the latest queued
      // document only once; a tick with nothing queued does nothing.
      _lessonPreviewTimer=DispatcherQueue.CreateTimer();_lessonPreviewTimer.Interval=TimeSpan.FromMilliseconds(250);_lessonPreviewTimer.IsRepeating=false;_lessonPreviewTimer.Tick+=(_,_)=>{if(_pendingLessonPreview?["content"]is not JArray content)return;_lessonPreview.Children.Clear();foreach(var node in content.OfType<JObject>())_lessonPreview.Children.Add(PreviewBlock(node));_pendingLessonPreview=null;};return new StackPanel{Spacing=8,Children={new TextBlock{Text=T("Преглед")},card}};}
/// <summary>
/// Renders a block read-only from JSON alone, without editing state; table cells and list items
/// recurse through this method.
/// </summary>
FrameworkElement PreviewBlock(JObject node){string type=node.Value<string>("type")??"paragraph";var kind=node["attrs"]?.Value<string>("lessonKind");var text=new SolidColorBrush(Colors.Black);
// Table cells are placed with the same occupied-slot rules as the editing grid, but columns keep
// equal widths; rowspan is clamped to the rows left, which is at least 1 here.
if(type=="table"){var table=new Microsoft.UI.Xaml.Controls.Grid();var rows=(node["content"]as JArray??[]).OfType<JObject>().ToArray();var occupied=new HashSet<(int,int)>();for(int r=0;r<rows.Length;r++){table.RowDefinitions.Add(new(){Height=GridLength.Auto});int column=0;foreach(var cell in(rows[r]["content"]as JArray??[]).OfType<JObject>()){while(occupied.Contains((r,column)))column++;int width=Math.Clamp(cell["attrs"]?.Value<int?>("colspan")??1,1,20),height=Math.Clamp(cell["attrs"]?.Value<int?>("rowspan")??1,1,rows.Length-r);while(table.ColumnDefinitions.Count<column+width)table.ColumnDefinitions.Add(new());var content=new Border{BorderBrush=new SolidColorBrush(Colors.LightGray),BorderThickness=new(1),Padding=new(7),Child=PreviewBlock(cell)};Microsoft.UI.Xaml.Controls.Grid.SetRow(content,r);Microsoft.UI.Xaml.Controls.Grid.SetColumn(content,column);Microsoft.UI.Xaml.Controls.Grid.SetRowSpan(content,height);Microsoft.UI.Xaml.Controls.Grid.SetColumnSpan(content,width);table.Children.Add(content);for(int hr=r;hr<r+height;hr++)for(int c=column;c<column+width;c++)occupied.Add((hr,c));column+=width;}}return table;}
// Ordered lists count up from the start attribute, or from 1 if it is missing; containers other
// than lists stack their children without markers.
if(type is"bulletList"or"orderedList"or"listItem"or"blockquote"or"tableCell"or"tableHeader"){var list=new StackPanel{Spacing=4};int number=node["attrs"]?.Value<int?>("start")??1;foreach(var item in(node["content"]as JArray??[]).OfType<JObject>()){FrameworkElement view=PreviewBlock(item);if(type is"bulletList"or"orderedList"){var row=new Microsoft.UI.Xaml.Controls.Grid{ColumnSpacing=6};row.ColumnDefinitions.Add(new(){Width=GridLength.Auto});row.ColumnDefinitions.Add(new());row.Children.Add(new TextBlock { Text=type=="bulletList"?"•":$"{number++}.",Foreground=text});Microsoft.UI.Xaml.Controls.Grid.SetColumn(view,1);row.Children.Add(view);view=row;}list.Children.Add(view);}return list;}
// Heading levels 1 and 3 render at 24 and 16, other levels at 19; notes are italic, and formulas
// use a maths font.
var paragraph=new TextBlock{Foreground=text,TextWrapping=TextWrapping.Wrap,FontFamily=new(kind=="formula"?"Cambria Math":"Segoe UI"),FontSize=type=="heading"?(node["attrs"]?.Value<int?>("level")switch{1=>24,3=>16,_=>19}):15,FontWeight=type=="heading"?Microsoft.UI.Text.FontWeights.Bold:Microsoft.UI.Text.FontWeights.Normal,FontStyle=kind=="note"?Windows.UI.Text.FontStyle.Italic:Windows.UI.Text.FontStyle.Normal};var align=node["attrs"]?.Value<string>("textAlign");paragraph.TextAlignment=align is"center"?Microsoft.UI.Xaml.TextAlignment.Center:align is"right"?Microsoft.UI.Xaml.TextAlignment.Right:align is"justify"?Microsoft.UI.Xaml.TextAlignment.Justify:Microsoft.UI.Xaml.TextAlignment.Left;
// Media and page breaks show their type label, plus " · " and the alt text when there is one.
if(type is"lessonImage"or"lessonVideo"or"pageBreak")paragraph.Text=T(LessonTypes[type])+(node["attrs"]?.Value<string>("alt")is{Length:>0}alt?" · "+alt:"");
else foreach(var child in(node["content"]as JArray??[]).OfType<JObject>())if(child.Value<string>("type")=="hardBreak")paragraph.Inlines.Add(new LineBreak());else{var run=new Run { Text=PlainText(child) };foreach(var mark in(child["marks"]as JArray??[]).OfType<JObject>())switch(mark.Value<string>("type")){case"bold":run.FontWeight=Microsoft.UI.Text.FontWeights.Bold;break;case"italic":run.FontStyle=Windows.UI.Text.FontStyle.Italic;break;case"underline":run.TextDecorations|=Windows.UI.Text.TextDecorations.Underline;break;case"strike":run.TextDecorations|=Windows.UI.Text.TextDecorations.Strikethrough;break;}paragraph.Inlines.Add(run);}
// Definitions, questions, examples, formulas and exercises are shown as boxed callouts with a
// caption; other kinds, including note, return the bare paragraph.
if(kind is not("definition"or"question"or"example"or"formula"or"exercise"))return paragraph;var label=new TextBlock { Text=T(LessonBlockLabels[kind]),Foreground=text,FontWeight=Microsoft.UI.Text.FontWeights.SemiBold };return new Border { Background=new SolidColorBrush(kind=="definition"?Colors.LemonChiffon:Colors.WhiteSmoke),BorderBrush=new SolidColorBrush(Colors.Orange),BorderThickness=new(3,0,0,0),Padding=new(10),Child=new StackPanel{Spacing=4,Children={label,paragraph}} };}
}
