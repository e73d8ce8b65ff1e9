/*
 * Builds the screens for contract templates, subject lesson outlines, lesson editing, lesson
 * materials and media insertion, all drawn into the shared _records and _tools panels. Navigation
 * runs from LessonsAsync, with one card per subject, to SubjectLessonsAsync, which loads a
 * subject's topics and lessons in one portal call. From there the user opens TopicEditAsync or
 * LessonEditorAsync. Screens that register with RememberView clear the panels and rebuild them
 * from JSON rows, and edits set the shared _dirty flag. SubjectLessonsAsync sets _subjectId, and
 * the topic and lesson editors read it to save and to return to the right outline.
 */
using System.Text.RegularExpressions;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media.Imaging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.ApplicationModel.DataTransfer;
using Windows.Storage;
using Windows.Storage.Pickers;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Builds the template screen synchronously and returns an already completed task. The
    /// TemplateEditor helper receives the form, the document editor and the placeholder list so its
    /// buttons can act on them.
    /// </summary>
    private Task TemplateEditorAsync(JObject row, JObject options)
    {
        // Registers a closure that reopens this screen with the same row and options.
        RememberView(() => TemplateEditorAsync(row, options));
        _records.Children.Clear(); _tools.Children.Clear();
        // A missing name shows as empty text, and a missing document language falls back to "mk".
        var form = new NativeForm(_language); form.Text("name","Назив",row.Value<string>("name") ?? "",true); form.Choice("language","Јазик на документот",[("mk","Македонски"),("en","English"),("sq","Shqip"),("ro","Română")],row.Value<string>("language")??"mk",true);
        form.Check("active","Активен",row.Value<bool>("active")); _records.Children.Add(form);
        // A row without a "document" object gets a document built from empty text, so the editor
        // always starts with a document.
        var editor=new NativeDocumentEditor(row["document"] as JObject??NativeDocumentSchema.FromText(""),_language); _records.Children.Add(editor);
        editor.Changed += (_,_)=>_dirty=true;
        // Every form input raises the dirty flag when edited. Check boxes need both Checked and
        // Unchecked because a toggle raises only one of them.
        foreach(var input in form.Inputs.Values){if(input is TextBox text)text.TextChanged+=(_,_)=>_dirty=true; if(input is ComboBox combo)combo.SelectionChanged+=(_,_)=>_dirty=true; if(input is CheckBox check){check.Checked+=(_,_)=>_dirty=true;check.Unchecked+=(_,_)=>_dirty=true;}}
        var placeholders=new ComboBox{Header=T("Поле во договорот"),MinWidth=280};
        // Each placeholder is labelled by its "mk" text, then "en", then "key", and keeps the
        // whole JSON object in Tag.
        foreach(var key in Items(options,"placeholders").OfType<JObject>())placeholders.Items.Add(new ComboBoxItem{Content=T(key.Value<string>("mk")??key.Value<string>("en")??key.Value<string>("key")??""),Tag=key});
        // The placeholder box and the two field buttons are added to the form itself, after its
        // inputs, not to the command row.
        form.Children.Add(placeholders); var template=new TemplateEditor{page=this,row=row,form=form,editor=editor,placeholders=placeholders}; ActionButton(form,"Вметни поле",template.InsertPlaceholder); ActionButton(form,"Дополнително поле",template.AddCustomFieldAsync);
        var commands=new FlowPanel{Spacing=8};_records.Children.Add(commands);
        // Saving sends the template and marks it clean; printing uses the document as edited.
        ActionButton(commands,"Зачувај",template.SaveAsync);
        ActionButton(commands,"Печати",template.PrintAsync);
        ActionButton(commands,"Назад",template.BackAsync);return Task.CompletedTask;
    }
    private async Task LessonsAsync()
    {
        // Resetting _subjectId to 0 marks that no subject is open.
        _records.Children.Clear();_subjectId=0;
        foreach(var subject in await AllAsync("ec_subjects",""))
        {
            // Each card captures its own subject, so its button opens that subject's topics and
            // lessons.
            var card=Card(F(subject,"title"));ActionButton(card,"Теми и лекции",()=>Run(()=>SubjectLessonsAsync(subject.Value<long>("id")),true));
        }
    }
    private async Task SubjectLessonsAsync(long subjectId)
    {
        RememberView(()=>SubjectLessonsAsync(subjectId));
        _subjectId=subjectId;_records.Children.Clear();
        // One portal call returns the subject, its topics and its lessons. Draw below filters this
        // snapshot locally, so searching never fetches again.
        var data = await _service.PortalAsync("center_lesson_page",new JObject{["subjectId"]=subjectId});
        _records.Children.Add(Text(F(data["subject"],"title"),23));
        var commands=new FlowPanel{Spacing=8};
        _records.Children.Add(commands);
        ActionButton(commands,"Додај тема",()=>TopicEditAsync(new JObject()));
        ActionButton(commands,"Додај лекција",()=>LessonEditorAsync(new JObject(),data));
        var lessonOutline=new LessonOutline{page=this,subjectId=subjectId,data=data};
        // When the page was opened for a specific subject (_navigation.SubjectId above zero), back
        // is a plain button wired to OnBackClick. Otherwise it returns to the subject list.
        if(_navigation.SubjectId>0){var back=new Button{Content=T("Назад")};back.Click+=lessonOutline.OnBackClick;commands.Children.Add(back);}
        else ActionButton(commands,"Назад",lessonOutline.BackToLessonsAsync);
        var search = new TextBox{Header=T("Пребарај теми и лекции")};_records.Children.Add(search);
        var outline=new StackPanel{Spacing=12};_records.Children.Add(outline);
        // Each keystroke rebuilds the whole outline from the loaded data.
        search.TextChanged += (_,_)=>Draw();
        // Shows topics in sequence order, each with its lessons that pass Filter, also in sequence
        // order. A topic is skipped only when its title misses the search and none of its lessons
        // match. A topic whose title matches still lists only matching lessons. For example,
        // "math" shows topic "Mathematics" even when no lesson mentions it, with an empty lesson
        // list.
        void Draw()
        {
            outline.Children.Clear();
            // Topic titles are compared in invariant lowercase, while Filter compares lessons
            // case-insensitively in the current culture.
            var text=(search.Text??"").Trim().ToLowerInvariant();
            var lessons=Items(data,"lessons").OfType<JObject>();var topics=Items(data,"topics").OfType<JObject>();
            foreach(var topic in topics.OrderBy(item=>item.Value<int>("sequence")))
            {
                var topicLessons=lessons.Where(item=>item.Value<long>("topic_id")==topic.Value<long>("id")&&Filter(topic,item)).ToArray();
                var matches=text.Length==0||Clean(topic.Value<string>("title")).ToLowerInvariant().Contains(text);
                if(!matches&&topicLessons.Length==0)continue;
                var frame=new Border{Padding=new Thickness(18),CornerRadius=new CornerRadius(18),Background=Theme("SurfaceBackgroundBrush"),BorderBrush=Theme("SurfaceStrokeBrush"),BorderThickness=new Thickness(1)};
                var panel=new StackPanel{Spacing=8};frame.Child=panel;outline.Children.Add(frame);
                panel.Children.Add(Text(F(topic,"title"),19));
                // The lock notice is visible for final and archived topics and collapsed for every
                // other state.
                var topicState=F(topic,"state");var lockRow=new FlowPanel{Spacing=8,Visibility=topicState=="final"||topicState=="archived"?Visibility.Visible:Visibility.Collapsed};
                lockRow.Children.Add(Text(topicState=="archived"?"\uE72E":"\uE72E",18));lockRow.Children.Add(Text(topicState=="archived"?T("Темата е архивирана."):T("Тема финална")));panel.Children.Add(lockRow);
                // Writers see one toggle: a non-final topic can become final, and a final topic
                // can return to draft. Archiving also needs admin rights on ec_lesson_topics.
                // Archived topics get no commands.
                if(CanWrite()&&topicState!="archived"){var topicCommands=new FlowPanel{Spacing=8};if(topicState!="final")ActionButton(topicCommands,"Тема финална",() => TransitionRowAsync("ec_lesson_topics",topic,"final"));else ActionButton(topicCommands,"Врати на draft",() => TransitionRowAsync("ec_lesson_topics",topic,"draft"));if(_service.CanAdmin(_profile,"ec_lesson_topics"))ActionButton(topicCommands,"Архивирај",()=>TransitionRowAsync("ec_lesson_topics",topic,"archived"));panel.Children.Add(topicCommands);}
                foreach(var lesson in topicLessons.OrderBy(item=>item.Value<int>("sequence")))
                {
                    var item=new Border{Padding=new Thickness(14),CornerRadius=new CornerRadius(16),Background=Theme("ControlAltFillColorSecondaryBrush"),BorderBrush=Theme("SurfaceStrokeBrush"),BorderThickness=new Thickness(1)};
                    var lessonState=F(lesson,"state");
                    // A state suffix is added only for archived or final lessons. Content is shown
                    // with each HTML tag replaced by a space, so "<p>Hi</p>" displays as " Hi ".
                    item.Child=new FlowPanel{Children={Text(F(lesson,"title")+(lessonState=="archived"?" · "+T("Архивирана"):lessonState=="final"?" · "+T("Финална"):"")),new TextBlock{Opacity=.86,TextWrapping=TextWrapping.Wrap,Text=Regex.Replace(F(lesson,"content"),"<[^>]+>"," ")}}};
                    panel.Children.Add(item);
                    // Users without write access can open only final lessons, and then as a
                    // preview. Writers can open any lesson.
                    var canOpen=CanWrite()||lessonState=="final";
                    var itemCommands=new FlowPanel{Spacing=8,Visibility=canOpen?Visibility.Visible:Visibility.Collapsed};panel.Children.Add(itemCommands);
                    if(canOpen)ActionButton(itemCommands,CanWrite()?"Уреди лекција":"Преглед на лекција",()=>LessonEditorAsync(lesson,data));
                    // Writers can make a draft lesson final or archive it. A final lesson can go
                    // back to draft only with admin rights on ec_lessons. Archived lessons get no
                    // transition buttons.
                    if(CanWrite()&&lessonState=="draft"){ActionButton(itemCommands,"Финална",()=>TransitionRowAsync("ec_lessons",lesson,"final"));ActionButton(itemCommands,"Архивирај",()=>TransitionRowAsync("ec_lessons",lesson,"archived"));}
                    else if(CanWrite()&&lessonState=="final"&&_service.CanAdmin(_profile,"ec_lessons"))ActionButton(itemCommands,"Врати на draft",()=>TransitionRowAsync("ec_lessons",lesson,"draft"));
                }
                // Starts a new lesson row that carries only this topic's id at its top level.
                if(CanWrite()){var add=new FlowPanel{Spacing=8};panel.Children.Add(add);ActionButton(add,"Додај лекција во темата",()=>LessonEditorAsync(new JObject{["topic_id"]=topic.Value<long>("id")},data));}
            }
        }
        // Draws once straight away; later draws come from search edits.
        Draw();
        // A lesson is kept while the search is empty or its title or content contains the text.
        bool Filter(JObject topic,JObject lesson){var text=(search.Text??"").Trim();return text.Length==0||Clean(F(lesson,"title")+" "+F(lesson,"content")).Contains(text,StringComparison.CurrentCultureIgnoreCase);}
    }
    private async Task TopicEditAsync(JObject row)
    {
        // A topic without a sequence defaults its order to "1".
        var form=new NativeForm(_language);form.Text("title","Назив на темата",F(row,"title"),true);form.Text("sequence","Редослед",F(row,"sequence")==""?"1":F(row,"sequence"));
        // The form's "_requestId" is dropped and the current _subjectId is added before the fields
        // go into the body from Request(row) under module ec_lesson_topics. The outline reloads
        // only when EditAsync returns true.
        if(await EditAsync("Тема",form,async fields=>{fields.Remove("_requestId");fields["subject_id"]=_subjectId.ToString();var body=Request(row);body["module"]="ec_lesson_topics";body["fields"]=fields;await _service.PortalAsync("save",body);},"Зачувај",false,360))await Run(()=>SubjectLessonsAsync(_subjectId),true);
    }
    private async Task LessonEditorAsync(JObject row,JObject outline)
    {
        RememberView(()=>LessonEditorAsync(row,outline)); _records.Children.Clear(); _tools.Children.Clear();
        // Lesson values live under "fields"; a row without them, such as a new lesson, starts from
        // an empty object.
        var fields=row["fields"] as JObject??new JObject();
        // The lesson is read-only when either the lesson or its subject is archived.
        var readOnly=row.Value<string>("state")=="archived"||outline["subject"]?.Value<string>("state")=="archived";
        var form=new NativeForm(_language);
        form.Text("title","Наслов на лекцијата",fields.Value<string>("title")??"",true,false,readOnly);
        form.Choice("topic_id","Тема",Items(outline,"topics").OfType<JObject>().Select(item=>(Key:item.Value<long>("id").ToString(),Label:F(item,"title"))),fields.Value<string>("topic_id")??"",false);
        var fieldsGrid = new Grid();fieldsGrid.Children.Add(form);var subjectTitle = F(outline["subject"],"title");
        // The subject caption shares the grid cell with the form and is shifted 28 pixels up. Hit
        // testing is off, so it never catches clicks meant for the inputs under it.
        if(!string.IsNullOrWhiteSpace(subjectTitle)){var subjectText=Text(T("Предмет")+" · "+subjectTitle,16);subjectText.VerticalAlignment=VerticalAlignment.Top;subjectText.TextWrapping=TextWrapping.NoWrap;subjectText.TextTrimming=TextTrimming.CharacterEllipsis;subjectText.IsHitTestVisible=false;subjectText.RenderTransform=new TranslateTransform{Y=-28};fieldsGrid.Children.Add(subjectText);}
        _records.Children.Add(fieldsGrid);
        // Adds only the eight listed fields defined for ec_lessons in the profile, in the
        // profile's order. First throws if the profile has no ec_lessons module.
        foreach(var meta in Items(_profile,"modules").OfType<JObject>().First(m=>m.Value<string>("key")=="ec_lessons")["fields"]!.OfType<JObject>().Where(f=>new[]{"sequence","level","language","duration_minutes","goals","teacher_notes","activities","assessment"}.Contains(f.Value<string>("key"))))
        {
            var key=meta.Value<string>("key");form.Text(key,meta.Value<string>("mk"),fields.Value<string>(key)??"",meta.Value<bool>("required"),meta.Value<string>("type")=="multiline",readOnly);
        }
        // A XAML element can have only one parent. Clearing the form's children detaches the
        // inputs, which stay in form.Inputs, so the code below can place them in its own grids.
        form.Children.Clear();
        // Places the named inputs side by side in star-sized columns. Keys without an input are
        // skipped, so column indexes stay contiguous. With title 2 and topic 1, the title takes
        // two thirds of the width.
        void AddRow(NativeForm target,(string Key,double Width)[] columns)
        {
            var rowGrid=new Grid{ColumnSpacing=12};
            foreach(var column in columns){if(!target.Inputs.TryGetValue(column.Key,out var columnInput))continue;Grid.SetColumn(columnInput,rowGrid.ColumnDefinitions.Count);rowGrid.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(column.Width,GridUnitType.Star)});rowGrid.Children.Add(columnInput);}
            target.Children.Add(rowGrid);
        }
        AddRow(form,[("title",2),("topic_id",1)]);
        var detailsLeft=new StackPanel{Spacing=8};
        foreach(var key in new[]{"level","language","duration_minutes","sequence"}){if(form.Inputs.TryGetValue(key,out var detailInput))detailsLeft.Children.Add(detailInput);}
        var detailsRight=new Grid{ColumnSpacing=12};
        // The long-text fields share equal star columns, one per field present.
        foreach(var key in new[]{"goals","teacher_notes","activities","assessment"}){if(form.Inputs.TryGetValue(key,out var detailInput)){Grid.SetColumn(detailInput,detailsRight.ColumnDefinitions.Count);detailsRight.ColumnDefinitions.Add(new ColumnDefinition());detailsRight.Children.Add(detailInput);}}
        if(detailsLeft.Children.Count>0||detailsRight.Children.Count>0)
        {
            var grid=new Grid{ColumnSpacing=12};
            // The left column is 245 pixels wide when it holds inputs and 0 otherwise.
            grid.ColumnDefinitions.Add(new ColumnDefinition{Width=new GridLength(detailsLeft.Children.Count>0?245:0)});
            grid.ColumnDefinitions.Add(new ColumnDefinition());
            Grid.SetColumn(detailsRight,1);
            grid.Children.Add(detailsLeft);grid.Children.Add(detailsRight);
            form.Children.Add(new Expander{Header=T("Детали за лекцијата"),Content=grid,HorizontalAlignment=HorizontalAlignment.Stretch,HorizontalContentAlignment=HorizontalAlignment.Stretch});
        }
        JObject document;
        // Prefers the saved JSON document. A missing value parses "null", which fails like
        // malformed JSON, and the plain "content" is turned into a document instead.
        try{document=JObject.Parse(fields.Value<string>("document_json")??"null");}catch{document=NativeDocumentSchema.FromText(fields.Value<string>("content")??"");}
        if(document==null)document=NativeDocumentSchema.FromText(fields.Value<string>("content")??"");
        // A brand-new lesson with neither content nor document starts from an empty "doc" node.
        if(row.Value<long>("id")==0&&string.IsNullOrEmpty(fields.Value<string>("content"))&&string.IsNullOrEmpty(fields.Value<string>("document_json")))document=new JObject{["type"]="doc",["content"]=new JArray()};
        var editor=new NativeDocumentEditor(document,_language,readOnly,false,null,true,true){ResolveMediaAsync=ResolveLessonMediaAsync};
        // Media requests from the editor open the insert dialog for that media kind.
        editor.Changed+=(_,_)=>_dirty=true;editor.MediaRequested+=(_,kind)=>InsertMediaAsync(editor,kind);
        var titleRow=new Grid{ColumnSpacing=12};
        titleRow.ColumnDefinitions.Add(new ColumnDefinition());
        titleRow.ColumnDefinitions.Add(new ColumnDefinition{Width=GridLength.Auto});
        titleRow.Children.Add(Text(T("Структура на лекцијата"),22));
        var commands=new FlowPanel{Spacing=8};Grid.SetColumn(commands,1);titleRow.Children.Add(commands);
        var saveProgress=new ProgressRing{Width=20,Height=20,VerticalAlignment=VerticalAlignment.Center,Visibility=Visibility.Collapsed};
        if(!readOnly)
        {
            // An editable lesson gets a 20-pixel column between the heading and the buttons for
            // the save spinner, which moves the buttons to column 2.
            titleRow.ColumnDefinitions.Insert(1,new ColumnDefinition{Width=new GridLength(20)});
            Grid.SetColumn(saveProgress,1);Grid.SetColumn(commands,2);
            AutomationProperties.SetName(saveProgress,T("Се зачувува…"));ToolTipService.SetToolTip(saveProgress,T("Се зачувува…"));
            titleRow.Children.Add(saveProgress);
        }
        _records.Children.Add(titleRow);
        _records.Children.Add(editor);
        // Inputs mark the page dirty when edited, and all of them are disabled when the lesson is
        // read-only.
        foreach(var input in form.Inputs.Values){if(input is TextBox text)text.TextChanged+=(_,_)=>_dirty=true; if(input is ComboBox combo)combo.SelectionChanged+=(_,_)=>_dirty=true;input.IsEnabled=!readOnly;}
        if(row.Value<string>("state")=="final")form.Evidence(true);
        var materialsHost=new StackPanel{Spacing=10};_records.Children.Add(materialsHost);
        // Reloads the material list from the server each time it runs. It is passed as the refresh
        // callback to MaterialAsync and runs again after a delete.
        async Task DrawMaterialsAsync()
        {
            materialsHost.Children.Clear();
            // Materials need a lesson id, so an unsaved lesson shows only a hint.
            if(row.Value<long>("id")==0){materialsHost.Children.Add(Text(T("После зачувување на лекцијата можеш да додаваш материјали."),16));return;}
            var header=new FlowPanel{Spacing=10};
            header.Children.Add(Text(T("Материјали во лекцијата"),22));
            if(!readOnly)ActionButton(header,"Додај материјал",()=>MaterialAsync(row,null,readOnly,()=>DrawMaterialsAsync()));
            materialsHost.Children.Add(header);
            // Fetches all materials and keeps those whose lesson_id equals this lesson's id.
            var rows=(await AllAsync("ec_materials","")).Where(item=>item.Value<long>("lesson_id")==row.Value<long>("id")).ToArray();
            if(rows.Length==0){materialsHost.Children.Add(Text(T("Немате додадено материјали за оваа лекција."),16));return;}
            var box=new StackPanel{Spacing=8};materialsHost.Children.Add(box);
            foreach(var material in rows)
            {
                var item=new Border{Padding=new Thickness(14),CornerRadius=new CornerRadius(14),Background=Theme("SurfaceBackgroundBrush"),BorderBrush=Theme("SurfaceStrokeBrush"),BorderThickness=new Thickness(1)};
                // Delete asks for confirmation, sends a fresh request id, then redraws the list.
                item.Child=new StackPanel{Spacing=6,Children=
                {
                    Text(F(material,"title")),
                    new TextBlock{Text=F(material,"kind")+(string.IsNullOrWhiteSpace(F(material,"url"))?"":" · "+F(material,"url")),Opacity=.85,TextWrapping=TextWrapping.Wrap},
                    new FlowPanel{Spacing=8,Children={
                    new Button{Content=T("Уреди материјал")}.Also(b=>b.Click+=(_,_)=>MaterialAsync(row,material,readOnly,()=>DrawMaterialsAsync())),
                    new Button{Content=T("Избриши материјал")}.Also(b=>b.Click+=async(_,_)=>{if(await Confirm("Материјали за лекции","Избриши го материјалот?")){await _service.PortalAsync("delete",new JObject{["module"]="ec_materials",["id"]=material.Value<long>("id"),["requestId"]=Guid.NewGuid().ToString()});await DrawMaterialsAsync();}})
                    }}
                }};
                box.Children.Add(item);
            }
        }
        // Declared before SaveLessonAsync so its closure can use them. historyButton is assigned
        // below before any save can start, while materialButton stays null for read-only lessons.
        Button historyButton=null,materialButton=null;
        // With showValidation false, validation errors stay silent and the screen stays open after
        // saving.
        async Task SaveLessonAsync(bool showValidation,Guid? timelineEventId = null)
        {
            if(!form.Validate())return;
            var content=NativeDocumentEditor.PlainText(editor.Document);
            // The document's plain text is checked by KindergartenService. A non-empty message
            // stops the save, and it is shown only when requested and the page is not closing.
            var error=KindergartenService.ValidateDocument(content);
            if(!string.IsNullOrEmpty(error))
            {
                if(showValidation&&!_closing)await ShowReadOnlyDialogAsync("Валидација",Text(error,0xffb91c1c));
                return;
            }
            // The payload from form.Apply(row) gets three more values in its "fields": the plain
            // text, the full document JSON, and the first table as JSON.
            var saved=form.Apply(row);
            var data=saved["fields"] as JObject;
            data["content"]=content;data["document_json"]=JsonConvert.SerializeObject(editor.Document);data["table_json"]=JsonConvert.SerializeObject(NativeDocumentSchema.FirstTable(editor.Document));
            if(timelineEventId is Guid saveEventId)saved["timelineEventId"]=saveEventId.ToString();
            // The spinner is visible while the save request is awaited.
            saveProgress.Visibility=Visibility.Visible;
            var response=await _service.PortalAsync("save",saved);
            saveProgress.Visibility=Visibility.Collapsed;
            // For a new lesson with text, each returned item goes through transitionObject with
            // its returned state ("draft" if none), the document, and a fresh request id.
            foreach(var item in Items(response))
            {
                if(row.Value<long>("id")==0&&!string.IsNullOrEmpty(NativeDocumentEditor.PlainText(editor.Document)))
                    await _service.PortalAsync("transitionObject",new JObject{["module"]="ec_lessons",["objectId"]=item.Value<long>("id"),["state"]=item.Value<string>("state")??"draft",["requestId"]=Guid.NewGuid().ToString(),["document"]=JsonConvert.SerializeObject(editor.Document)});
            }
            // Only the first save of a new lesson replaces row with the stored record and gives
            // the editor its lesson id. Because row is a captured local, the history, material and
            // draw closures see the new id from then on.
            if(row.Value<long>("id")==0){row=_service.Save(response);editor.LessonId=row.Value<long>("id");}
            // History and materials stay disabled until the lesson has an id above zero.
            historyButton.IsEnabled=row.Value<long>("id")>0;
            if(materialButton!=null)materialButton.IsEnabled=row.Value<long>("id")>0;
            // An explicit save returns to the subject outline.
            if(showValidation&&!_closing)await SubjectLessonsAsync(_subjectId);
        }
        if(!readOnly)ActionButton(commands,"Зачувај",()=>SaveLessonAsync(true));
        historyButton=ActionButton(commands,"Историја",()=>HistoryAsync("ec_lessons",row,"lesson"));historyButton.IsEnabled=row.Value<long>("id")>0;
        // After a material is saved from this button, the whole lesson editor is rebuilt for the
        // same row. The list's own add button only redraws the list.
        if(!readOnly){materialButton=ActionButton(commands,"Додај материјал",()=>Run(()=>MaterialAsync(row,null,false,()=>Run(()=>LessonEditorAsync(row,outline)))));materialButton.IsEnabled=row.Value<long>("id")>0;}
        // The material list loads without being awaited, so the rest of the screen does not wait
        // for it.
        _ = DrawMaterialsAsync();
        ActionButton(commands,"Назад",()=>SubjectLessonsAsync(_subjectId));
        await Task.CompletedTask;
    }
    /// <summary>
    /// The MediaChoice object is shared by the upload button and AddMedia, so the dialog's save can
    /// see a file picked through the picker.
    /// </summary>
    private async Task InsertMediaAsync(NativeDocumentEditor editor,string kind)
    {
        var choice=new MediaChoice();
        var form=new NativeForm(_language);form.Text("url","Директна HTTPS адреса","");form.Text("alt","Опис","");
        // An uploaded file wins over a typed address; without one, the address must be absolute
        // HTTPS.
        ActionButton(form,"Прикачи датотека",()=>InsertMediaFromPickerAsync(kind,form,choice));
        // Kind "lessonImage" gets the image title; any other kind gets the video title.
        await EditAsync(kind=="lessonImage"?"Вметни слика":"Вметни видео",form,values=>AddMedia(values,kind,editor,choice),"Зачувај",false,360);
    }
    /// <summary>
    /// Media previews for the lesson editor go to LessonMediaService together with this page's
    /// service.
    /// </summary>
    private Task<LessonMediaPreview> ResolveLessonMediaAsync(string id) => LessonMediaService.PreviewAsync(_service, id);
    /// <summary>
    /// Opens a material dialog for the given lesson. row is null for a new material.
    /// </summary>
    private async Task MaterialAsync(JObject lesson,JObject row=null,bool readOnly=false,Func<Task> onSaved=null)
    {
        // Archived or calculated materials are always read-only, whatever the caller passed.
        readOnly=readOnly||row?.Value<string>("state") is "archived" or "calculated";
        var form=new NativeForm(_language);form.Text("title","Назив",F(row,"title"),true);
        var module=Items(_profile,"modules").OfType<JObject>().First(d=>d.Value<string>("key")=="ec_materials");
        // Kind and visibility choices come from the option lists defined for ec_materials in the
        // profile, and empty values default to "document" and "teacher". First throws if the
        // module or either field is missing.
        foreach(var key in new[]{"kind","visibility"}){var meta=module["fields"]!.OfType<JObject>().First(f=>f.Value<string>("key")==key);form.Choice(key,meta.Value<string>("mk"),(meta["options"] as JArray??new JArray()).OfType<JObject>().Select(o=>(o.Value<string>("key")!,T(o.Value<string>("label")!))),F(row,key)==""?(key=="kind"?"document":"teacher"):F(row,key),true);}
        // The attachment id is shown but not editable. Upload is offered only when editable, and
        // download whenever an attachment id exists.
        form.Text("content","Содржина",F(row,"content"),false,true);form.Text("url","HTTPS адреса",F(row,"url"));form.Text("attachment_id","Прикачена датотека",F(row,"attachment_id"),false,false,true);if(!readOnly)ActionButton(form,"Прикачи датотека",()=>UploadAttachmentAsync(form));if(F(row,"attachment_id")!="")ActionButton(form,"Преземи прикачена датотека",()=>DownloadAttachmentAsync(row));
        // Read-only materials open in a view dialog with every input disabled and are never saved.
        if(readOnly){foreach(var input in form.Inputs.Values)input.IsEnabled=false;await ShowReadOnlyDialogAsync("Материјали за лекции",form);return;}
        // The material is always tied to the lesson it was opened from.
        if(await EditAsync("Материјали за лекции",form,values=>SaveMaterialAsync(row,lesson,values),"Зачувај",false,360)&&onSaved!=null)await onSaved();
    }
    /// <summary>
    /// Raises the _dialogs count while the print dialog is open. The finally block lowers it again
    /// even when printing throws.
    /// </summary>
    private async Task PrintNativeAsync(JObject document)
    {
        _dialogs++;
        try
        {
            await DesktopDocumentPrint.ShowAsync(document, XamlRoot, ActualTheme, _language);
        }
        finally
        {
            _dialogs--;
        }
    }
}
