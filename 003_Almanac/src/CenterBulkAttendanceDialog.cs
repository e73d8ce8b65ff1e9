/*
 * Builds and drives a dialog that sets class attendance for every booked child in one term as a
 * single batch. The user picks a day and pages through its terms, opens one to get a status
 * selector per child, and asks the service for a preview. A save then needs a confirmation and a
 * reason. Every button goes through Run, which blocks overlapping actions with a busy flag, shows
 * errors in the error text and recomputes control states in Enable. Unsaved edits are found by
 * comparing a JSON fingerprint of term, statuses and reason with a baseline. Navigating or closing
 * while dirty parks the action in _pending until the user stays or discards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac {
    internal sealed class CenterBulkAttendanceDialog {
        private readonly CenterBulkAttendanceService _service;
        private readonly TranslateX.LanguageX _language;
        /// <summary>
        /// Recovery key built from the username, module, company id and action, so a pending
        /// unconfirmed save is looked up per user and company.
        /// </summary>
        private readonly string _scope;
        private readonly ContentDialog _dialog;
        private readonly StackPanel _body=new() { Spacing=10,MinWidth=600 };
        private readonly StackPanel _summary=new() { Spacing=8 };
        private readonly StackPanel _previewInfo=new() { Spacing=8 };
        private readonly StackPanel _rows=new() { Spacing=8 };
        private readonly StackPanel _discardPanel=new() { Spacing=8 };
        private readonly TextBlock _error=new() { TextWrapping=TextWrapping.Wrap,IsTextSelectionEnabled=true };
        private readonly CalendarDatePicker _date=new();
        private readonly TextBox _reason=new() { MaxLength=1000 };
        private readonly CheckBox _confirm=new();
        private readonly Button _terms=new(),_nextTerms=new(),_refresh=new(),_allPresent=new(),_previewButton=new(),_save=new(),_history=new(),_nextHistory=new(),_recover=new(),_stay=new(),_discard=new();
        /// <summary>
        /// Both dictionaries are keyed by booking id and rebuilt on each Get; _desired holds the
        /// chosen status per booking and feeds the fingerprint and the preview request.
        /// </summary>
        private readonly Dictionary<long,ComboBox> _selectors=new();
        private readonly Dictionary<long,string> _desired=new();
        /// <summary>
        /// Kept so Enable can toggle the term and history links; cleared whenever _rows is cleared.
        /// </summary>
        private readonly List<Button> _links=new();
        /// <summary>
        /// _view is the loaded term roster; _preview is the last server preview, and only a present
        /// preview makes Save possible.
        /// </summary>
        private JObject? _view,_preview;
        private Func<Task>? _pending;
        /// <summary>
        /// _loading suppresses Changed while code itself fills controls; _closingDiscard lets the
        /// hide that follows a discard pass the Closing guard.
        /// </summary>
        private bool _busy,_closed,_loading,_dirty,_closingDiscard,_rosterVisible;
        /// <summary>
        /// _baseline is the fingerprint at the last load; _lastEditor is the latest one seen, used
        /// to ignore events that change nothing.
        /// </summary>
        private string _baseline="",_lastEditor="";
        /// <summary>
        /// Paging cursors hold nextBeforeId of the last page, or 0 when the server reports no more
        /// pages.
        /// </summary>
        private long _termCursor,_historyCursor;
        internal CenterBulkAttendanceDialog(SchoolModuleNavigation n,TranslateX.LanguageX language,XamlRoot root,ElementTheme theme) {
            _language=language;
            _service=new(n.User,n.School);
            _scope=WriteRecovery.Scope(n.User.Username,"almanac.kindergarten",new() { ["companyGuid"]=n.School.Company_ID,["action"]="center_attendance_status" });
            _body.FlowDirection=language==TranslateX.LanguageX.Arapski?FlowDirection.RightToLeft:FlowDirection.LeftToRight;
            _body.Children.Add(_error);
            Text(_body,T("Групно присуство"));Text(_body,T("Присуството на час е одделно од пристигнување и заминување. Прегледајте го секое дете; целиот внес се зачувува заедно или целосно се одбива."));
            _date.Header=T("Датум");ValueControls.Apply(_date,language);Id(_date,"BulkDay");_body.Children.Add(_date);
            Button(_terms,"Прикажи термини","BulkTerms",()=>Navigate(()=>Terms()));
            Button(_nextTerms,"Следни термини","BulkNextTerms",()=>Navigate(()=>Terms(_termCursor)));
            Button(_refresh,"Освежи присуство","BulkRefresh",()=>Navigate(()=>Get(CurrentTerm)));
            Button(_allPresent,"Постави ги сите присутни","BulkAllPresent",AllPresent);
            _reason.Header=T("Причина");Id(_reason,"BulkReason");_body.Children.Add(_reason);
            _confirm.Content=T("Го прегледав присуството и исклучоците за секое дете");Id(_confirm,"BulkConfirm");_body.Children.Add(_confirm);
            Button(_previewButton,"Прегледај групно присуство","BulkPreview",Preview);
            Button(_save,"Потврди групно присуство","BulkSave",Save);
            Button(_history,"Историја на групниот внес","BulkHistory",()=>Navigate(()=>History()));
            Button(_nextHistory,"Следна историја","BulkNextHistory",()=>Navigate(()=>History(_historyCursor)));
            Button(_recover,"Провери незавршен групен внес","BulkRecover",()=>Navigate(Recover));
            Text(_discardPanel,T("Има незачувани измени. Останете или изречно отфрлете ги."));
            Wire(_stay,"Остани","BulkStay",()=>{_pending=null;_discardPanel.Visibility=Visibility.Collapsed;return Task.CompletedTask;});
            // The parked action is taken and cleared before it runs, and _dirty is reset so that
            // action is not parked again by its own dirty check.
            Wire(_discard,"Отфрли измени","BulkDiscard",async()=>{Func<Task>? a=_pending;_pending=null;_dirty=false;_discardPanel.Visibility=Visibility.Collapsed;if(a!=null)await a();});
            _discardPanel.Children.Add(_stay);_discardPanel.Children.Add(_discard);_discardPanel.Visibility=Visibility.Collapsed;_body.Children.Add(_discardPanel);
            _body.Children.Add(_summary);_body.Children.Add(_previewInfo);_body.Children.Add(_rows);
            _reason.TextChanged+=(_,_)=>Changed();_confirm.Checked+=(_,_)=>Enable();_confirm.Unchecked+=(_,_)=>Enable();
            _dialog=new() { Title=T("Групно присуство"),XamlRoot=root,RequestedTheme=theme,Content=new ScrollViewer(){Content=_body,MaxHeight=680},CloseButtonText=T("Затвори") };
            // _closed and _closingDiscard are tested first because the discard's Hide runs inside
            // Run while _busy is true; otherwise that close would be cancelled. A close while busy
            // is refused, and a dirty close is cancelled and turned into a parked hide.
            _dialog.Closing+=(_,args)=>{if(_closed||_closingDiscard)return;if(_busy)args.Cancel=true;else if(_dirty){args.Cancel=true;_pending=()=>{_closingDiscard=true;_dialog.Hide();return Task.CompletedTask;};_discardPanel.Visibility=Visibility.Visible;}};
            // The day's terms load once the dialog is shown; the trailing Enable sets the initial
            // disabled state before any view exists.
            _dialog.Opened+=async(_,_)=>await Run(()=>Terms());Enable();
        }
        /// <summary>
        /// Invalidate runs in finally so async results that arrive after closing see _closed and
        /// are dropped.
        /// </summary>
        internal async Task ShowAsync() { try{await _dialog.ShowAsync();}finally{Invalidate();} }
        internal void Invalidate() { _closed=true;_service.Invalidate();_pending=null;_view=_preview=null;_desired.Clear();_selectors.Clear(); }
        /// <summary>
        /// Throws AlmanacValueException when no term view is loaded; Run turns that into the error
        /// message.
        /// </summary>
        private long CurrentTerm=>_view?["term"]?.Value<long>("id") ?? throw new AlmanacValueException(false);
        private string T(string text)=>KindergartenService.Translate(text,_language); private static void Id(DependencyObject o,string id)=>AutomationProperties.SetAutomationId(o,id);
        private void Text(StackPanel p,string value,string? id=null){TextBlock t=new() { Text=value,TextWrapping=TextWrapping.Wrap,IsTextSelectionEnabled=true };if(id!=null)Id(t,id);p.Children.Add(t);}
        private void Wire(Button b,string caption,string id,Func<Task> action){b.Content=T(caption);Id(b,id);b.Click+=async(_,_)=>await Run(action);}
        private void Button(Button b,string caption,string id,Func<Task> action){Wire(b,caption,id,action);_body.Children.Add(b);}
        private void Link(string caption,string id,Func<Task> action){Button b=new() { IsEnabled=!_busy&&!_closed };Wire(b,caption,id,action);_rows.Children.Add(b);_links.Add(b);}
        /// <summary>
        /// Rows are sorted by booking id so dictionary order cannot change the result; term 7,
        /// bookings {12:present, 5:absent} and reason "x" give
        /// {"term":7,"rows":[[5,"absent"],[12,"present"]],"reason":"x"}.
        /// </summary>
        private string Fingerprint() { var rows=new JArray(_desired.OrderBy(p=>p.Key).Select(p=>new JArray(p.Key,p.Value)));return new JObject { ["term"]=_view?["term"]?["id"]?.DeepClone(),["rows"]=rows,["reason"]=_reason.Text }.ToString(Newtonsoft.Json.Formatting.None); }
        private void Baseline() { _baseline=_lastEditor=Fingerprint();_dirty=false; }
        private void ClearPreview() { _preview=null;_confirm.IsChecked=false;_previewInfo.Children.Clear(); }
        /// <summary>
        /// Any real change drops the preview and unchecks the confirmation, so a save always
        /// matches the last preview; editing back to the baseline clears _dirty but still drops the
        /// preview.
        /// </summary>
        private void Changed() { if(_loading)return;string f=Fingerprint();if(f==_lastEditor)return;_lastEditor=f;_dirty=f!=_baseline;ClearPreview();Enable(); }
        private Task Navigate(Func<Task> action) { if(_dirty){_pending=action;_discardPanel.Visibility=Visibility.Visible;return Task.CompletedTask;}return action(); }
        /// <summary>
        /// Save needs an editable roster, a preview with canSave, the confirmation, a non-blank
        /// reason and no pending recovery id; Recover is enabled only while such an id exists.
        /// </summary>
        private void Enable() { bool ready=!_busy&&!_closed,editable=ready&&_rosterVisible&&_view?.Value<bool>("canEdit")==true;_terms.IsEnabled=_date.IsEnabled=ready;_nextTerms.IsEnabled=ready&&_termCursor>0;_refresh.IsEnabled=_history.IsEnabled=ready&&_view!=null;_allPresent.IsEnabled=editable&&_selectors.Count>0;_previewButton.IsEnabled=editable;_nextHistory.IsEnabled=ready&&_view!=null&&_historyCursor>0;_reason.IsEnabled=_confirm.IsEnabled=editable;_save.IsEnabled=editable&&_preview?.Value<bool>("canSave")==true&&_confirm.IsChecked==true&&!string.IsNullOrWhiteSpace(_reason.Text)&&WriteRecovery.PendingId(_scope)==null;_recover.IsEnabled=ready&&WriteRecovery.PendingId(_scope)!=null;_stay.IsEnabled=_discard.IsEnabled=ready;foreach(ComboBox selector in _selectors.Values)selector.IsEnabled=editable;foreach(Button link in _links)link.IsEnabled=ready; }
        /// <summary>
        /// Clicks while busy or closed are dropped silently. On failure the preview is cleared, and
        /// errors of the access, identity or target kind also Reset the editor, so no roster stays
        /// loaded after such an error.
        /// </summary>
        private async Task Run(Func<Task> action) { if(_busy||_closed)return;_busy=true;_error.Text="";Enable();try{await action();}catch(Exception e){ClearPreview();DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure,e);if(e is DesktopAccessException||e is AlmanacIdentityException||(e as AlmanacApiException) is { Code:var code }&&(code.Contains("access",StringComparison.Ordinal)||code.Contains("identity",StringComparison.Ordinal)||code.Contains("target",StringComparison.Ordinal)))Reset();_error.Text=PortalErrorLocalization.Message(e,_language);}finally{_busy=false;Enable();} }
        /// <summary>
        /// _loading keeps the reason reset from firing Changed; Baseline in finally leaves the
        /// editor clean even if a step throws.
        /// </summary>
        private void Reset() { _loading=true;try{_view=null;_rosterVisible=false;_desired.Clear();_selectors.Clear();_links.Clear();_summary.Children.Clear();_rows.Children.Clear();ClearPreview();_reason.Text="";_pending=null;_discardPanel.Visibility=Visibility.Collapsed;_historyCursor=0;}finally{_loading=false;Baseline();} }
        /// <summary>
        /// Fills the date picker only when it is empty, so a date the user chose is kept.
        /// </summary>
        private void Header(JObject r) { if(_date.Date==null)_date.Date=AlmanacValues.PickerDate(r.Value<string?>("businessDate")); }
        /// <summary>
        /// Values other than present, absent and announced all fall to the unrecorded label.
        /// </summary>
        private string Status(string value)=>T(value=="present"?"Присутно":value=="absent"?"Отсутно":value=="announced"?"Најавено отсуство":"Без внесено присуство");
        /// <summary>
        /// An empty picker falls back to today; the term cursor is 0 unless hasMore is set, which
        /// keeps Next terms disabled on the last page.
        /// </summary>
        private async Task Terms(long before=0) { string date=AlmanacValues.WireDate(_date.Date);if(date=="")date=AlmanacValues.WireDate(AlmanacValues.TodayForPicker);Reset();JObject state=await _service.TermsAsync(date,before);if(_closed)return;Header(state);_termCursor=state.Value<bool>("hasMore")?state.Value<long>("nextBeforeId"):0;Text(_summary,T("Термини за ден")+": "+state.Value<string>("date"));foreach(JObject term in state["items"]!.OfType<JObject>()){Text(_rows,term.Value<string>("title")!+" · "+term.Value<string>("startTime")+"–"+term.Value<string>("endTime"));long id=term.Value<long>("id");Link("Отвори","BulkOpenTerm-"+id,()=>Navigate(()=>Get(id)));}Text(_rows,T("Вчитани термини")+": "+((JArray)state["items"]!).Count,"BulkTermsCount");Baseline(); }
        /// <summary>
        /// "unrecorded" is offered only when attendanceId is 0, so an existing record cannot be set
        /// back to none. The handler is attached after the initial selection, and selectors stay
        /// disabled until Enable finds the view editable. A repeated bookingId makes _desired.Add
        /// throw, which Run reports.
        /// </summary>
        private async Task Get(long term) { Reset();JObject view=await _service.GetAsync(term);if(_closed)return;Header(view);_view=view;_rosterVisible=true;_loading=true;try{JToken item=view["term"]!;Text(_summary,item.Value<string>("title")+" · "+item.Value<string>("date")+" · "+item.Value<string>("startTime")+"–"+item.Value<string>("endTime"),"BulkTermTitle");Text(_summary,T("Резервирани деца")+": "+view.Value<int>("rosterCount"),"BulkRosterCount");if(!view.Value<bool>("canEdit"))Text(_summary,T("Само преглед. За групна промена е потребен тековен пристап, активен период и незаверено присуство за целиот час."));foreach(JObject row in view["rows"]!.OfType<JObject>()){long id=row.Value<long>("bookingId");string status=row.Value<string>("status")!;_desired.Add(id,status);ComboBox selector=new() { Header=row.Value<string>("childName"),HorizontalAlignment=HorizontalAlignment.Stretch,IsEnabled=false };Id(selector,"BulkStatus-"+id);foreach(string option in row.Value<long>("attendanceId")==0?new[]{"unrecorded","present","absent","announced"}:new[]{"present","absent","announced"})selector.Items.Add(new ComboBoxItem() { Content=Status(option),Tag=option });selector.SelectedItem=selector.Items.OfType<ComboBoxItem>().Single(i=>(string?)i.Tag==status);selector.SelectionChanged+=(_,_)=>{if(selector.SelectedItem is ComboBoxItem item){_desired[id]=(string)item.Tag!;Changed();}};_selectors.Add(id,selector);_rows.Children.Add(selector);}}finally{_loading=false;Baseline();}}
        /// <summary>
        /// Each selector change fires Changed as well; the repeated calls collapse because
        /// _lastEditor already matches.
        /// </summary>
        private Task AllPresent() { foreach(KeyValuePair<long,ComboBox> pair in _selectors){long id=pair.Key;ComboBox selector=pair.Value;_desired[id]="present";selector.SelectedItem=selector.Items.OfType<ComboBoxItem>().Single(i=>(string?)i.Tag=="present");}Changed();return Task.CompletedTask; }
        /// <summary>
        /// Each selector is read again rather than trusting _desired. The preview is cleared before
        /// the await, so a failed request leaves nothing saveable. Child names for the change lines
        /// come from the preview's own rows.
        /// </summary>
        private async Task Preview() { if(_view==null||!_rosterVisible)throw new AlmanacValueException(false);ClearPreview();foreach(KeyValuePair<long,ComboBox> pair in _selectors){long id=pair.Key;ComboBox selector=pair.Value;_desired[id]=(selector.SelectedItem as ComboBoxItem)?.Tag as string??throw new AlmanacValueException(false);}_lastEditor=Fingerprint();_dirty=_lastEditor!=_baseline;JObject preview=await _service.PreviewAsync(_view,_desired);if(_closed)return;_preview=preview;Text(_previewInfo,T("Проверени поединечни промени")+": "+preview.Value<int>("changedCount"),"BulkPreviewReady");Dictionary<long,string> names=preview["rows"]!.OfType<JObject>().ToDictionary(row=>row.Value<long>("bookingId"),row=>row.Value<string>("childName")!);foreach(JObject change in preview["changes"]!.OfType<JObject>())Text(_previewInfo,names[change.Value<long>("bookingId")]+": "+Status(change.Value<string>("beforeStatus")!)+" → "+Status(change.Value<string>("status")!));if(preview.Value<int>("changedCount")==0)Text(_previewInfo,T("Нема промени за зачувување."));}
        /// <summary>
        /// Reloading through Get replaces the roster with server state and takes a new baseline;
        /// the saved count is added afterwards because Get's Reset clears the summary.
        /// </summary>
        private async Task Save() { if(_preview==null||_confirm.IsChecked!=true)throw new AlmanacValueException(false);JObject receipt=await _service.SaveAsync(_preview,_reason.Text,true);if(_closed)return;_dirty=false;await Get(receipt.Value<long>("termId"));Text(_summary,T("Зачувани промени")+": "+receipt.Value<int>("changedCount"),"BulkSaved"); }
        /// <summary>
        /// _view is kept so Refresh and Next history stay enabled, while _rosterVisible is cleared
        /// so nothing is editable; the back link reopens the same term through Navigate.
        /// </summary>
        private async Task History(long before=0) { long term=CurrentTerm;ClearPreview();_rosterVisible=false;_selectors.Clear();_rows.Children.Clear();_links.Clear();JObject receipts=await _service.HistoryAsync(term,before);if(_closed)return;_historyCursor=receipts.Value<bool>("hasMore")?receipts.Value<long>("nextBeforeId"):0;Link("Назад кон присуството","BulkRosterReturn",()=>Navigate(()=>Get(term)));foreach(JObject receipt in receipts["items"]!.OfType<JObject>()){Text(_rows,"#"+receipt.Value<long>("id")+" · "+receipt["stamp"]!.Value<string>("localTime")+" · "+T("Зачувани промени")+": "+receipt.Value<int>("changedCount"));Text(_rows,receipt.Value<string>("reason")!);foreach(JObject row in receipt["afterRows"]!.OfType<JObject>())Text(_rows,row.Value<string>("childName")+": "+Status(row.Value<string>("status")!));}Text(_rows,T("Вчитани групни внесови")+": "+((JArray)receipts["items"]!).Count,"BulkHistoryCount"); }
        /// <summary>
        /// The term is reloaded only when the server reports completed and, checked again after the
        /// call, no pending id remains; otherwise the outcome is shown as uncertain and a new
        /// request is discouraged.
        /// </summary>
        private async Task Recover() { string? id=WriteRecovery.PendingId(_scope);if(id==null)return;JObject status=await _service.StatusAsync(id);if(_closed)return;if(status.Value<string>("status")=="completed"&&WriteRecovery.PendingId(_scope)==null)await Get(status["receipt"]!.Value<long>("termId"));else{ClearPreview();_error.Text=T("Исходот е неизвесен. Не испраќај ново барање.");} }
    }
}
