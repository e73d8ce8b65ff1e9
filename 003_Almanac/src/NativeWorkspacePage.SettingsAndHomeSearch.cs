/*
 * Builds several workspace screens, each of which loads data through `_service.PortalAsync` or
 * `AlmanacApiClient.SendAsync`, fills a `NativeForm` or a set of panels, and sends the edited
 * values back. The screens are the school year editor, revision history, school settings with logo
 * upload and group languages, the complaint editor, paged child history and identity linking.
 * After a successful save, most screens call `Run` on their list or screen method so it is rebuilt
 * from the server. The home-card filter and `HomeSearchKey` work as a pair: both the query and
 * each card's text are turned into the same Latin search key, and a position list maps key matches
 * back onto the original characters for highlighting.
 */
using System; using System.Collections.Generic; using System.Threading.Tasks;
using System.Diagnostics; using global::Windows.Graphics.Imaging; using Microsoft.UI;
using Microsoft.UI.Xaml; using Microsoft.UI.Xaml.Controls; using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using System.Linq; using System.Text; using global::Windows.Storage; using global::Windows.Storage.Pickers; using global::Windows.Storage.Streams; using Newtonsoft.Json.Linq; using TranslateX;
using static Almanac.AlmanacValues;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Edits an existing year, or proposes a new one when `row` is null. Only the year-field
    /// catalogue, the two review checkboxes and, for years past preparation, the evidence inputs
    /// are shown.
    /// </summary>
    private async Task EditYearAsync(JObject? row)
    {
        var form = new NativeForm(_language);
        // For a new year, this is a fresh empty object, so the defaults written below do not touch
        // any row.
        var values = row?["fields"] as JObject ?? [];
        if (row is null)
        {
            var years = await _service.PortalAsync("years");
            var today=TodayDateTime;
            // Collects the parsed `end_date` of every year already on the server. Rows with a
            // missing or unparsable end date are dropped through the `DateTime.MinValue` sentinel.
            var officialRuns = Items(years)
                .OfType<JObject>()
                .Select(y => TryCalendarDate(F(y, "end_date"), out var end) ? end.ToDateTime(TimeOnly.MinValue) : DateTime.MinValue)
                .Where(end => end != DateTime.MinValue).ToArray();
            var latestRun = officialRuns.Length == 0 ? (DateTime?)null : officialRuns.Max();
            var suggestedStart = today.Month >= 9 ? today.Year : today.Year - 1;
            // Starts the new year no earlier than the current one and no earlier than the year
            // after the latest existing one. For example, if today is in October of year N, then
            // `suggestedStart` is N. If the latest year ends in August of N+1, that year
            // contributes N+1, so `start` is N+1 and the name becomes "N+1/N+2".
            var start = Math.Max(suggestedStart, latestRun is { } run ? run.Year + (run.Month >= 9 ? 1 : 0) : suggestedStart);
            values["name"] = $"{start}/{start + 1}"; values["start_date"] = $"{start}-09-01"; values["end_date"] = $"{start + 1}-08-31";
        }
        foreach (var item in NativeForm.Catalog["yearFields"]!.OfType<JArray>())
        {
            var key = item[0].ToString();
            // A start or end date is required. The last flag is raised only on an existing year
            // that has left "preparation" and already has that date, which freezes dates once the
            // year is active. Other fields are text, and only `name` is required or given the
            // raised last flag (existing rows only).
            if (key.EndsWith("date")) form.Date(key,item[1].ToString()!,values.Value<string>(key) ?? "", key is "start_date" or "end_date", row is not null && row.Value<string>("state") != "preparation" && values.Value<string>(key) is { Length: > 0 } && key is "start_date" or "end_date");
            else form.Text(key,item[1].ToString()!,values.Value<string>(key) ?? "",key=="name",false,row is not null && key=="name");
        }
        // Caps these optional pickers at today, so they cannot hold a future date. Keys missing
        // from the catalogue are skipped.
        foreach (var inputKey in new[] { "program_date", "report_date" })
            if (form.Inputs.GetValueOrDefault(inputKey) is CalendarDatePicker picker)
                picker.MaxDate = TodayForPicker;
        form.Check("groups_reviewed","Прегледани групи, капацитети и кадар",values.Value<string>("groups_reviewed")=="yes"); form.Check("health_reviewed","Прегледани годишни здравствени податоци",values.Value<string>("health_reviewed")=="yes");
        // Once a year is out of preparation, edits also carry the decision, reason and
        // signed-original evidence collected below.
        if (row is not null && row.Value<string>("state") != "preparation") form.Evidence(true);
        // The save callback moves `decision`, `reason` and `signedOriginal` out of the field bag
        // and onto the request's top level, using an empty string if one is absent. It then nests
        // the remaining fields and remembers the saved year name in `_year`. The year list reloads
        // only when `EditAsync` reports success.
        if (await EditAsync("Воспитна година",form,async fields=>{fields.Remove("_requestId");var request=Request(row);foreach(var key in new[]{"decision","reason","signedOriginal"}){request[key]=fields[key]?.DeepClone()??"";fields.Remove(key);}request["fields"]=fields;var saved=await _service.PortalAsync("year_save",request);_year=F(saved,"name");},"Зачувај",preferredWidth:360))await Run(YearsAsync,true);
    }

    /// <summary>
    /// Shows a read-only list of revisions for one row. `module` is sent only when given, so
    /// callers without one hit the action with just the id.
    /// </summary>
    private async Task HistoryAsync(string action,JObject row,string? module=null)
    {
        var request = new JObject { ["id"] = row["id"] }; if (module is not null) request["module"] = module;
        var data = await _service.PortalAsync(action,request);
        var stack=new StackPanel{Spacing=18};
        foreach(var item in Items(data).OfType<JObject>())
        {
            var card=new StackPanel{Spacing=5};card.Children.Add(Text($"{item["date"]??item["createdAtUtc"]} · #{item["userId"]} · {T("Ревизија")} {item["revision"]}",15));
            // Revisions may wrap their snapshot in a `document` object or carry `fields` directly,
            // and both shapes are accepted.
            var snapshot=((item["document"] as JObject)??item) ["fields"] as JObject; if(snapshot is not null)card.Children.Add(FieldsView(snapshot));
            foreach(var key in new[]{"decision","reason","signedOriginal"}) if(item.Value<string>(key) is { Length:>0 } value)card.Children.Add(Text($"{Label(key)}: {value}",15));
            stack.Children.Add(card);
        }
        await ShowReadOnlyDialogAsync("Историја",stack);
    }

    /// <summary>
    /// Rebuilds the settings screen. The school form and logo upload are always shown. Group
    /// ownership and languages appear only outside `Center` and only when the server contract
    /// supports group configuration.
    /// </summary>
    private async Task SettingsAsync()
    {
        _records.Children.Clear();
        var schools=await AlmanacApiClient.SendAsync(_navigation.User,"almanac.schools",new{},null,true);
        // `First` throws if the current school is not in the list, so the screen fails instead of
        // editing the wrong school.
        var row=schools["items"]!.OfType<JObject>().First(s=>string.Equals(F(s,"id"),_navigation.School.Company_ID,StringComparison.OrdinalIgnoreCase));
        var form=new NativeForm(_language);
        // Each tuple is a JSON key, a field name and a label. Only the JSON key and the label are
        // used to build and save the form.
        var mapping=new[]{("shortName","Short_Name","Краток назив"),("wholeName","Whole_Name","Целосен назив"),("phone","Phone","Телефон"),("email","Email","Е-пошта"),("city","City","Град"),("address","Address","Адреса"),("taxNumber","Tax_Number","Даночен број")};
        foreach(var item in mapping)form.Text(item.Item1,item.Item3,row.Value<string>(item.Item1)??"",item.Item1=="shortName");
        _records.Children.Add(form);
        // Holds the current logo as Base64. The picker closure replaces it and the save closure
        // sends it, so a new logo is only kept after saving.
        var logo=row.Value<string>("logo");
        ActionButton(form,"Избери лого",async()=>
        {
            var picker=new FileOpenPicker{ViewMode=PickerViewMode.Thumbnail,CommitButtonText=T("Избери")};picker.FileTypeFilter.Add(".png");picker.FileTypeFilter.Add(".jpg");picker.FileTypeFilter.Add(".jpeg");
            global::WinRT.Interop.InitializeWithWindow.Initialize(picker,_navigation.OwnerHwnd);if(await picker.PickSingleFileAsync() is not {} file)return;
            using var source=await file.OpenReadAsync();var decoder=await BitmapDecoder.CreateAsync(source);
            // Rejects images over 4096 pixels on either side or over 16,777,216 pixels in total
            // before decoding the full bitmap.
            long pixels=(long)decoder.PixelWidth*decoder.PixelHeight;if(decoder.PixelWidth>4096u||decoder.PixelHeight>4096u||pixels>16_777_216L)throw new System.ComponentModel.DataAnnotations.ValidationException(T("Сликата е премногу голема за безбедна обработка. Користете лого до 4096 x 4096 и 16 MP."));
            using var resized=new InMemoryRandomAccessStream();var encoder=await BitmapEncoder.CreateAsync(BitmapEncoder.PngEncoderId,resized);
            // Each axis is capped at 220 on its own, so a 1000×500 image is encoded as 220×220,
            // while a 100×80 image keeps its size.
            encoder.BitmapTransform.ScaledWidth=Math.Min(220u,decoder.PixelWidth);encoder.BitmapTransform.ScaledHeight=Math.Min(220u,decoder.PixelHeight);encoder.SetSoftwareBitmap(await decoder.GetSoftwareBitmapAsync(BitmapPixelFormat.Bgra8,BitmapAlphaMode.Premultiplied));await encoder.FlushAsync();
            // Copies the whole re-encoded PNG stream into memory and keeps it as Base64 for the
            // save request.
            var bytes=new byte[resized.Size];using var reader=new DataReader(resized.GetInputStreamAt(0));await reader.LoadAsync((uint)resized.Size);reader.ReadBytes(bytes);logo=Convert.ToBase64String(bytes);
        });
        // Trims any text box to 120 characters. Setting `Text` fires the handler again, but then
        // the length is at most 120 and it stops.
        foreach(var box in form.Inputs.Values.OfType<TextBox>())box.TextChanged+=(_,__)=>{var text=box.Text;if(text.Length>120)box.Text=text[..120];};
        ActionButton(form,"Зачувај",async()=>{if(!form.Validate())return;
            var request=new JObject{["id"]=row["id"]};foreach(var item in mapping)request[item.Item1]=form.Value(item.Item1);
            request["logo"]=logo??"";
            await _service.PortalAsync("school_save",request);await Run(SettingsAsync);
        });
        if(Center)return;
        if(!AlmanacContract.Supports(_profile,"groupConfigurationVersion"))
        {
            Card(T("Јазици на групите"),T("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување."));return;
        }
        var options=await _service.PortalAsync("group_options");
        var ownership=new NativeForm(_language);
        ownership.Choice("ownership","Јавна / приватна установа",[("public",T("Јавна")),("private",T("Приватна"))],options["settings"]?.Value<string>("ownership")??"",true);_records.Children.Add(ownership);
        // Each ownership save carries a new request id, so two clicks are two distinct requests.
        ActionButton(ownership,"Зачувај",async()=>{var request=new JObject{["ownership"]=ownership.Value("ownership"),["_requestId"]=Guid.NewGuid()};await _service.PortalAsync("group_ownership_save",request);await Run(SettingsAsync);});
        // Stores the card in the `languages` field, because `LanguagesAsync` clears and refills
        // that panel each time it runs.
        languages=Card(T("Јазици на групите"),null);await LanguagesAsync();
    }

    /// <summary>
    /// Redraws the language list inside the `languages` card. When `_languageView` is "editor", it
    /// then opens the add dialog once.
    /// </summary>
    async Task LanguagesAsync()
    {
        var data = await _service.PortalAsync("group_options");
        languages.Children.Clear();
        languages.Children.Add(Text(T("Јазици на групите"), 19));
        foreach (var language in Items(data, "languages").OfType<JObject>())
        {
            var row = new FlowPanel { Spacing = 8 };
            row.Children.Add(Text(language.Value<string>("name") ?? "", 15));
            ActionButton(row, "Избриши", async () =>
            {
                // Deletion happens only after the confirm dialog returns the primary button. The
                // request sends the language's `revision` along with its id, and the list is
                // redrawn afterwards.
                if (await new ContentDialog { XamlRoot = XamlRoot, RequestedTheme = ActualTheme, Title = T("Потврди"), Content = language.Value<string>("name"), PrimaryButtonText = T("Избриши"), CloseButtonText = T("Откажи") }.ShowAsync() == ContentDialogResult.Primary)
                    await Run(async () =>
                    {
                        await _service.PortalAsync("language_delete", new JObject { ["id"] = language["id"], ["revision"] = language["revision"] });
                        await LanguagesAsync();
                    }, true);
            });
            languages.Children.Add(row);
        }
        // Instead of opening the dialog directly, the button marks the editor state and redraws,
        // and the dialog opens at the end of the redraw.
        ActionButton(languages, "Додај јазик", () => { _languageId = 0; _languageView = "editor"; return LanguagesAsync(); });
        if (_languageView != "editor") return;
        // The editor adds a language by name; once saved, the rebuilt list shows it.
        _languageView = null;
        // The new language carries only its name.
        var form = new NativeForm(_language); form.Text("name", "Јазик", "", true);
        if (await EditAsync("Додај јазик", form, fields => _service.PortalAsync("language_add", new JObject { ["name"] = fields["name"] }))) await LanguagesAsync();
    }

    /// <summary>
    /// Opens the complaint form. It is read-only for non-admins once the complaint has left "new".
    /// Admins may change only the status and the response.
    /// </summary>
    private async Task ComplaintEditorAsync(JObject? row)
    {
        var form = new NativeForm(_language);
        bool closed = row is not null && !Admin && row.Value<string>("status")!="new";
        // Only periods open now can be chosen. A new complaint preselects `_complaintPeriodId`, or
        // nothing when that is 0. An existing complaint cannot change its period.
        form.Choice("periodId", "Период",Items(_listing,"periods").OfType<JObject>().Where(p=>p.Value<bool?>("isOpenNow")==true).Select(p=>(p["id"]!.ToString(), p.Value<string>("name")??"")),row?["periodId"]?.ToString()??(_complaintPeriodId==0?"":_complaintPeriodId.ToString()),true);if(row is not null)form.Inputs["periodId"].IsEnabled=false;
        form.Text("title","Наслов",row?.Value<string>("title")??"",true,false,Admin||closed);form.Text("description","Опис",row?.Value<string>("description")??"",true,true,Admin||closed);
        form.Choice("targetKind","Тип на поплака",[("general",T("Општа")),("teacher",T("Наставник")),("student",T("Дете"))],row?.Value<string>("targetKind")??"general");
        var people=Items(_listing,"people").OfType<JObject>().ToList();
        var targets=form.Choice("targetId","Лице",[],row?["targetId"]?.ToString()??"");
        ((ComboBox)form.Inputs["targetKind"]).SelectionChanged+=(_,__)=>form.SetChoices("targetId",people.Where(p=>F(p,"kind")==((ComboBoxItem)((ComboBox)form.Inputs["targetKind"]).SelectedItem).Tag?.ToString()).Select(p=>(p["id"]!.ToString(),NativeChildIdentity.Name(p))));
        form.SetChoices("targetId",people.Where(p=>F(p,"kind")==form.Value("targetKind")).Select(p=>(p["id"]!.ToString(),NativeChildIdentity.Name(p))));
        // A search term shorter than 3 characters lists everyone of the chosen type. Otherwise
        // names are matched by case-insensitive substring.
        form.Text("search","Пребарај лице (најмалку 3 знаци)","");ActionButton(form,"Пребарај",()=>{var term=form.Value("search");form.SetChoices("targetId",people.Where(p=>F(p,"kind")==form.Value("targetKind")&&(term.Length<3||NativeChildIdentity.Name(p).Contains(term,StringComparison.OrdinalIgnoreCase))).Select(p=>(p["id"]!.ToString(),NativeChildIdentity.Name(p))));return Task.CompletedTask;});
        if(row is not null)
        {
            // The status field is shown only for existing complaints and can be changed only by
            // admins. The response box is read-only for everyone else.
            form.Choice("status","Статус",[("new",T("Нова")),("review",T("Во разгледување")),("resolved",T("Решена"))],row.Value<string>("status")??"new");form.Inputs["status"].IsEnabled=Admin;
            form.Text("response","Одговор",row.Value<string>("response")??"",false,true,!Admin);
        }
        if(Admin||closed)
        {
            form.Inputs["targetKind"].IsEnabled=false;targets.IsEnabled=false;
        }
        if(closed)
        {
            // A closed complaint is shown without any save path.
            await ShowReadOnlyDialogAsync("Поплаки",form); return;
        }
        if(await EditAsync("Поплаки",form,async f=>
        {
            var request=Request(row);
            // These values are read from the form controls rather than from the callback's field
            // bag. Only `decision` and `reason` come from the bag, and default to an empty string.
            foreach(var key in new[]{"periodId","title","description","targetKind","targetId","status"})request[key]=form.Value(key);
            request["response"]=form.Value("response");
            request["decision"]=f["decision"]??"";request["reason"]=f["reason"]??"";await _service.PortalAsync("complaint_save",request);
        },"Зачувај",preferredWidth:360))await Run(ComplaintsAsync,true);
    }

    /// <summary>
    /// Lists children of the module that fits the mode and re-registers itself, so the list can be
    /// redrawn.
    /// </summary>
    private async Task ChildHistoryListAsync()
    {
        BeginList(ChildHistoryListAsync);
        var module=Center?"ec_children":"children";
        RenderChildCards(await AllAsync(module,""),module,ChildHistoryListAsync);
    }

    /// <summary>
    /// Builds a child's change log that loads pages on demand. `before` is the cursor: the id of
    /// the last event shown, sent with the next request.
    /// </summary>
    private async Task<StackPanel> BuildChildHistoryAsync(JObject child,string module)
    {
        string before="";
        var all=new StackPanel{Spacing=16};
        var more=new Button{Content=T("Постари промени")};
        var events=new StackPanel{Spacing=14};
        all.Children.Add(events);
        all.Children.Add(more);
        more.Click+=async(_,__)=>await Load();
        async Task Load()
        {
            var request=Request(null);request["childCustomerId"]=((string?)child["id"])??"";if(before.Length>0)request["before"]=before;
            var result=await _service.PortalAsync(module=="ec_children"?"ec_child_history":"child_history",request);
            var items=Items(result).OfType<JObject>().ToList();
            foreach(var item in items)
            {
                var line=Text($"{item["localDateTime"]} · {item["actorUserId"]} · {item["action"]} · {item["entityName"]} · #{item["entityId"]}",15);line.TextWrapping=TextWrapping.WrapWholeWords;line.Foreground=Accent;
                events.Children.Add(new Border{Padding=new(0,0,0,12),BorderThickness=new(0,0,0,1),BorderBrush=Rule,Child=new StackPanel{Spacing=5,Children={line,FieldsView(item["before"] as JObject??item["beforeJson"] as JObject),FieldsView(item["after"] as JObject??item["afterJson"] as JObject)}}});
            }
            // The cursor advances only when the server reports more data and the page was not
            // empty. Otherwise the "older" button is hidden, which stops further paging.
            if(result.Value<bool?>("hasMore")==true&&items.Count>0)before=items[^1]["id"]?.ToString()??"";else more.Visibility=Visibility.Collapsed;
        }
        await Load();
        // The placeholder is added only after the first page, so it never appears alongside
        // events.
        if(events.Children.Count==0)events.Children.Add(Text(T("нема записи"),15));
        return all;
    }

    /// <summary>
    /// Links a teacher, student or parent record to an approved user profile. Only admins can reach
    /// it, and school read access is checked again after each server call.
    /// </summary>
    private async Task IdentitiesAsync()
    {
        _records.Children.Clear();
        if(!Admin)throw new DesktopAccessException();
        var nav=_navigation;SensitiveDataAccess.RequireSchool(nav.School.Role,"read");
        var data=await AlmanacApiClient.SendAsync(nav.User,"almanac.school.data",new{companyGuid=nav.School.Company_ID,action="read"},null,true);
        SensitiveDataAccess.RequireSchool(nav.School.Role,"read");
        var users=await ProfileLinkSelection.ApprovedSchoolUsersAsync(nav.User,nav.School);
        if(_disposed||!ReferenceEquals(nav,_navigation))return; // стран навигациски настан победува завршување во заднина
        var form=new NativeForm(_language);
        (string, string)[] kinds=[("teacher",T("Наставник")),("student",T("Ученик")),("parent",T("Родител"))];
        var kind=form.Choice("kind","Улога",kinds,"teacher",true);form.Choice("entity","Запис",[],"",true);
        form.Choice("userId","Одобрен XNet профил",[],"",true);
        void BindCandidates()
        {
            // Candidate records come from the list key for the chosen role, with employees as the
            // default.
            var rows=Items(data,form.Value("kind") switch{"student"=>"candidateStudents","parent"=>"candidateParents",_=>"candidateEmployees"});
            // Only records in the open lifecycle state that are either known for the role or
            // allowed by policy are offered. The user list is the same for every role.
            var candidates=rows.OfType<JObject>().Where(r=>string.Equals(F(r,"lifecycleState"),AlmanacContract.LifecycleOpen,StringComparison.Ordinal)).ToList();
            form.SetChoices("entity",candidates.Where(r=>r.Value<bool?>("roleKnownByLifecycle")==true||r.Value<bool?>("candidateAllowedByPolicy")==true).Select(r=>(F(r,"entityId"),NativeChildIdentity.Name(r))));form.SetChoices("userId",users.Select(r=>(F(r,"id"),NativeChildIdentity.Name(r))));
        }
        kind.SelectionChanged += (_, __) => BindCandidates();
        BindCandidates();
        _records.Children.Add(form);
        ActionButton(form,"Поврзи",async()=>
        {
            if(!form.Validate())return;
            var request=new JObject{["kind"]=form.Value("kind"),["entityId"]=form.Value("entity"),["userId"]=form.Value("userId")};
            await _service.PortalAsync("identity_link",request);SensitiveDataAccess.RequireSchool(nav.School.Role,"read");await Run(IdentitiesAsync);
        });
    }

    /// <summary>
    /// Shows only home cards whose text contains the query after both are turned into search keys,
    /// and colours the matched characters. Cards must be tagged with their label and raw text, and
    /// untagged cards are ignored.
    /// </summary>
    private void FilterHomeCards(string search)
    {
        var terms=search.Trim();
        var terms_searchKey=HomeSearchKey(terms);
        var highlightBrush=new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.DarkOrange);
        foreach (var child in _records.Children)
        {
            // A child of `_records` is either a card panel itself or a stack whose first flow
            // panel holds the cards. Children with neither are left unchanged.
            var panel=child as FlowPanel ?? (child as StackPanel)?.Children.OfType<FlowPanel>().FirstOrDefault();
            if (panel is null)
            {
                continue;
            }

            var visibleCardsInPanel=false;
            foreach (var card in panel.Children.OfType<HomeCardButton>())
            {
                if (card.Tag is not ValueTuple<TextBlock, string>(var label, var content))
                {
                    continue;
                }

                var keyPositions=new System.Collections.Generic.List<int>();
                var fieldKey=HomeSearchKey(content,keyPositions);
                // An empty query shows every card and leaves its label plain.
                var termIndex=terms.Length==0?-1:fieldKey.IndexOf(terms_searchKey,StringComparison.Ordinal);
                var visible=terms.Length==0||termIndex>=0;
                card.Visibility=visible ? Microsoft.UI.Xaml.Visibility.Visible : Microsoft.UI.Xaml.Visibility.Collapsed;
                visibleCardsInPanel|=visible;
                label.Inlines.Clear();
                if(termIndex<0)
                    label.Text=content;
                else
                {
                    // Marks every raw character that backs a match. For "Ќеса" the key is "kjesa"
                    // and the positions are [0,0,1,2,3]. A query "kje" matches at key index 0 and
                    // ends at key index 2, which maps to raw index 1, so "Ќе" is marked. Searching
                    // from `termIndex+1` also finds overlapping matches.
                    var higlighted=new bool[content.Length];
                    while(termIndex>=0)
                    {
                        var rawStart=keyPositions[termIndex];
                        Array.Fill(higlighted,true,rawStart,keyPositions[termIndex+terms_searchKey.Length-1]-rawStart+1);
                        termIndex=fieldKey.IndexOf(terms_searchKey,termIndex+1,StringComparison.Ordinal);
                    }
                    // Splits the label into runs of characters with the same mark, so each run is
                    // coloured as a whole.
                    for(var index=0;index<content.Length;)
                    {
                        var end=index+1;
                        while(end<content.Length&&higlighted[end]==higlighted[index])end++;
                        var run=new Microsoft.UI.Xaml.Documents.Run
                        {
                            Text=content[index..end]
                        };
                        if (higlighted[index])
                        {
                            run.Foreground =highlightBrush;
                        }

                        label.Inlines.Add(run);
                        index=end;
                    }
                }
            }
            // A panel stays visible only if at least one tagged card matched. A panel with no
            // tagged cards is collapsed even for an empty query.
            child.Visibility=visibleCardsInPanel ? Microsoft.UI.Xaml.Visibility.Visible : Microsoft.UI.Xaml.Visibility.Collapsed;
        }
    }

    /// <summary>
    /// Lower-cases the text and turns Cyrillic letters, and some Latin letters with diacritics,
    /// into ASCII letters or digraphs. This lets queries in either script match. When `positions`
    /// is given, one source index is added per key character, so `positions[k]` is the raw index
    /// behind key character `k`.
    /// </summary>
    private static string HomeSearchKey(string value,System.Collections.Generic.List<int>? positions=null)
    {
        var key=new System.Text.StringBuilder();
        for(var i=0;i<value.Length;i++)
        {
            var c=char.ToLowerInvariant(value[i]);
            string compareValue=c switch
            {
                'а'=>"a",
                'б'=>"b",
                'в'=>"v",
                'г'=>"g",
                'д'=>"d",
                'ѓ'or'ǵ'or'đ'=>"gj",
                'е'=>"e",
                'ж'or'ž'=>"zh",
                'з'=>"z",
                'ѕ'=>"dz",
                'и'=>"i",
                'ј'=>"j",
                'к'=>"k",
                'л'=>"l",
                'љ'=>"lj",
                'м'=>"m",
                'н'=>"n",
                'њ'=>"nj",
                'о'=>"o",
                'п'=>"p",
                'р'=>"r",
                'с'=>"s",
                'т'=>"t",
                'ќ'or'ć'or'ḱ'=>"kj",
                'у'=>"u",
                'ф'=>"f",
                'х'=>"h",
                'ц'=>"c",
                'ч'or'č'=>"ch",
                'џ'or'ǆ'=>"dzh",
                'ш'or'š'=>"sh",
                _=>c.ToString(),
            };
            key.Append(compareValue);
            if (positions is not null)
            {
                for (var k=0; k<compareValue.Length; k++)
                    positions.Add(i);
            }
        }
        return key.ToString();
    }

    /// <summary>
    /// Creates a 24-point icon coloured with the theme's primary accent text brush.
    /// </summary>
    private FontIcon HomeGlyph(string glyph)
    {
        var icon=new FontIcon{Glyph=glyph,FontSize=24,VerticalAlignment=global::Microsoft.UI.Xaml.VerticalAlignment.Center};
        icon.Foreground=(Microsoft.UI.Xaml.Media.Brush)Application.Current.Resources["AccentTextFillColorPrimaryBrush"];
        return icon;
    }

    /// <summary>
    /// Maps home module keys to icon glyphs. Several modules share a glyph, and unknown keys get
    /// the same glyph as `center_publications`.
    /// </summary>
    private static string HomeModuleGlyph(string key)=>key switch
    {
        "children" or "guardians" or "center_payers" => "\uE716",
        "staff" or "access" or "center_identities" or "identities" => "\uE77B",
        "groups" => "\uE902",
        "terms" or "years" or "center_calendar" => "\uE787",
        "attendance" or "center_bulk_attendance" => "\uE9D5",
        "center_visits" => "\uE8AB",
        "center_prices" or "center_finance" => "\uE8C7",
        "child_history" or "security_audit" => "\uE81C",
        "security_backups" => "\uE753",
        "consents" or "lifecycle" or "center_safety" or "guardian_rights" or "privacy_requests" => "\uE72E",
        "settings" or "center_setup" => "\uE713",
        "center_resources" => "\uE80F",
        "programs" or "lessons" or "center_help" => "\uE8F1",
        "complaints" or "support" => "\uE8F2",
        "admission" or "pending" => "\uE73E",
        "center_publications" => "\uE8A5",
        "center_activities" => "\uE8D4",
        _ => "\uE8A5"
    };
}
