/*
 * Turns the page's loaded rows into the visible record list. BindRecords asks MatchingRows for the
 * filtered, sorted rows and keeps one 100-row page of them in _rows. It then rebuilds _records,
 * either as a wrap of child cards or as one card per row with its fields and action buttons. The
 * async helpers below run center dialogs, guarded by _busy and _service, and show any failure in
 * _status.
 */
using System.Security;
using System.Globalization;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using TranslateX;
using Newtonsoft.Json.Linq;
using Windows.ApplicationModel.DataTransfer;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Almanac;

public sealed partial class KindergartenPage : Page {
    void BindRecords() {
        var counts=_serverSubjectProgramCounts;
        // Managers on a server that has the lesson library but not the center curriculum contract
        // get program counts from the local preview. Plans are grouped by SubjectId, and each
        // subject counts its distinct Series, so series A, A, B give 2. A failure shows in _status
        // and leaves the server counts in place.
        if(_module=="ec_subjects"&&_service is not null
           &&_profile?.Value<bool>("canManage")==true
           &&AlmanacContract.Supports(_profile,"lessonLibraryVersion")
           &&!AlmanacContract.Supports(_profile,"centerCurriculumVersion"))try{counts=CenterCurriculumPreview.Read(_service.SelectionScope).Subjects.GroupBy(plan=>plan.SubjectId).ToDictionary(group=>group.Key,group=>group.Select(plan=>plan.Series).Distinct().Count());}catch(Exception ex){_status.Message=T(ex.Message);_status.IsOpen=true;}
        // Pages hold 100 rows, and _page is clamped to the last page. With 250 matches, a stored
        // page 5 becomes 249/100 = 2, which shows rows 200–249, and _hasMore is false because 300
        // is not below 250. With no matches, -1/100 is 0, so the page becomes 0.
        var rows=MatchingRows();_matchCount=rows.Count;_page=Math.Clamp(_page,0,Math.Max(0,(rows.Count-1)/100));_rows.Clear();
        _rows.AddRange(rows.Skip(_page*100).Take(100));_hasMore=(_page+1)*100<rows.Count;
        _records.Children.Clear();UpdatePaging();
        // Child rows render as identity cards and return early, skipping the per-row cards below.
        // module and childId are copied for each row so every click and portrait loader keeps its
        // own row. A portrait loader is given only when photo navigation exists, and clicks
        // re-check _busy.
        if((CompactChildren||_module=="children"&&_loadedState!="archived")&&_rows.Count>0){var wrap=new FlowPanel{Spacing=12};foreach(var row in _rows){var childId=row.Value<long>("id");var module=_module;var navigation=_childPhotoNavigation;var serverPortraits=_profile is not null&&AlmanacContract.Supports(_profile,"centerChildPortraitVersion");var card=NativeChildIdentity.CreateCard(row,T,navigation is null?null:()=>new CenterChildPortraitService(navigation,_service!).DisplayAsync(module,childId,serverPortraits));card.IsEnabled=!_busy;card.Click+=(_,_)=>{if(!_busy)ChildDossierRequested?.Invoke(module,childId);};wrap.Children.Add(card);}_records.Children.Add(wrap);return;}
        // Outside the profile module, an empty list shows a centered message. Group modules also
        // get a create button: ec_groups opens activation, groups opens a blank editor. The
        // closing "no records" card is added as well.
        if(_rows.Count==0&&_module!="profile"){var empty=new StackPanel{Spacing=16,HorizontalAlignment=HorizontalAlignment.Center,VerticalAlignment=VerticalAlignment.Center};empty.Children.Add(new TextBlock{Text=T("нема записи"),Foreground=(Brush)Application.Current.Resources["SystemFillColorCriticalBrush"],HorizontalAlignment=HorizontalAlignment.Center});if(_module is "groups" or "ec_groups")empty.Children.Add(Button("Креирај ја првата група",()=>{if(_module=="ec_groups")_=ActivateGroupAsync();else _=EditAsync(null);},true));_records.Children.Add(new Grid{MinHeight=280,Children={empty}});}
        foreach(var row in _rows){var fields=row["fields"]!;var panel=new StackPanel{Spacing=12};
            // Children modules show the child's identity with its group name, or a not-loaded
            // notice until _childGroupsReady is set.
            if(_module is "children" or "ec_children")panel.Children.Add(NativeChildIdentity.Create(
                row,_childGroupsReady?_childGroups.GetValueOrDefault(row["id"]!.ToString(),""):T("Групата не е вчитана"),T));
            else panel.Children.Add(new TextBlock{Text=$"#{row["id"]} · {fields["title"]}",FontSize=18,FontWeight=FontWeights.SemiBold,TextWrapping=TextWrapping.Wrap});
            // The year line is skipped for periodIndependent definitions, and center pages label
            // the year as a period.
            if(_module is "ec_children" or "ec_guardians")panel.Children.Add(new TextBlock{Text=T("Статус")+": "+T(row.Value<string>("state")??""),TextWrapping=TextWrapping.Wrap});
            else if(_definition?.Value<bool>("periodIndependent")!=true)panel.Children.Add(new TextBlock{Text=$"{T(_center?"Период":"Воспитна година")}: {fields["year"]} · {T("Статус")}: {T(row.Value<string>("state")??"")}",TextWrapping=TextWrapping.Wrap});
            // Center pages list the remaining non-empty fields, leaving out year, title and
            // multiline fields.
            if(_center)foreach(var field in ((JArray)_definition["fields"]!).OfType<JObject>().Where(f=>f.Value<string>("key") is not("year" or "title")&&f.Value<string>("type")!="multiline")){
                var value=fields[field.Value<string>("key")!]?.ToString();
                // A value that matches one of the field's options shows that option's translated
                // label; any other value is formatted by DisplayField using the field type.
                if(!string.IsNullOrEmpty(value)){var raw=(field["options"] as JArray)?.OfType<JObject>().FirstOrDefault(o=>o.Value<string>("value")==value);
                    panel.Children.Add(new TextBlock{Text=$"{T(field.Value<string>("mk"))}: {(raw is null?AlmanacValueContract.DisplayField(field.Value<string>("key")!,value,_language,field.Value<string>("type")):T(raw.Value<string>("mk")))}",TextWrapping=TextWrapping.Wrap});}}
            var actions=new FlowPanel{Spacing=8};
            var subjectCard=_module=="ec_subjects";
            // Every detail action goes through AddToolbarAction with the subject-card flag.
            void Details(string label,string icon,Action action,string? value=null){AddToolbarAction(label,icon,action,subjectCard,actions,value);}
            // Shows a dash while _subjectLessonCounts is null, and 0 for a subject missing from
            // it. The program count appears only when counts exist and the subject is not
            // archived.
            if(subjectCard){Details("Лекции по предмет","\uE82D",
                    ()=>SubjectLessonsRequested?.Invoke(row.Value<long>("id")),
                    _subjectLessonCounts?.GetValueOrDefault(row["id"]?.ToString()??"").ToString(AlmanacValues.Culture(_language))??"—");
                if(counts is not null&&row.Value<string>("state")!="archived")
                    Details("Програми по предмет","\uE8F1",
                        ()=>SubjectCurriculumRequested?.Invoke(row.Value<long>("id")),
                        counts.GetValueOrDefault(row.Value<long>("id")).ToString(AlmanacValues.Culture(_language)));}
            else if(_center){var related=CenterLessonControls.RelatedModule(_module);
                // The label is the mk name of the related module's definition; First throws if
                // CenterDefinitions lacks that key.
                if(related is not null)Details(KindergartenService.CenterDefinitions.OfType<JObject>()
                        .First(m=>m.Value<string>("key")==related).Value<string>("mk")!,"\uE82D",
                    ()=>_=ViewRowsAsync(related,row));}
            if(_center&&_module is "ec_program_lessons" or "ec_term_lessons")actions.Children.Add(Button("Зачувана содржина на лекцијата",()=>_=ShowLessonSnapshotAsync(_module,row)));
            // Only active ec_groups rows get the subject and reactivation actions, and managers
            // with the lesson library also get the curriculum action.
            if(_module=="ec_groups"&&row.Value<string>("state")!="archived"){actions.Children.Add(Button("Предмети на групата",()=>_=GroupSubjectsAsync(row)));actions.Children.Add(Button("Активирај во нов период",()=>_=ActivateGroupAsync(row)));
                if(_profile?.Value<bool>("canManage")==true&&AlmanacContract.Supports(_profile,"lessonLibraryVersion"))actions.Children.Add(Button("Наставна програма",()=>GroupCurriculumRequested?.Invoke(row.Value<long>("id"))));}
            Details("Преглед / промена","\uE70F",()=>_=EditAsync(row));
            if(_definition?.Value<bool>("readOnly")!=true)Details("Историја на исправки","\uE81C",()=>_=HistoryAsync(row));
            // Drafts get a finalize action, labelled differently in archives. Read-only
            // definitions hide history and archive, and archived rows hide archive.
            if(row.Value<string>("state")=="draft")Details(_module=="archives"?"Заклучи воспитна година":"Завери запис","\uE73E",()=>_=CorrectAsync("finalize",row));
            if(row.Value<string>("state")!="archived"&&_definition?.Value<bool>("readOnly")!=true)Details("Архивирај","\uE7B8",()=>_=CorrectAsync("archive",row));
            // Subject rows place the actions in an auto-width right column; other rows stack the
            // actions under the text.
            if(subjectCard){var layout=new Grid{ColumnSpacing=12};layout.ColumnDefinitions.Add(new());layout.ColumnDefinitions.Add(new() {Width=GridLength.Auto});
                    panel.VerticalAlignment=VerticalAlignment.Center;actions.VerticalAlignment=VerticalAlignment.Center;
                    Grid.SetColumn(actions,1);layout.Children.Add(panel);layout.Children.Add(actions);_records.Children.Add(Card(layout));}
            else {panel.Children.Add(actions);_records.Children.Add(Card(panel));}}
        if(_rows.Count==0)_records.Children.Add(Card(new TextBlock{Text=T("Нема записи."),TextWrapping=TextWrapping.Wrap,HorizontalAlignment=HorizontalAlignment.Center,Margin=new(0,24,0,24)}));
    }

    List<JObject> MatchingRows(){var culture=AlmanacValues.Culture(_language);var q=_search.Text.Trim();IEnumerable<JObject> query=_allRows;
        // In compact child mode with a loaded year, only children in _periodChildren remain, and
        // none remain until that set is ready.
        if(CompactChildren&&_loadedYear.Length>0)query=!_periodChildrenReady?[]:query.Where(row=>_periodChildren.Contains(row["id"]?.ToString()??""));
        // The query is searched in id, state and every displayed field value joined with " · ",
        // ignoring case and diacritics in the language's culture.
        if(q!="")query=query.Where(row=>culture.CompareInfo.IndexOf(string.Join(" · ",new[]{row["id"]?.ToString()??"",row["state"]?.ToString()??""}.Concat((row["fields"] as JObject??new()).Properties().Select(p=>AlmanacValueContract.DisplayField(p.Name,p.Value!.ToString(),_language)))),q,CompareOptions.IgnoreCase|CompareOptions.IgnoreNonSpace)>=0);
        // Index 1 sorts by id ascending. Index 2 sorts by name or title, culture-aware and
        // case-insensitive, with id as the tie-break. Any other index sorts by id descending.
        IOrderedEnumerable<JObject> result=_sort.SelectedIndex switch{1=>query.OrderBy(row=>row.Value<long>("id")),2=>query.OrderBy(row=>CompactChildren
            ?NativeChildIdentity.Name(row):row["fields"]?.Value<string>("title")??"",StringComparer.Create(culture,true)).ThenBy(row=>row.Value<long>("id")),_=>query.OrderByDescending(row=>row.Value<long>("id"))};
        return result.ToList();}
    /// <summary>
    /// Reads every row of the module, passing empty strings for both filter arguments.
    /// </summary>
    Task<List<JObject>> ReferenceRowsAsync(string module) { return _service!.ReadAllAsync(module,"",""); }
    /// <summary>
    /// Does not set busy. The returned period list replaces _periods, and ApplyLanguage is then
    /// called with the current language.
    /// </summary>
    async Task ManagePeriodsAsync(){if(_busy||_service is null)return;
        try{_periods=await CenterPeriodDialogs.ManageAsync(_service,XamlRoot,ActualTheme,_language);ApplyLanguage(_language);}catch(Exception ex){_status.Message=T(ex.Message);_status.IsOpen=true;}}
    /// <summary>
    /// Busy covers only the dialog. LoadAsync runs after the finally block, so the list reloads
    /// even when the dialog fails. source is the group to reactivate; null means a new group for
    /// _year.Text.
    /// </summary>
    async Task ActivateGroupAsync(JObject? source=null){if(_busy||_service is null)return;SetBusy(true);
        try{await CenterStructureDialogs.ActivateAsync(_service,XamlRoot,ActualTheme,_language,_periods,_year.Text,source);}
        catch(Exception ex){_status.Message=T(ex.Message);_status.IsOpen=true;}finally{SetBusy(false);}await LoadAsync();}
    async Task GroupSubjectsAsync(JObject group){if(_busy||_service is null)return;
        // An edit request opens a new ec_programs record prefilled with the group's year and id.
        // Otherwise, a returned program row opens its lessons.
        try{var (edit,row)=await CenterStructureDialogs.SubjectsAsync(_service,XamlRoot,ActualTheme,_language,group);if(edit)
            await EditAsync(null,"ec_programs",new(){["year"]=group["fields"]?["year"],["group_id"]=group["id"]?.ToString()});
            else if(row is not null)await ViewRowsAsync("ec_program_lessons",row);}catch(Exception ex){_status.Message=T(ex.Message);_status.IsOpen=true;}}
}
