/*
 * A searchable, sortable table built on ListView, with a row presenter that draws each item as
 * weighted text columns. RecordTable keeps every supplied row in _source and rebuilds the visible
 * ItemsSource through ApplyView when the query, sort or language changes. Each TableRowPresenter
 * finds its enclosing RecordTable in the visual tree and copies its column settings before
 * rendering. Search, sorting and display all read the same strings from Cells.
 */
using System.Globalization;
using System.Runtime.InteropServices;
using Microsoft.UI;
using Microsoft.UI.Text;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Composition;
using Microsoft.UI.Input;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Automation.Peers;
using Microsoft.UI.Xaml.Automation.Provider;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Navigation;
using Microsoft.UI.Xaml.Shapes;
using Microsoft.UI.Xaml.Media.Animation;
using Windows.ApplicationModel.DataTransfer;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.System;
using Windows.UI;
using WinRT.Interop;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.IO.Compression;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System;
using System.Collections.Generic;
using LanguageX = TranslateX.LanguageX;

namespace Almanac;

public sealed class RecordTable:ListView{
    /// <summary>
    /// _sortColumn is -1 when unsorted. _applying is true only while ApplyView runs, so the
    /// ItemsSource callback ignores the filtered list that ApplyView assigns.
    /// </summary>
    TextBlock? _count;TextBox? _search;Grid? _headings;int _sortColumn=-1;bool _descending;bool _applying;
    List<object> _source=new();string _query=string.Empty;
    public bool PreserveItemTemplate{get;set;}
    public bool IsApplyingView=>_applying;
    public IReadOnlyList<T> VisibleRows<T>()=>Items.Cast<object>().OfType<T>().ToArray();
    /// <summary>
    /// Parallel '|'-separated lists: heading texts, property paths (optionally 'path~format') and
    /// star weights.
    /// </summary>
    public string Columns{get;set;}="Запис";public string Fields{get;set;}=string.Empty;public string Weights{get;set;}=string.Empty;
    /// <summary>
    /// Cell text and culture comparisons depend on the language, so a change re-filters and
    /// re-sorts before rebuilding the translated headings.
    /// </summary>
    LanguageX _language;public LanguageX UiLanguage{get=>_language;set{_language=value;ApplyView();if(IsLoaded)BuildHeader();}}
    /// <summary>
    /// With horizontal scrolling off, columns shrink down to their 100-pixel minimum. An
    /// ItemsSource set from outside is copied into _source and re-viewed.
    /// </summary>
    public RecordTable()
 {HorizontalContentAlignment=HorizontalAlignment.Stretch;BorderThickness=new Thickness(0);Padding=new Thickness(0);ScrollViewer.SetHorizontalScrollMode(this,ScrollMode.Disabled);ScrollViewer.SetHorizontalScrollBarVisibility(this,ScrollBarVisibility.Disabled);RegisterPropertyChangedCallback(ItemsSourceProperty,(_,_)=>{if(_applying)return;_source=ItemsSource is System.Collections.IEnumerable e?e.Cast<object>().ToList():[];ApplyView();});Loaded+=(_,_)=>BuildHeader();}
    /// <summary>
    /// Resets sorting to none and rebuilds the header, but rows already shown are not reordered
    /// here.
    /// </summary>
    public void Configure(string columns,string fields="",string weights=""){Columns=columns;Fields=fields;Weights=weights;_sortColumn=-1;if(IsLoaded)BuildHeader();}
    string T(string text)=>KindergartenService.Translate(text,UiLanguage);
    void BuildHeader()
{var names=Columns.Split('|');var toolbar=new Grid{ColumnSpacing=12,Margin=new Thickness(12,10,12,10)};
 // The whole header is recreated on each call. The search box is seeded with _query so the filter
 // text survives a rebuild.
 toolbar.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(1,GridUnitType.Star)});toolbar.ColumnDefinitions.Add(new ColumnDefinition{Width=GridLength.Auto});
 _search=new TextBox{PlaceholderText=T("Пребарај во табелата"),Text=_query,MaxWidth=360,HorizontalAlignment=HorizontalAlignment.Left,MinWidth=160};AutomationProperties.SetName(_search,T("Пребарај во табелата"));
 _search.TextChanged+=(_,_)=>{_query=_search.Text;ApplyView();};toolbar.Children.Add(_search);
 _count=new TextBlock{VerticalAlignment=VerticalAlignment.Center};Grid.SetColumn(_count,1);toolbar.Children.Add(_count);
 // Headings use the same AddColumns weights and 100-pixel minimum as each row, so they line up
 // with the cells.
 _headings=new Grid{Padding=new Thickness(12,0,12,0),MinWidth=names.Length*100,Style=(Style)global::Microsoft.UI.Xaml.Application.Current.Resources["AlmanacTableHeaderStyle"]};TableRowPresenter.AddColumns(_headings,names.Length,Weights);
 // Clicking the sorted column flips direction, and another column starts ascending. Clicking
 // column 2 gives ↑, again gives ↓, and column 0 then gives ↑ on column 0.
 for(int i=0;i<names.Length;i++){int index=i;var heading=new Button{Content=T(names[i])+SortArrow(i),HorizontalAlignment=HorizontalAlignment.Stretch,HorizontalContentAlignment=HorizontalAlignment.Left,Padding=new Thickness(8,10,8,10),Background=new SolidColorBrush(Microsoft.UI.Colors.Transparent),BorderThickness=new Thickness(0),CornerRadius=new CornerRadius(0),FontWeight=FontWeights.SemiBold};AutomationProperties.SetName(heading,T("Подреди по")+" "+T(names[i]));heading.Click+=(_,_)=>{_descending=_sortColumn==index&&!_descending;_sortColumn=index;ApplyView();UpdateSortHeadings();};Grid.SetColumn(heading,i);_headings.Children.Add(heading);}
 Header=new StackPanel{HorizontalAlignment=HorizontalAlignment.Stretch};((StackPanel)Header).Children.Add(toolbar);((StackPanel)Header).Children.Add(_headings);
 // The 12-pixel item padding matches the heading grid padding.
 HeaderTemplate=null;var itemStyle=new Style(typeof(ListViewItem));itemStyle.Setters.Add(new Setter(ListViewItem.HorizontalContentAlignmentProperty,HorizontalAlignment.Stretch));itemStyle.Setters.Add(new Setter(ListViewItem.PaddingProperty,new Thickness(12,0,12,0)));itemStyle.Setters.Add(new Setter(ListViewItem.MinHeightProperty,46d));ItemContainerStyle=itemStyle;
 if(!PreserveItemTemplate)ItemTemplate=(DataTemplate)global::Microsoft.UI.Xaml.Application.Current.Resources["AlmanacTableRowTemplate"];
 // Rows already realized are re-rendered so they pick up new columns, weights or language.
 RefreshPresenters(this);UpdateCount();}
    static void RefreshPresenters(DependencyObject parent){for(int i=0;i<VisualTreeHelper.GetChildrenCount(parent);i++){var child=VisualTreeHelper.GetChild(parent,i);if(child is TableRowPresenter presenter)presenter.Render();else RefreshPresenters(child);}} 
    string SortArrow(int index)=>_sortColumn!=index?"":_descending?" ↓":" ↑";
    /// <summary>
    /// ApplyView keeps rows where any cell contains the query, ignoring case and diacritics in the
    /// language's culture. It then sorts by the chosen cell with CellComparer, and a row lacking
    /// that cell sorts as blank. The selection is restored only if that row is still visible.
    /// </summary>
    void UpdateSortHeadings(){if(_headings is null)return;var names=Columns.Split('|');for(int i=0;i<_headings.Children.Count;i++)((Button)_headings.Children[i]).Content=T(names[i])+SortArrow(i);}    void ApplyView(){if(_applying)return;_applying=true;try{var selected=SelectedItem;IEnumerable<object> rows=_source;if(!string.IsNullOrWhiteSpace(_query))rows=rows.Where(row=>TableRowPresenter.Cells(row,Fields,Columns.Split('|').Length,UiLanguage).Any(cell=>AlmanacValues.Culture(_language).CompareInfo.IndexOf(cell,_query,CompareOptions.IgnoreCase|CompareOptions.IgnoreNonSpace)>=0));if(_sortColumn>=0){Func<object,string> value=row=>TableRowPresenter.Cells(row,Fields,Columns.Split('|').Length,UiLanguage).ElementAtOrDefault(_sortColumn)??string.Empty;rows=_descending?rows.OrderByDescending(value,new CellComparer(_language)):rows.OrderBy(value,new CellComparer(_language));}var visible=rows.ToList();ItemsSource=visible;if(selected is not null&&visible.Contains(selected))SelectedItem=selected;UpdateCount();}finally{_applying=false;}}
 /// <summary>
 /// When 3 of 10 rows match, this shows '3 / 10' plus the translated word. With no visible rows it
 /// shows the empty message instead.
 /// </summary>
 void UpdateCount(){if(_count is null)return;_count.Text=Items.Count==0?T("Нема записи"):$"{Items.Count} / {_source.Count} {T("записи")}";}
 /// <summary>
 /// Key trims, drops trailing '%' and ranks values: numbers, then dates, then text, then blanks or
 /// '—'. For example, '12%' ranks as the number 12. Ascending order therefore lists numbers first,
 /// and descending order lists blanks first. Within a rank, values compare by number, date or
 /// culture text ignoring case.
 /// </summary>
 sealed class CellComparer(LanguageX language):IComparer<string>{public int Compare(string? x,string? y){var a=Key(x);var b=Key(y);int result=a.Item1.CompareTo(b.Item1);if(result!=0)return result;return a.Item1 switch{0=>a.Item2.CompareTo(b.Item2),1=>a.Item3.CompareTo(b.Item3),_=>StringComparer.Create(AlmanacValues.Culture(language),true).Compare(x,y)};}
    (int,decimal,DateTime) Key(string? text){var value=text?.Trim().TrimEnd('%').Trim()??"";if(decimal.TryParse(value,NumberStyles.Number,AlmanacValues.Culture(language),out var number))return(0,number,default);if(DateTime.TryParse(value,AlmanacValues.Culture(language),DateTimeStyles.None,out var date))return(1,0,date);return(string.IsNullOrEmpty(value)||value=="—"?3:2,0,default);}}
}
public sealed class TableRowPresenter:Grid{public string Columns{get;set;}="Запис";public string Fields{get;set;}="";public string Weights{get;set;}="";
    public LanguageX UiLanguage{get;set;}
 /// <summary>
 /// Render also runs on DataContextChanged, which may come before the presenter has a RecordTable
 /// ancestor, so Loaded renders again.
 /// </summary>
 public TableRowPresenter(){DataContextChanged+=(_,_)=>Render();Loaded+=(_,_)=>Render();}
     /// <summary>
     /// Weights are parsed with the invariant culture, and missing or unparsable ones count as 1.
     /// For example, '2||1.5' over four columns gives 2*, 1*, 1.5*, 1*.
     /// </summary>
     internal static void AddColumns(Grid grid,int count,string weights){var parsed=weights.Split('|');for(int i=0;i<count;i++){double weight=i<parsed.Length&&double.TryParse(parsed[i],NumberStyles.Number,CultureInfo.InvariantCulture,out var value)?value:1;grid.ColumnDefinitions.Add(new ColumnDefinition{MinWidth=100,Width=new GridLength(weight,GridUnitType.Star)});}}
    internal void Render()
 {DependencyObject? parent=VisualTreeHelper.GetParent(this);while(parent is not null and not RecordTable)parent=VisualTreeHelper.GetParent(parent);if(parent is not RecordTable table)return;Columns=table.Columns;Fields=table.Fields;Weights=table.Weights;UiLanguage=table.UiLanguage;
 // Outside a RecordTable the render does nothing. Children and columns are cleared first, so
 // repeated renders do not stack cells.
 Children.Clear();ColumnDefinitions.Clear();var names=Columns.Split('|');AddColumns(this,names.Length,Weights);MinWidth=names.Length*100;var cells=Cells(DataContext,Fields,names.Length,UiLanguage);
 for(int i=0;i<names.Length;i++){
     var cell=new TextBlock{Text=cells.ElementAtOrDefault(i)??"",TextWrapping=TextWrapping.Wrap,Margin=new Thickness(8,11,8,11),VerticalAlignment=VerticalAlignment.Center,IsTextSelectionEnabled=true};AutomationProperties.SetName(cell,KindergartenService.Translate(names[i],UiLanguage)+": "+cell.Text);Grid.SetColumn(cell,i);Children.Add(cell);}}
    /// <summary>
    /// A null item gives no cells, and a TableRow supplies its own. Field specs read properties;
    /// otherwise ToString fills one cell.
    /// </summary>
    internal static string[] Cells(object? item,string fields,int count,LanguageX language)
 {if(item is null)return [];if(item is TableRow row)return row.Cells.Select(cell=>TranslateCell(cell,language)).ToArray();if(!string.IsNullOrWhiteSpace(fields))return fields.Split('|').Select(spec=>{var parts=spec.Split('~',2);var value=ReadPath(item,parts[0]);
  // A '~format' applies only to IFormattable values. Strings go through DisplayField and status
  // translation, and everything else goes through Format.
  if(parts.Length>1&&value is IFormattable formattable)return formattable.ToString(parts[1],AlmanacValues.Culture(language));return value is string text?TranslateCell(AlmanacValueContract.DisplayField(parts[0],text,language),language):Format(value,language);}).ToArray();
  if(count==1)return [item.ToString()??""];return [item.ToString()??""];
 }
 /// <summary>
 /// Each '.' step may list '/' alternatives, and the first public instance property found on the
 /// runtime type is used. A missing property or null step yields null, which displays as '—'.
 /// </summary>
 static object? ReadPath(object? item,string path){foreach(var name in path.Split('.')){if(item is null)return null;var p=name.Split('/').Select(n=>item!.GetType().GetProperty(n,BindingFlags.Public|BindingFlags.Instance)).FirstOrDefault(value=>value is not null);item=p?.GetValue(item);}return item;}
     /// <summary>
     /// Trailing zeros are dropped, so 2.50m shows as 2.5 with the culture's decimal separator.
     /// </summary>
     static string Format(object? value,LanguageX language)=>value switch{null=>"—",bool b=>KindergartenService.Translate(b?"Да":"Не",language),decimal m=>m.ToString("0.############################",AlmanacValues.Culture(language)),double d=>d.ToString("0.###############",AlmanacValues.Culture(language)),_=>TranslateCell(value.ToString()??"",language)};
    /// <summary>
    /// Only exact, case-sensitive status words become translation keys. Any other text is returned
    /// unchanged.
    /// </summary>
    static string TranslateCell(string value,LanguageX language){string? key=value switch{"assigned"=>"Доделена","submitted"=>"Предадена","completed"=>"Завршена","cancelled"=>"Откажана","draft"=>"Нацрт","planned"=>"Планирано","present"=>"Присутен","absent"=>"Отсутен","late"=>"Задоцнет","pending"=>"Во чекање","approved"=>"Одобрено","rejected"=>"Одбиено","active"=>"Активен","archived"=>"Архивиран","lesson"=>"Час","note"=>"Белешка","behavior"=>"Однесување","grade"=>"Оценка",_=>null};return key is null?value:KindergartenService.Translate(key,language);}
}
