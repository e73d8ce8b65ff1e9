/*
 * Small state holders for the workspace page's period, privacy-request and record-editing dialogs,
 * each keeping the references it needs and exposing async steps or event handlers. Period scopes
 * pass an action key and the period to their owner's ChangeAsync, and the period change scope
 * reloads the period list around the affected id. The subject chooser and the history scope page
 * through privacy-request service results, keeping a page counter and driving buttons from the
 * returned hasMore flag. The completion scope hashes a picked file into the form, and the record
 * edit scope supplies filters, option mappings and title syncing.
 */
using System.Buffers;
using System.Buffers.Binary;
using System.Collections.Immutable;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.WindowsRuntime;
using System.Security.Cryptography;
using System.Security.Principal;
using Microsoft.UI;
using Microsoft.UI.Composition.SystemBackdrops;
using Microsoft.UI.Input;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Microsoft.UI.Xaml.Shapes;
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.Storage.Streams;
using Windows.UI;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
private sealed partial class PeriodChangeScope
{
/// <summary>
/// A null list from the dialog means nothing is reloaded. For an existing period the focus id is
/// its own. For a new one (period null) it is the first returned item whose id, compared as a
/// string, is absent from the periods loaded before. If every id was already known, the id is null.
/// </summary>
internal async Task ChangeAsync(){var list=await CenterPeriodDialogs.ChangeAsync(owner.page._service,owner.page.XamlRoot,owner.page.ActualTheme,owner.page._language,action,period);if(list!=null){long? id=period==null?list.OfType<JObject>().FirstOrDefault(item=>!owner.periods.OfType<JObject>().Any(old=>old["id"]?.ToString()==item["id"]?.ToString()))?.Value<long>("id"):period.Value<long>("id");await owner.page.CenterPeriodsAsync(id,owner.showArchived);}}
}
private sealed class PeriodScope
{
public JObject period;
public string name;
public CenterPeriodsScope owner;
/// <summary>
/// These three calls differ only in the action key sent with the same period object.
/// </summary>
internal Task SaveAsync()=>owner.ChangeAsync("period_save",period);
internal Task MakeCurrentAsync()=>owner.ChangeAsync("period_current",period);
internal Task ArchiveAsync()=>owner.ChangeAsync("period_archive",period);
/// <summary>
/// The table and module keys travel back with the rows they belong to.
/// </summary>
internal async Task<System.ValueTuple<string,string,List<JObject>>> LoadAsync((string,string)item){var(table,module)=item;return(table,module,await owner.page.AllAsync(table,name));}
}
private sealed class IdFilter
{
public HashSet<string> ids;
/// <summary>
/// A row without an id is looked up as the empty string.
/// </summary>
internal bool Contains(JObject row)=>ids.Contains(row["id"]?.ToString()??"");
}
private sealed class SubjectChooser
{
public NativeWorkspacePage owner;
public NativeForm form;
public TextBox search;
public int page;
public JArray choices;
public Button previous;
public Button next;
internal (string,string) KindChoice(string k)=>(k,owner.T(NativeWorkspacePage.PrivacyLabel(k)));
/// <summary>
/// Replaces choices with one page for the current kind and search text, labelled like "Ana (#12)".
/// CreateAsync later searches this same list. Previous is enabled only past page 0, and next
/// follows hasMore.
/// </summary>
internal async Task LoadAsync(){var data=await owner._privacyRequests.OptionsAsync(form.Value("subjectKind"),search.Text,page);choices=(JArray)data["items"];form.SetChoices("subject",choices.OfType<JObject>().Select(r=>(r["id"]!.ToString(),r["name"]?.ToString()+" (#"+r["id"]?.ToString()+")")),"");previous.IsEnabled=page>0;next.IsEnabled=data.Value<bool>("hasMore");}
/// <summary>
/// Changing the kind clears the list and resets to page 0 without loading, so the user must search
/// again to see subjects.
/// </summary>
internal void KindChanged(object sender,SelectionChangedEventArgs e){choices=new JArray();form.SetChoices("subject",Array.Empty<(string,string)>(),"");page=0;previous.IsEnabled=next.IsEnabled=false;}
internal async Task SearchAsync(){page=0;await LoadAsync();}
/// <summary>
/// The IsWorking flag drops clicks while a load runs. Errors go to owner.Error instead of escaping,
/// because the callers are async void handlers.
/// </summary>
internal async Task MoveAsync(int delta){if(form.IsWorking)return;form.IsWorking=true;try{page+=delta;await LoadAsync();}catch(Exception ex){owner.Error(ex);}finally{form.IsWorking=false;}}
internal async void PreviousClick(object sender,RoutedEventArgs e){await MoveAsync(-1);}
internal async void NextClick(object sender,RoutedEventArgs e){await MoveAsync(1);}
internal (string,string) TypeChoice(string k)=>(k,owner.T(NativeWorkspacePage.PrivacyLabel(k)));
internal (string,string) StatusChoice(string k)=>(k,owner.T(NativeWorkspacePage.PrivacyLabel(k)));
/// <summary>
/// The selected subject must be in the loaded choices with both a matching id and a matching kind.
/// Otherwise AlmanacValueException is thrown. An unchecked or indeterminate identity box is sent as
/// false.
/// </summary>
internal async Task CreateAsync(JObject values){var row=choices.OfType<JObject>().SingleOrDefault(r=>r["id"]!.ToString()==form.Value("subject")&&r.Value<string>("kind")==form.Value("subjectKind"))??throw new AlmanacValueException(false);values["identityConfirmed"]=((CheckBox)form.Inputs["identityConfirmed"]).IsChecked.GetValueOrDefault();await owner._privacyRequests.ChangeAsync("create",row,values);}
}
private sealed class CompletionScope
{
public NativeForm form;
public NativeWorkspacePage owner;
public JObject row;
internal Task PickResultAsync()=>form.SuspendAsync(HashResultFileAsync);
/// <summary>
/// Cancelling the picker leaves resultSha256 unchanged. Otherwise the file is streamed through
/// SHA-256 and stored as 64 uppercase hex characters. The picker is tied to the owner window handle
/// before it is shown.
/// </summary>
internal async Task HashResultFileAsync(){var picker=new FileOpenPicker{FileTypeFilter={"*"}};WinRT.Interop.InitializeWithWindow.Initialize(picker,owner._navigation.OwnerHwnd);var file=await picker.PickSingleFileAsync();if(file==null)return;await using var input=File.OpenRead(file.Path);form.Set("resultSha256",Convert.ToHexString(await SHA256.HashDataAsync(input)));}
internal async Task CompleteAsync(JObject values){values["executionConfirmed"]=((CheckBox)form.Inputs["executionConfirmed"]).IsChecked.GetValueOrDefault();await owner._privacyRequests.ChangeAsync("complete",row,values);}
}
private sealed class HistoryScope
{
public Button more;
public NativeWorkspacePage owner;
public JObject row;
public int page;
public bool policy;
public StackPanel entries;
public InfoBar error;
/// <summary>
/// Each entry shows the time, actor id and revision, then the record details. The status line is
/// added only when policy is false. The page counter advances only after a successful load, so a
/// failure retries the same page. The button is re-enabled in finally even when it has been
/// collapsed.
/// </summary>
internal async Task LoadMoreAsync(){more.IsEnabled=false;try{var data=await owner._privacyRequests.HistoryAsync(row,page,policy);foreach(var item in ((JArray)data["items"]).OfType<JObject>()){var panel=new StackPanel{Spacing=8};panel.Children.Add(owner.Text(item["at"]?.ToString()+" · #"+item["actorId"]?.ToString()+" · "+owner.T("Ревизија")+" "+item["revision"]?.ToString(),15));owner.PrivacyDetails(panel,(JObject)item["record"],policy);if(!policy)panel.Children.Add(owner.Text(owner.T(NativeWorkspacePage.PrivacyLabel(item["record"].Value<string>("status"))),15));entries.Children.Add(panel);}page++;more.Visibility=data.Value<bool>("hasMore")?Visibility.Visible:Visibility.Collapsed;}catch(Exception ex){error.Message=owner.T(ex.Message);error.IsOpen=true;error.Severity=InfoBarSeverity.Error;}finally{more.IsEnabled=true;}}
internal async void MoreClick(object sender,RoutedEventArgs e){await LoadMoreAsync();}
}
private sealed partial class RecordEditScope
{
public string module;
public NativeWorkspacePage owner;
public JObject row;
public NativeForm form;
public JObject fields;
public IReadOnlyDictionary<string,HashSet<long>> referenceScope;
public GuardianRelationshipEditor guardianRelationship;
public Action<JObject> normalize;
public JObject saved;
internal bool IsModule(JObject m)=>m.Value<string>("key")==module;
/// <summary>
/// A record whose state is "closed" becomes an option with archived set to true.
/// </summary>
internal JObject ToOption(JObject y)=>new JObject{["id"]=y["id"],["name"]=owner.F(y,"name"),["archived"]=y.Value<string>("state")=="closed"};
/// <summary>
/// While editing an existing row, archived options stay selectable. New records see only
/// non-archived ones.
/// </summary>
internal bool IsSelectable(JObject p)=>row!=null||!p.Value<bool>("archived");
internal (string,string) ToChoice(JObject c)=>(c.Value<string>("value"),owner.T(c.Value<string>("mk")));
/// <summary>
/// Only valid for an existing row, because row["id"] is read with no null check.
/// </summary>
internal bool IsActiveEnrollment(JObject e)=>owner.F(e,"child_id")==row["id"]!.ToString()&&owner.F(e,"status")=="active";
internal string TitleOf(JObject g)=>owner.F(g,"title");
/// <summary>
/// Empty name parts are skipped: "Ana" and "" give "Ana", not "Ana ".
/// </summary>
internal void SyncTitle(){form.Set("title",string.Join(" ",new[]{form.Value("first_name"),form.Value("last_name")}.Where(n=>n!="")));}
internal void NameChanged(object sender,TextChangedEventArgs e){SyncTitle();}
}
}
