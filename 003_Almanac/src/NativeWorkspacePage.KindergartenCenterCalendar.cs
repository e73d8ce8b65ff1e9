/*
 * Provides the education-center administration screens of the workspace page: a setup checklist, a
 * filterable day or week calendar, a read-only view of one class, a help panel, and dialogs for
 * makeup classes and schedule changes. Each screen and dialog first awaits
 * RequireCenterAdminAsync, which reloads _profile and checks role, center/admin flags and contract
 * versions, so later version checks read that fresh profile. The calendar loads its record tables,
 * checks their links, and builds its controls and a CenterCalendarScope. A local refresh function
 * then copies the control values into page fields, filters and sorts the terms, and redraws the
 * result panel. Both dialogs share the _dialogs counter with the rest of the page and reload the
 * calendar when they close.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
namespace Almanac;
public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Opens the makeup-class dialog and reloads the calendar once it closes, whether it succeeded
    /// or failed.
    /// </summary>
    private async Task OpenCenterMakeupsAsync()
    {
        // Returns with nothing done when the page is busy, disposed or already showing a dialog,
        // so only one dialog can be open at a time.
        if (_busy || _disposed || _dialogs > 0) return;
        await RequireCenterAdminAsync();
        AlmanacContract.RequireVersion(_profile!, "centerMakeupVersion");
        // The counter is raised only after the access and version checks pass, so a failing check
        // leaves it unchanged and no finally block is needed to undo it.
        _dialogs++;
        var dialog = new CenterMakeupDialog(_navigation!, _language, XamlRoot!, ActualTheme);
        _centerMakeupDialog = dialog;
        // Errors from the dialog go to Error instead of propagating, and the finally block always
        // releases the dialog and lowers the counter, so a failed dialog does not block later
        // ones.
        try{await dialog.ShowAsync();}
        catch (Exception error){Error(error);}
        finally{dialog.Invalidate();_centerMakeupDialog=null;_dialogs--;}
        // The reload is skipped if the page was disposed while the dialog was open; otherwise the
        // calendar is rebuilt so it shows changes made in the dialog.
        if(!_disposed)await Run(CenterCalendarAsync,true);
    }

    /// <summary>
    /// Follows the same guard, counter and reload steps as the makeup dialog, for one source term
    /// chosen from the given terms.
    /// </summary>
    private async Task OpenCenterScheduleAsync(JObject source, IEnumerable<JObject> terms)
    {
        if (_busy || _disposed || _dialogs > 0) return;
        await RequireCenterAdminAsync();
        AlmanacContract.RequireVersion(_profile!, "centerScheduleChangeVersion");
        _dialogs++;
        // The planned-absence flag is read from the profile that RequireCenterAdminAsync has just
        // reloaded.
        var dialog = new CenterScheduleDialog(_navigation!, _language, XamlRoot!, ActualTheme, source, terms, AlmanacContract.Supports(_profile!,"centerPlannedAbsenceVersion"));
        _centerScheduleDialog = dialog;
        try { await dialog.ShowAsync(); } catch (Exception error) { Error(error); } finally { dialog.Invalidate(); _centerScheduleDialog = null; _dialogs--; }
        if (!_disposed) await Run(CenterCalendarAsync, true);
    }

    /// <summary>
    /// Access gate for every center screen here: the role check comes first, then a fresh profile,
    /// then the center/admin flags and the two required contract versions.
    /// </summary>
    private async Task RequireCenterAdminAsync()
    {
        DesktopAccessPolicy.Require(_navigation!.School.Role,"administration");
        // If the profile fails to load, the records panel is cleared before the exception is
        // rethrown, so no stale content stays visible.
        try{_profile=await _service!.PortalAsync("profile");}
        catch{_records.Children.Clear();throw;}
        // Center and Admin are checked only after the profile reload, and a failure clears the
        // page before throwing.
        if(!Center||!Admin){_records.Children.Clear();throw new DesktopAccessException();}
        // Unlike the two failures above, a version mismatch throws without clearing the records
        // panel.
        if(!AlmanacContract.Supports(_profile,"educationCenterVersion")||!AlmanacContract.Supports(_profile,"periodListVersion"))
            throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.",false);
    }

    /// <summary>
    /// Targets outside the "kg_ec_" prefix are allowed only when an enabled section item has that
    /// tag; "kg_ec_" targets need Admin and permission for the school role in
    /// SchoolNavigationCatalog.
    /// </summary>
    private bool CanOpenCenterTarget(string target) =>
        !target.StartsWith("kg_ec_",StringComparison.Ordinal)
            ?_sections.Items.OfType<ComboBoxItem>().Any(i=>i.Tag as string == target && i.IsEnabled)
            :Admin&&SchoolNavigationCatalog.CanOpen(_navigation!.School.Role,target);
    /// <summary>
    /// Routes a target from the help panel or calendar: disallowed targets are ignored, "kg_ec_"
    /// targets go to the page's owner, and any other target switches the section on this page.
    /// </summary>
    private Task OpenCenterTargetAsync(string target)
    {
        if (!CanOpenCenterTarget(target)) return Task.CompletedTask;
        if (target.StartsWith("kg_ec_",StringComparison.Ordinal))
        {
            // While the page is busy, the target is stored in _pendingNavigation instead of
            // raising OpenRequested; a later target overwrites an earlier one.
            if(_busy)_pendingNavigation=target;else OpenRequested?.Invoke(this,target);
            return Task.CompletedTask;
        }
        return SwitchAsync(target,true);
    }

    /// <summary>
    /// Adds the help control without clearing the records panel, and gives it the same open and
    /// permission callbacks that the calendar uses.
    /// </summary>
    private Task CenterHelpAsync()
    {
        _records.Children.Add(new CenterHelpControl(_language,OpenCenterTargetAsync,CanOpenCenterTarget));
        return Task.CompletedTask;
    }

    /// <summary>
    /// Builds the setup checklist: one card per area, with record counts for the center tables and
    /// non-archived periods.
    /// </summary>
    private async Task CenterSetupAsync()
    {
        await RequireCenterAdminAsync();AutomationProperties.SetAutomationId(Card(T("Поставување на центарот"),T("Ознаката „Има записи“ потврдува само постоење на податоци. Проверете ги точноста, овластувањата и документите одделно.")),"CenterSetup");
        // sources holds only the modules that loaded; names of failed modules go into errors, so
        // one failure does not stop the checklist.
        var sources=new Dictionary<string,List<JObject>>();var errors=new HashSet<string>();
        // Modules load one after another; any exception from a module is caught and recorded, not
        // rethrown.
        foreach(var module in new[]{"ec_staff","ec_subjects","ec_groups","ec_programs","ec_children","ec_guardians","ec_enrollments","ec_terms","ec_bookings"})
            try{sources[module]=await AllAsync(module);}catch{errors.Add(module);}
        // The period count skips periods whose archived flag is true; a period with no archived
        // value counts as active.
        if(_disposed)return;var periods=Items(_profile!,"periods").OfType<JObject>().Count(p=>!p.Value<bool>("archived"));
        // Returns null for a module that failed to load, so its card gets no count line instead of
        // showing zero.
        int? records(string module)=>sources.TryGetValue(module,out var rows)?rows.Count:null;
        // Adds the count line only when a count is given; for example, 3 rows gives the
        // has-records label with 3, and 0 rows gives the no-records label with 0.
        void link(string key,string title,string detail,string? section,int? count=null){
            var card=Card(T(title),T(detail));if(count is int value)card.Children.Add(Text(T(value>0?"Има записи":"Нема записи")+": "+value,15));}
        link("profile","Податоци за центарот","Проверете ги називот, адресата и контактите на установата.","settings");
        // The periods card counts from the profile instead of a module table, and it gets a button
        // that opens period management.
        var periodCard=Card(T("Периоди"),T("Изберете активен период со точни датуми."));periodCard.Children.Add(Text(T(periods>0?"Има записи":"Нема записи")+": "+periods,15));AutomationProperties.SetAutomationId(ActionButton(periodCard,"Управувај со периоди",()=>CenterPeriodsAsync()),"CenterSetupPeriods");
        foreach(var x in new[]{("ec_staff","Наставници"),("ec_subjects","Предмети"),("ec_groups","Групи по период"),("ec_programs","Програми по група и предмет"),("ec_children","Деца"),("ec_guardians","Родители / старатели"),("ec_enrollments","Запишувања"),("ec_terms","Термини / часови"),("ec_bookings","Избрани термини за деца")})
            link(x.Item1,x.Item2,"Отворете ја евиденцијата и проверете ги записите и нивните врски.","kg_"+x.Item1,records(x.Item1));
        link("access","Пристап и улоги","Проверете кој има одобрено право за работа во центарот.","access");
        link("consents","Старателски права и согласности","Проверете ги потписниците, важноста и оригиналите на документите.","consents");
        link("contracts","Прием и договор","Проверете го целиот тек на прием и потпишување пред првиот час.","application");
        link("resources","Просторија пред избор на место","Пред резервирање место за дете потврдете просторија за часот во календарскиот ресурсен дневник.","center_resources");
        link("backups","Резервни копии и обновување","Потврдете одговорно лице и успешно обновување во одобрена проверка.","security_backups");
        // A single warning card covers every failed module, without naming them.
        if(errors.Count>0)Card(T("Некои евиденции не се вчитани. Освежете и проверете го пристапот."));
        _records.Children.Add(new CenterHelpControl(_language,OpenCenterTargetAsync,CanOpenCenterTarget));
    }

    /// <summary>
    /// Loads all calendar tables and checks their links before clearing the page; it then builds
    /// the filter controls and runs the first refresh after reservations load.
    /// </summary>
    private async Task CenterCalendarAsync()
    {
        await RequireCenterAdminAsync();var t=new Dictionary<string,List<JObject>>();
        // Unlike the setup checklist, a failure in any table ends the whole load.
        foreach(var m in new[]{"ec_terms","ec_programs","ec_groups","ec_staff","ec_children","ec_bookings","ec_enrollments","ec_attendance"})t[m]=await AllAsync(m);
        // Each table is indexed by its "id" value, so two rows with the same id make ToDictionary
        // throw before anything is drawn.
        if(_disposed)return;var byId=t.ToDictionary(pair=>pair.Key,pair=>pair.Value.ToDictionary(r=>r["id"]!.ToString()!));var scope=new CenterCalendarScope{page=this,byId=byId,tables=t};_calendarTables=t;
        // Terms whose state is "archived" are left out of the checks, the filters and the
        // calendar.
        var visibleTerms=t["ec_terms"].Where(r=>r.Value<string>("state")!="archived").ToArray();
        // Each visible term needs a valid date and times with the end after the start; for
        // example, 10:00–10:00 throws. Its program, group and teacher links are also resolved,
        // with the results discarded, so problems FindRow reports surface before the page is
        // cleared.
        foreach(var term in visibleTerms)
            if(!AlmanacValues.TryWireDate(F(term,"date"),out _)||!AlmanacValues.TryWireTime(F(term,"start_time"),out var termStart)||!AlmanacValues.TryWireTime(F(term,"end_time"),out var termEnd)||termEnd<=termStart)
                throw new AlmanacValueException(false);
            else{var program=scope.FindRow("ec_programs",term,"program_id");scope.FindRow("ec_groups",program,"group_id");scope.FindRow("ec_staff",term,"teacher_id");}
        // Bookings with state "archived" are dropped; each remaining booking has its term,
        // enrollment and child links resolved the same way.
        var bookings=t["ec_bookings"].Where(r=>r.Value<string>("state")!="archived").ToArray();
        foreach(var booking in bookings){
            scope.FindRow("ec_terms",booking,"term_id");
            var enrollment=scope.FindRow("ec_enrollments",booking,"enrollment_id");
            scope.FindRow("ec_children",enrollment,"child_id");
        }
        var resourceSupported=AlmanacContract.Supports(_profile!,"centerResourceVersion");
        // The previous resource service is invalidated before the new one replaces it in
        // _calendarResourceService.
        _calendarResourceService?.Invalidate();var resourceService=new CenterResourceService(_navigation!.User,_navigation.School);_calendarResourceService=resourceService;
        // Without resource support, assets stay empty and the location and reserved-room filters
        // are disabled below.
        var resourceAssets=resourceSupported?await resourceService.AllAssetsAsync():new List<JObject>();
        // This list starts empty and is shared by reference with the scope; refresh maps whatever
        // it holds at the time it runs.
        var resourceBindings=new List<JObject>();
        // Checked again because the asset load awaits, and the page may be disposed meanwhile.
        if(_disposed)return;
        _records.Children.Clear();Card(T("Календар на центарот"),T("Слободните места бараат потврдена просторија и важат за вчитаниот преглед. Конечната проверка се прави при зачувување."));
        var controls=new FlowPanel{Spacing=10};_records.Children.Add(controls);scope.controls=controls;void icon(string title,string glyph,Func<Task> action)=>scope.AddIconButton(title,glyph,action);
        // Refresh reloads the selected section, or "kg_ec_calendar" when no section is selected or
        // its tag is null.
        icon("Назад","\uE72B",scope.GoBackAsync);icon("Освежи","\uE72C",()=>LoadSectionAsync(_sections.SelectedItem is ComboBoxItem selected?(string?)selected.Tag??"kg_ec_calendar":"kg_ec_calendar"));
        // The picker is first limited to 1900-01-08 through 2100-12-24; refresh narrows these
        // limits in week view.
        var date=new CalendarDatePicker{Date=AlmanacValues.ForPicker(_calendarDate),MinDate=AlmanacValues.ForPicker(new DateOnly(1900,1,8)),MaxDate=AlmanacValues.ForPicker(new DateOnly(2100,12,24)),Language=AlmanacValues.LanguageTag(_language)};AutomationProperties.SetName(date,T("Датум"));AutomationProperties.SetAutomationId(date,"CenterCalendarDate");controls.Children.Add(date);
        var week=new CheckBox{Content=T("Неделен преглед"),IsChecked=_calendarWeek};AutomationProperties.SetAutomationId(week,"CenterCalendarWeek");controls.Children.Add(week);
        var cancelled=new CheckBox{Content=T("Прикажи откажани часови"),IsChecked=_calendarCancelled};AutomationProperties.SetAutomationId(cancelled,"CenterCalendarCancelled");controls.Children.Add(cancelled);
        // Periods are keyed and labelled by name, and _year is the saved selection.
        var period=scope.Combo("Период","Сите периоди","CenterCalendarPeriod",Items(_profile!,"periods").OfType<JObject>().Select(p=>(p.Value<string>("name")!,p.Value<string>("name")!)),_year);
        var group=scope.Combo("Група","Сите групи","CenterCalendarGroup",t["ec_groups"].Select(scope.Classroom),_calendarGroup);
        var teacher=scope.Combo("Наставник","Сите наставници","CenterCalendarTeacher",t["ec_staff"].Select(scope.Teacher),_calendarTeacher);
        var child=scope.Combo("Дете","Сите деца","CenterCalendarChild",t["ec_children"].Select(scope.Child),_calendarChild);
        var room=scope.Combo("Текстуална просторија","Сите текстуални простории","CenterCalendarRoom",visibleTerms.Select(scope.RoomName).Where(r=>r!="").Distinct().Select(r=>(r,r)),_calendarRoom);
        var location=scope.Combo("Локација","Сите локации","CenterCalendarLocation",resourceAssets.Where(a=>a.Value<string>("kind")=="location").Select(a=>(a["id"]!.ToString()!,(string)a["fields"]!["name"]!)),_calendarLocation);
        var typedRoom=scope.Combo("Резервирана просторија","Сите резервирани простории","CenterCalendarTypedRoom",resourceAssets.Where(a=>a.Value<string>("kind")=="room").Select(scope.TypedClassroom),_calendarTypedRoom);
        // Both resource filters depend on the same contract flag.
        location.IsEnabled=typedRoom.IsEnabled=resourceSupported;
        var actions=new FlowPanel{Spacing=10};_records.Children.Add(actions);var result=new StackPanel{Spacing=12};AutomationProperties.SetAutomationId(result,"CenterCalendarResults");_records.Children.Add(result);
        var loadedAt=AlmanacValues.BusinessNow;var suppressDate=false;
        // The calendar's state object holds what its reload, filter and busy handlers share.
        scope.resourceAssets=resourceAssets;scope.resourceSupported=resourceSupported;scope.resourceService=resourceService;scope.resourceBindings=resourceBindings;scope.result=result;scope.actions=actions;scope.week=week;scope.cancelled=cancelled;scope.date=date;scope.location=location;scope.typedRoom=typedRoom;scope.period=period;scope.group=group;scope.teacher=teacher;scope.child=child;scope.room=room;scope.bookings=bookings;scope.visibleTerms=visibleTerms;scope.refresh=refresh;
        // Previous and Next move by one unit of the current view; Today returns to the system
        // date.
        AutomationProperties.SetAutomationId(ActionButton(actions,"Претходна",()=>shift(-1)),"CenterCalendarPrevious");AutomationProperties.SetAutomationId(ActionButton(actions,"Денес",today),"CenterCalendarToday");AutomationProperties.SetAutomationId(ActionButton(actions,"Следна",()=>shift(1)),"CenterCalendarNext");
        ActionButton(actions,"Уреди термини",()=>OpenCenterTargetAsync("kg_ec_terms"));
        if(AlmanacContract.Supports(_profile!,"centerNoticeVersion"))AutomationProperties.SetAutomationId(ActionButton(actions,"Известувања за часови",OpenCenterNoticesAsync),"CenterCalendarNotices");
        if(AlmanacContract.Supports(_profile!,"centerMakeupVersion"))AutomationProperties.SetAutomationId(ActionButton(actions,"Надоместни часови",OpenCenterMakeupsAsync),"CenterCalendarMakeups");
        // Steps seven days per unit in week view, otherwise one; for example, delta -1 in week
        // view goes back 7 days. Setting the picker date raises DateChanged, and that handler runs
        // refresh.
        async Task shift(int delta){_calendarDate=_calendarDate.AddDays(week.IsChecked==true?7*delta:delta);date.Date=AlmanacValues.ForPicker(_calendarDate);await Task.CompletedTask;}
        async Task today(){_calendarDate=DateOnly.FromDateTime(DateTime.Today);date.Date=AlmanacValues.ForPicker(_calendarDate);await Task.CompletedTask;}
        // Saves every control value to page fields, so a later rebuild starts with the same
        // selections. It then filters the terms, orders them by date string and start-time string,
        // and replaces the result panel.
        async Task refresh()
        {
            _calendarDate=DateOnly.FromDateTime(date.Date!.Value.DateTime);_calendarWeek=week.IsChecked==true;_calendarCancelled=cancelled.IsChecked==true;_year=(period.SelectedItem as ComboBoxItem)?.Tag as string??"";_calendarGroup=(group.SelectedItem as ComboBoxItem)?.Tag as string;_calendarTeacher=(teacher.SelectedItem as ComboBoxItem)?.Tag as string;_calendarChild=(child.SelectedItem as ComboBoxItem)?.Tag as string;_calendarRoom=(room.SelectedItem as ComboBoxItem)?.Tag as string;_calendarLocation=(location.SelectedItem as ComboBoxItem)?.Tag as string;_calendarTypedRoom=(typedRoom.SelectedItem as ComboBoxItem)?.Tag as string;
            // Keeps the date as picked, before the week-view limits below can move it.
            var boundaryDate=date.Date!.Value.DateTime;
            // Archived terms were already dropped; cancelled terms stay only when the cancelled
            // box is ticked, and a null filter (an empty period) means no restriction on that field.
            var rows=visibleTerms.Where(r=>_calendarCancelled||F(r,"state")!="cancelled")
                .Where(r=>(_year==""||F(r,"year")==_year)&&(_calendarGroup==null||F(scope.FindRow("ec_programs",r,"program_id"),"group_id")==_calendarGroup)&&(_calendarTeacher==null||F(r,"teacher_id")==_calendarTeacher)&&(_calendarRoom==null||F(r,"room")==_calendarRoom)&&(_calendarChild==null||t["ec_bookings"].Any(b=>!b.Value<bool>("archived")&&scope.ChildId(b).ToString()==_calendarChild&&new TermReservationFilter{term=r,scope=scope}.Matches(b)))&&(_calendarLocation==null||scope.ResourceBound(_calendarLocation,r))&&(_calendarTypedRoom==null||scope.ResourceBound(_calendarTypedRoom,r)))
                .OrderBy(r=>F(r,"date")).ThenBy(r=>F(r,"start_time")).ToArray();
            // The handler is detached because the limit and date changes below can raise
            // DateChanged again, which would start a new refresh from inside this one.
            date.DateChanged-= DateChanged;
            // In week view the limits move to the week boundaries that
            // AlmanacPageSemantics.CenterWeekStart and CenterWeekEnd return for the fixed outer
            // dates.
            date.MinDate=AlmanacValues.ForPicker(_calendarWeek?AlmanacPageSemantics.CenterWeekStart(new DateOnly(1900,1,8)):new DateOnly(1900,1,8));
            date.MaxDate=AlmanacValues.ForPicker(_calendarWeek?AlmanacPageSemantics.CenterWeekEnd(new DateOnly(2100,12,24)):new DateOnly(2100,12,24));
            // CenterBoundaryDate picks the date to show from the picked date and the new limits,
            // and the handler is reattached only after that date is set.
            _calendarDate=AlmanacPageSemantics.CenterBoundaryDate(boundaryDate,_calendarDate,date.MinDate.DateTime,date.MaxDate.DateTime);date.Date=AlmanacValues.ForPicker(_calendarDate);date.DateChanged+=DateChanged;
            // Terms are filtered, while bookings, assets and bindings are passed in full.
            // Selecting an item opens that term's details with only the non-archived bookings that
            // point to it.
            result.Children.Clear();result.Children.Add(new CenterCalendarControl(date!.Date!.Value.DateTime,_calendarWeek,_language,AlmanacContract.Supports(_profile!,"centerScheduleChangeVersion"),OpenCenterScheduleAsync)
            {
                Terms=rows.Select(rowToIndependentTerm).ToArray(),AllBookings=bookings.Select(rowToIndependentBooking).ToArray(),
                Assets=resourceAssets.Select(rowToIndependentAsset).ToArray(),Bindings=resourceBindings.Select(rowToIndependentBinding).ToArray(),SourceRows=visibleTerms,
                ItemSelected=(termId,_)=>CenterTermDetailsAsync(byId["ec_terms"][termId],scope.FindRow("ec_programs",byId["ec_terms"][termId],"program_id"),bookings.Where(b=>F(b,"term_id")==termId).ToArray(),t,scope.FindRow)
            });
        }
        // All combo boxes and check boxes trigger refresh through Run. The date handler is a named
        // local function so refresh can detach it and reattach it.
        foreach(var control in new ComboBox[]{period!,group!,teacher!,child!,room!,location!,typedRoom!})control.SelectionChanged+=(_,_)=>_=Run(refresh);date.DateChanged+=DateChanged;week.Checked+=(_,_)=>_=Run(refresh);week.Unchecked+=(_,_)=>_=Run(refresh);cancelled.Checked+=(_,_)=>_=Run(refresh);cancelled.Unchecked+=(_,_)=>_=Run(refresh);
        // suppressDate is reset after every change, so it can skip at most one DateChanged event.
        async void DateChanged(CalendarDatePicker sender,CalendarDatePickerDateChangedEventArgs args){if(!suppressDate)_=Run(refresh);suppressDate=false;await Task.CompletedTask;}
        // Reservations load before the first refresh, which is skipped if the page was disposed
        // during the load.
        await scope.LoadReservationsAsync();if(!_disposed)_=Run(refresh);
    }

    /// <summary>
    /// Shows one class with its child reservations and attendance status, using the table lookup
    /// passed in.
    /// </summary>
    private async Task CenterTermDetailsAsync(JObject term,JObject program,JObject[] reservations,Dictionary<string,List<JObject>> tables,Func<string,JObject,string,JObject> reference)
    {
        await RequireCenterAdminAsync();
        var p=new StackPanel{Spacing=10};p.Children.Add(Text(F(term,"title"),22));p.Children.Add(Text(F(term,"date")+" · "+F(term,"start_time")+" – "+F(term,"end_time"),15));p.Children.Add(Text(F(program,"title"),15));
        // Children are sorted by title using the language's culture, ignoring case.
        foreach(var booking in reservations.OrderBy(r=>F(reference("ec_children",reference("ec_enrollments",r,"enrollment_id"),"child_id"),"title"),StringComparer.Create(AlmanacValues.Culture(_language),true))){
            var child=reference("ec_children",reference("ec_enrollments",booking,"enrollment_id"),"child_id");
            // Only non-archived attendance rows whose booking_id matches the booking are counted.
            var row=tables["ec_attendance"].Where(a=>!a.Value<bool>("archived")&&F(a,"booking_id")==F(booking,"id")).ToArray();
            // A cancelled booking is labelled cancelled whatever its attendance; otherwise no row
            // means not recorded, more than one row asks the user to check the records, and
            // exactly one row is mapped from its status.
            var status=F(booking,"status")=="cancelled"?"Откажан":row.Length==0?"Не е евидентирано":row.Length>1?"Проверете ги записите":F(row[0],"status")switch{"present"=>"Присутен","absent"=>"Отсутен","announced"=>"Најавено отсуство",_=>"Непознат статус"};
            p.Children.Add(Text(F(child,"title")+" · "+T(status),15));
        }
        // An empty reservation list gets an explanatory line instead of child rows.
        if(reservations.Length==0)p.Children.Add(Text(T("Нема резервации за овој час."),15));
        await ShowReadOnlyDialogAsync("Преглед на часот",p);
    }

    /// <summary>
    /// Maps the staff, child and guardian kinds to labels; any other kind throws before the
    /// translation runs.
    /// </summary>
    private string CenterIdentityKindLabel(string kind)=>T(kind switch
    {
        "staff"=>"Наставник",
        "child"=>"Дете",
        "guardian"=>"Родител / старател",
        _=>throw new AlmanacIdentityException(false)
    });
}
