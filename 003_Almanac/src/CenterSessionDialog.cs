/*
 * Shows a modal dialog for reading and writing the internal report on one held class session,
 * identified by term and date. CenterSessionService does all loading, saving, history and status
 * lookups, and the returned JSON drives both the summary text and which controls are enabled.
 * Every button runs through Run, which lets only one operation run at a time and reports failures
 * in the InfoBar. WriteRecovery's pending id for this dialog's scope blocks new writes until
 * Status settles the outcome of an earlier write. After the dialog closes, Invalidate marks it
 * closed, so late async results are dropped instead of touching the UI.
 */
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Threading.Tasks;
namespace Almanac;
internal sealed class CenterSessionDialog
{
 private readonly CenterSessionService _service;
 private readonly TranslateX.LanguageX _language;
 private readonly long _term;
 private readonly string _date,_scope;
 private readonly StackPanel _body=new(){Spacing=12,MinWidth=460},_summary=new(){Spacing=6};
 private readonly ContentDialog _dialog;
 private readonly InfoBar _error=new(){IsClosable=false};
 private readonly Button _draft=new(),_complete=new(),_refresh=new(),_history=new(),_status=new();
 private readonly CheckBox _confirm=new();
 private readonly TextBox[] _fields;
 private JObject? _preview;
 private bool _busy,_closed;
 private string T(string s)=>KindergartenService.Translate(s,_language);
 internal CenterSessionDialog(SchoolModuleNavigation n,TranslateX.LanguageX language,XamlRoot root,ElementTheme theme,long term,string date)
 {
  _language=language;_term=term;_date=date;
  _service=new(n.User,n.School);
  // The scope key combines the user with the company, action, term and date, so a pending write is
  // tracked per session rather than per dialog instance.
  _scope=WriteRecovery.Scope(n.User.Username,"almanac.kindergarten",new JObject {["companyGuid"]=n.School.Company_ID,["action"]="center_session_status",["termId"]=term,["date"]=date});
  _body.Children.Add(_error);
  _body.Children.Add(new TextBlock{Text=T("Интерен извештај. Родителско објавување и финансиско задолжување се одделни постапки."),TextWrapping=TextWrapping.Wrap});
  _body.Children.Add(_summary);
  var captions=new[]{"Обработена содржина","Исход од часот","Следен чекор","Интерна белешка"};
  // The four text boxes follow the order of Keys, which Load, Save and History all rely on when
  // they index fields by position.
  _fields=captions.Select((caption,i)=>{var b=new TextBox{Header=T(caption),AcceptsReturn=true,TextWrapping=TextWrapping.Wrap,MaxLength=12000,MinHeight=72};
  // Editing any field clears the confirmation, so the user has to re-confirm after every change
  // before completing.
  AutomationProperties.SetAutomationId(b,"SessionField-"+Keys[i]);b.TextChanged+=(_,_)=>{_confirm.IsChecked=false;Enable();};_body.Children.Add(b);return b;}).ToArray();
  _confirm.Content=T("Потврдувам дека часот е одржан и го прегледав присуството");AutomationProperties.SetAutomationId(_confirm,"SessionConfirm");
  _confirm.Checked+=(_,_)=>Enable();_confirm.Unchecked+=(_,_)=>Enable();_body.Children.Add(_confirm);
  Button(_refresh,"Освежи","SessionRefresh",Load);Button(_draft,"Зачувај нацрт","SessionDraft",()=>Save(false));Button(_complete,"Потврди одржан час","SessionComplete",()=>Save(true));Button(_history,"Историја на извештајот","SessionHistory",()=>History());Button(_status,"Провери статус","SessionStatus",Status);
  _dialog=new(){Title=T("Извештај за одржан час"),XamlRoot=root,RequestedTheme=theme,Content=new ScrollViewer{Content=_body,MaxHeight=640},CloseButtonText=T("Затвори")};
  // Closing is cancelled while an operation is in flight, so the dialog cannot be dismissed
  // halfway through a request.
  _dialog.Closing+=(_,args)=>{if(_busy)args.Cancel=true;};
 }
 private void Button(Button b,string caption,string id,Func<Task> action){b.Content=T(caption);AutomationProperties.SetAutomationId(b,id);b.Click+=async(_,_)=>await Run(action);_body.Children.Add(b);}
 private void Text(string text,string? id=null){var t=new TextBlock{Text=text,TextWrapping=TextWrapping.Wrap,IsTextSelectionEnabled=true};if(id!=null)AutomationProperties.SetAutomationId(t,id);_summary.Children.Add(t);}
 /// <summary>
 /// Writing needs all of these: not busy, not closed, no pending write for this scope, and a loaded
 /// preview with canEdit. A null preview after an error therefore locks every field.
 /// </summary>
 private void Enable(){var pending=WriteRecovery.PendingId(_scope)!=null;var write=!_busy&&!_closed&&!pending&&(_preview?.Value<bool>("canEdit")??false);_draft.IsEnabled=write;
  // Completion also needs canComplete, a ticked confirmation, and non-blank text in the first
  // three fields. The internal note is optional.
  _complete.IsEnabled=write&&(_preview?.Value<bool>("canComplete")??false)&&_confirm.IsChecked==true&&_fields.Take(3).All(f=>!string.IsNullOrWhiteSpace(f.Text));
  foreach(var f in _fields)f.IsReadOnly=!write;_confirm.IsEnabled=write;_refresh.IsEnabled=!_busy;_history.IsEnabled=!_busy;_status.Visibility=pending?Visibility.Visible:Visibility.Collapsed;_status.IsEnabled=!_busy&&pending;}
 /// <summary>
 /// Returning early when busy or closed stops double clicks from starting overlapping requests.
 /// </summary>
 private async Task Run(Func<Task> action){if(_busy||_closed)return;_busy=true;_error.IsOpen=false;Enable();try{await action();}
 catch(Exception ex){_preview=null;DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure,ex);_error.Message=PortalErrorLocalization.Message(ex,_language);_error.Severity=InfoBarSeverity.Error;_error.IsOpen=true;}
 finally{_busy=false;Enable();}}
 /// <summary>
 /// The initial load runs before the dialog opens. If Invalidate was already called, the dialog is
 /// never shown.
 /// </summary>
 internal async Task ShowAsync(){await Run(Load);if(_closed)return;try{await _dialog.ShowAsync();}finally{Invalidate();}}
 internal void Invalidate(){_closed=true;_service.Invalidate();_preview=null;}
 private async Task Load()
 {
  var result=await _service.GetAsync(_term,_date);
  if(_closed)return;
  _preview=result;_summary.Children.Clear();_confirm.IsChecked=false;
  // A result with no snapshot or lessons throws here. Run catches that and shows it as an error.
  var s=(JObject)result["snapshot"]!;
  Text($"{s.Value<string>("title")} · {_date} · {s.Value<string>("startTime")}–{s.Value<string>("endTime")}");
  Text($"{T("Присутни")}: {s.Value<int>("presentCount")} · {T("Отсутни")}: {s.Value<int>("absentCount")} · {T("Најавено отсуство")}: {s.Value<int>("announcedCount")} · {T("Без внесено присуство")}: {s.Value<int>("unrecordedCount")}","SessionAttendanceSummary");
  foreach(var lesson in ((JArray)s["lessons"]!).OfType<JObject>())Text($"{T("Лекција")} #{lesson.Value<long>("assignmentId")} · {T("Ревизија")} {lesson.Value<int>("revision")} · {lesson.Value<string>("title")}");
  var report=result["report"] as JObject;
  // A missing report or a missing field leaves the box empty rather than keeping text from the
  // previous load.
  for(var i=0;i<Keys.Length;i++)_fields[i].Text=report?["fields"]?.Value<string>(Keys[i])??"";
  if(report!=null)Text($"{T(report.Value<string>("state")=="final"?"Заверен извештај":"Нацрт")} · {T("Ревизија")} {report.Value<int>("revision")}","SessionReportState");
  if(!result.Value<bool>("canComplete")&&result.Value<bool>("canEdit"))Text(T("Завршната потврда бара завршен час, внесено присуство за сите резервирани деца и барем едно присутно дете."));
 }
 private async Task Save(bool complete)
 {
  // Save repeats the enable checks because the preview or pending state may have changed since the
  // buttons were last updated. The thrown exception ends up in Run's error display.
  if(_preview==null||!_preview.Value<bool>("canEdit")||WriteRecovery.PendingId(_scope)!=null||complete&&(_confirm.IsChecked!=true||!_preview.Value<bool>("canComplete")))throw new AlmanacValueException(false);
  var fields=new JObject(Keys.Select((k,i)=>new JProperty(k,_fields[i].Text)));
  // The loaded preview is passed along with the new field values, so the service gets the state
  // the user was editing against.
  var peer=await _service.SaveAsync(_term,_date,_preview,fields,complete);
  if(_closed)return;
  // The receipt line is added after Load because Load clears the summary panel.
  await Load();Text($"{T("Извештајот е зачуван")} · #{peer.Value<long>("eventId")}",$"SessionCommitted-{peer.Value<long>("eventId")}");
 }
 private async Task History(long before=0)
 {
  // A before value of 0 requests the first page. Later pages use the nextBeforeId returned by the
  // previous page.
  var r=await _service.HistoryAsync(_term,_date,before);
  // Each page replaces the summary contents instead of appending to them.
  if(_closed)return;_summary.Children.Clear();
  foreach(var e in ((JArray)r["items"]!).OfType<JObject>())
  {
   var body=new StackPanel{Spacing=6};var captions=new[]{"Обработена содржина","Исход од часот","Следен чекор","Интерна белешка"};
   for(var i=0;i<Keys.Length;i++)body.Children.Add(new TextBlock{Text=T(captions[i])+": "+e["report"]!["fields"]!.Value<string>(Keys[i]),TextWrapping=TextWrapping.Wrap,IsTextSelectionEnabled=true});
   var snapshot=e["report"]!["snapshot"]!;
   body.Children.Add(new TextBlock{Text=$"{T("Присутни")}: {snapshot.Value<int>("presentCount")} · {T("Без внесено присуство")}: {snapshot.Value<int>("unrecordedCount")}",TextWrapping=TextWrapping.Wrap});
   var card=new Expander{Header=$"#{e.Value<long>("id")} · {T(e.Value<string>("state")=="final"?"Заверен извештај":"Нацрт")} · {T("Ревизија")} {e.Value<int>("revision")} · {e.Value<string>("createdAtUtc")}",Content=body,HorizontalAlignment=HorizontalAlignment.Stretch};
   AutomationProperties.SetAutomationId(card,"SessionHistoryEvent-"+e.Value<long>("id"));_summary.Children.Add(card);
  }
  if(r.Value<bool>("hasMore")){var next=new Button{Content=T("Следна")};next.Click+=async(_,_)=>await Run(()=>History(r.Value<long>("nextBeforeId")));_summary.Children.Add(next);}
 }
 private async Task Status()
 {
  var id=WriteRecovery.PendingId(_scope);if(id==null)return;
  var r=await _service.StatusAsync(_term,_date,id);
  if(_closed)return;
  // The result is treated as saved only when the server reports completed and WriteRecovery no
  // longer holds a pending id.
  if(r.Value<string>("status")=="completed"&&WriteRecovery.PendingId(_scope)==null){await Load();Text(T("Извештајот е зачуван")+" · #"+r["receipt"]!.Value<long>("eventId"),"SessionRecovered");}
  else {_preview=null;Text(T("Исходот е неизвесен. Не испраќај ново барање."));}
 }
 /// <summary>
 /// The position of each key matches the caption order used in the constructor and in History.
 /// </summary>
 private static readonly string[] Keys=["covered","outcomes","nextSteps","internalNote"];
}
