/*
 * Opens an add-or-edit dialog for admission records (applications, contracts, annexes,
 * terminations and other kinds) and turns each save into a draft. AdmissionEditAsync clones the
 * row's fields and fills defaults, then builds a NativeForm from the catalog's field specs for
 * that kind. It hands the shared state to an AdmissionEditor, which supplies layout columns, group
 * age ranges, schedule slots, template application, saving and reload. For applications it wires
 * age and curriculum checks that run again whenever year, group, birth date or start date change.
 * Contracts get a template picker with a nested form for extra fields, and annexes get generated
 * terms text from AnnexTerms.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Markup;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page, IComponentConnector {
	async Task AdmissionEditAsync(JObject row, string kind, JObject? parent=null, JObject? fixedChild=null, Func<Task>? onSaved=null) {
		// The row's fields are deep-cloned, so edits never touch the listed row. Each default is
		// set only when the key is absent. The language follows the UI language: Angliski gives
		// en, Albanski gives sq, Romanski gives ro, and anything else gives mk.
		var values=(JObject)(row?["fields"]?.DeepClone()??new JObject());values["language"]??=_language switch{LanguageX.Angliski=>"en",LanguageX.Albanski=>"sq",LanguageX.Romanski=>"ro",_=>"mk"};values["frequency"]??="monthly";values["annex_type"]??="extension";values["initiator"]??="parent";
		// For a fixed child, a dossier contact with a name and phone must be chosen first.
		// Cancelling that choice returns without opening the form.
		if(fixedChild!=null){values["child_id"]=fixedChild["id"]!.ToString();foreach(var field in new[]{"first_name","last_name","birth_date"})values[field]=F(fixedChild,field);var contact=await ChooseAdmissionContactAsync(values.Value<string>("child_id")!);if(contact==null)return;values["guardian_id"]=contact["id"]!.ToString();values["guardian_name"]=F(contact,"full_name");values["phone"]=F(contact,"phone");values["email"]=F(contact,"email");}
		// Period choices are the listing's choices plus every active period, each tagged with
		// module "period", so the form can offer both in the same choice lists.
		var form=new NativeForm(_language,_service.SelectionScope);var choices=Items(_listing,"choices");var periodChoices=new JArray(choices.Select(c=>c.DeepClone()));foreach(var p in Items(_listing,"periods").OfType<JObject>().Where(p=>B(p,"active"))){var item=(JObject)p.DeepClone();item["module"]="period";periodChoices.Add(item);}
		// Each spec is a JArray whose first element is the field name. The kind-specific fields
		// come first and the common fields are appended after them.
		var fields=NativeForm.Catalog["fields"]![kind]!.OfType<JArray>().Concat(NativeForm.Catalog["common"]!.OfType<JArray>());
		// Only an existing application whose program_id parses to a positive number counts as
		// having a legacy subject. New rows and zero or unparsable ids do not.
		AdmissionSchedulePicker? schedule=null;bool hasLegacySubject=kind=="application"&&row!=null&&long.TryParse(values.Value<string>("program_id"),out var legacyProgramId)&&legacyProgramId>0;
		// Applications skip the guardian, address and original fields, and skip program_id unless
		// it is a legacy subject. A fixed child also hides the identity and contact fields already
		// filled from the dossier. The schedule gets its own picker instead of a generic input,
		// and name fields are split into parts by PersonNameFields.
		foreach(var spec in fields){var field=spec[0]?.ToString();if(kind=="application"&&(field is "guardian_id" or "address" or "application_original"||field=="program_id"&&!hasLegacySubject||fixedChild!=null&&field is "child_id" or "first_name" or "birth_date" or "last_name" or "guardian_name" or "phone" or "email"))continue;if(kind=="application"&&field=="schedule"){schedule=new AdmissionSchedulePicker(values.Value<string>("schedule")??"",T);form.Children.Add(schedule);continue;}form.Specs(new[]{spec},values,periodChoices);if(field is "guardian_name" or "representative"){var nameBox=form.Inputs[field]as TextBox;if(nameBox!=null)PersonNameFields.Split(form,nameBox,T,field=="guardian_name");}}
		var guardianId=values.Value<string>("guardian_id")??"";var guardianChildId=values.Value<string>("child_id")??"";
		// The editor's state object holds the layout, schedule and template helpers the form shares.
		var editor=new AdmissionEditor{page=this,values=values,form=form,guardianId=guardianId,guardianChildId=guardianChildId,choices=choices,schedule=schedule,hasLegacySubject=hasLegacySubject,kind=kind,fixedChild=fixedChild,row=row,parent=parent};
		if(kind=="application"){
			// The container that Columns returns is kept as an anchor, so the curriculum line can
			// be inserted directly after the year and group row.
			var legacyData=hasLegacySubject?editor.Columns(form.Inputs["year"],form.Inputs["group_id"],form.Inputs["program_id"]):editor.Columns(form.Inputs["year"],form.Inputs["group_id"]);
			if(hasLegacySubject)((ComboBox)form.Inputs["program_id"]).Header=T("Предмет");
			editor.Columns(form.Inputs["start_date"],form.Inputs["end_date"]);
			// The curriculum line is added to the form only without a legacy subject. It stays
			// collapsed until RefreshCurriculumAsync fills it.
			var curriculum=Text("",14);curriculum.Visibility=Visibility.Collapsed;if(!hasLegacySubject)form.Children.Insert(form.Children.IndexOf(legacyData)+1,curriculum);
			if(schedule!=null)editor.Columns(form.Inputs["service"],schedule);editor.Columns(form.Inputs["language"],form.Inputs["notes"]);
			var birthDate=form.Inputs.GetValueOrDefault("birth_date")as CalendarDatePicker;
			var fixedBirth=AlmanacValues.PickerDate(values.Value<string>("birth_date"));
			var ageStatus=Text("",14);ageStatus.Visibility=Visibility.Collapsed;
			// The age-exception input stays hidden. RefreshAgeAndGroupAsync changes only its
			// enabled state.
			var exceptionReason=form.Inputs["age_exception"];exceptionReason.Visibility=Visibility.Collapsed;
			if(fixedChild!=null){
				var identity=new StackPanel{Spacing=4};identity.Children.Add(Text(NativeChildIdentity.Name(fixedChild),18));
				var fixedBirthText=fixedBirth is{} d?AlmanacValues.DisplayDate(DateOnly.FromDateTime(d.Date),_language):"";
				// The age label is the formatted birth date followed by " · " and the localized
				// age. When there is no date, it is the age alone. For example, a child aged 4 in
				// English reads "4 years old", with a singular form for 1.
				if(AlmanacValues.AgeYears(fixedBirth,AlmanacValues.TodayDateTime)is{} years)fixedBirthText=fixedBirthText.Length==0?$"{(_language==LanguageX.Angliski?(years==1?"1 year old":$"{years} years old"):_language==LanguageX.Albanski?$"{years} vjeç":_language==LanguageX.Romanski?(years==1?"1 an":$"{years} ani"):(years==1?"1 година":$"{years} години"))}":fixedBirthText+" · "+(_language==LanguageX.Angliski?(years==1?"1 year old":$"{years} years old"):_language==LanguageX.Albanski?$"{years} vjeç":_language==LanguageX.Romanski?(years==1?"1 an":$"{years} ani"):(years==1?"1 година":$"{years} години"));
				var fixedAge=new FlowPanel{Spacing=10};if(fixedBirthText.Length>0)fixedAge.Children.Add(Text(fixedBirthText,14));fixedAge.Children.Add(ageStatus);
				identity.Children.Add(fixedAge);form.Children.Insert(0,identity);
			}else{
				// Without a fixed child, the age label sits right below the birth date picker. A
				// search box and its results panel are pinned at positions 0 and 1 of the form.
				if(birthDate!=null)form.Children.Insert(form.Children.IndexOf(birthDate)+1,ageStatus);
				var search=new TextBox{Header=T("Пребарај постојно дете (најмалку 3 знаци)"),MaxLength=100};form.Children.Insert(0,search);var results=new StackPanel{Spacing=6};form.Children.Insert(1,results);ActionButton(form,"Пребарај",new PortalSearch{Search=search,Results=results,Draft=new GuardianDraft{Scope=editor}}.Run);
			}
			// The group age ranges are loaded once, before the handlers are attached, and are then
			// looked up by group id on every refresh.
			var groupAges=await editor.GroupAgeRangesAsync();var startDate=(CalendarDatePicker)form.Inputs["start_date"];
			var year=(ComboBox)form.Inputs["year"];var groupBox=(ComboBox)form.Inputs["group_id"];
			// The schedule picker gets its slots through the editor, so the slots reflect whatever
			// the form currently holds.
			schedule?.Connect(form,XamlRoot,ActualTheme,editor.ScheduleSlotsAsync);
			var warningBrush=new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.DarkOrange);var matchBrush=new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.LimeGreen);
			// This flag is shared by all change handlers. While one refresh is awaiting, any
			// further triggered refresh returns at once instead of overlapping it.
			var refreshing=false;
			year.SelectionChanged+=async(_,_)=>await RefreshDataAsync();
			groupBox.SelectionChanged+=async(_,_)=>await RefreshDataAsync();
			if(birthDate!=null)birthDate.DateChanged+=async(_,_)=>await RefreshDataAsync();
			startDate.DateChanged+=async(_,_)=>await RefreshDataAsync();
			// A new application starts today. Setting the date also raises DateChanged, which
			// starts its own refresh.
			if(row==null){startDate.Date=AlmanacValues.TodayForPicker;_=RefreshAgeAndGroupAsync();}
			_=RefreshDataAsync();
			async Task RefreshDataAsync(){if(refreshing)return;refreshing=true;try{await RefreshCurriculumAsync();await RefreshAgeAndGroupAsync();}finally{refreshing=false;}}
			async Task RefreshCurriculumAsync(){
				if(!hasLegacySubject){
					// The group is matched by id against the current form value. SingleOrDefault
					// throws if the listing holds two groups with the same id.
					var group=Items(_listing,"groups").OfType<JObject>().SingleOrDefault(row=>F(row,"id")==form.Value("group_id"));
					if(group==null||B(group,"archived")){curriculum.Visibility=Visibility.Collapsed;return;}
					// The group's programs come from the listing's choices.
					// An empty or missing curriculum list shows the note that active current
					// subjects are inherited.
					curriculum.Text=choices.OfType<JObject>().Where(c=>c.Value<string>("module")=="ec_programs"&&c["groupId"]?.ToString()==F(group,"id")).Select(c=>c.Value<string>("name")).ToList() is{Count:>0} list?T("Програма:")+" "+string.Join(" · ",list):T("Програмата ги наследува активните тековни предмети");
					curriculum.Visibility=Visibility.Visible;
					return;
				}
				// A legacy subject has no curriculum line in the form; its programs are the subject choices.
				curriculum.Visibility=Visibility.Collapsed;
			}
			async Task RefreshAgeAndGroupAsync(){
				try{
					// The selected item's Tag is preferred. Before the combo box has a selection,
					// the saved group_id is used.
					var groupId=groupBox.SelectedItem is ComboBoxItem selected?selected.Tag?.ToString():values.Value<string>("group_id");
					(int MinimumMonths,int MaximumMonths) ages=default;var groupSelected=groupId!=null&&groupAges.TryGetValue(groupId,out ages);
					// The picked birth date is written back to values, so the next line and any
					// later read see the same date.
					if(birthDate?.Date is{} picked)values["birth_date"]=AlmanacValues.WireDate(picked);
					var birth=AlmanacValues.PickerDate(values.Value<string>("birth_date"));
					// No approved age exception is read and the close-age tolerance is 0, so an age fits only inside the group's range.
					JObject? exception=null;const int toleranceMonths=0;
					var match=AlmanacValues.AgeMatch(birth,AlmanacValues.DateOnlyFromDate(startDate.Date),ages.MinimumMonths,ages.MaximumMonths,toleranceMonths);
					var years=AlmanacValues.AgeYears(birth,AlmanacValues.DateTimeFromDate(startDate.Date));
					var months=AlmanacValues.AgeMonths(birth,AlmanacValues.DateTimeFromDate(startDate.Date));
					var close=match==AgeMatchKind.Close;
					// Because exception is always null here, only a Fits result marks the age as
					// fitting the group. A Close result leaves exceptionReason enabled instead.
					var ageFits=match==AgeMatchKind.Fits||(match==AgeMatchKind.Close&&exception!=null);
					var ageText=years is not{}currentYears||months is not{}total?"":_language==LanguageX.Angliski?$"{currentYears} {(currentYears==1?"year":"years")}":_language==LanguageX.Albanski?$"{currentYears} {(currentYears==1?"vit":"vjet")}":_language==LanguageX.Romanski?$"{currentYears} {(currentYears==1?"an":"ani")}":$"{currentYears} {(currentYears==1?"година":"години")}";
					ageStatus.Text=ageText;ageStatus.Foreground=close&&exception!=null?warningBrush:matchBrush;ageStatus.Visibility=ageText.Length==0?Visibility.Collapsed:Visibility.Visible;
					exceptionReason.IsEnabled=close&&exception==null;
					// Green marks an age that fits the selected group, and orange marks a selected
					// group that does not fit. With no group selected and no fit, the colours are
					// left unchanged.
					if(ageFits&&groupBox!=null){groupBox.Background=matchBrush;groupBox.Foreground=new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.Black);}
					else if(groupSelected){groupBox.Background=warningBrush;groupBox.Foreground=new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.Black);}
					(int Minimum,int Maximum)? programLimitAges=form.Inputs.GetValueOrDefault("program_id") is ComboBox{SelectedItem:ComboBoxItem{Tag:JArray ageRow}}&&int.TryParse((ageRow[2]?.ToString()??"0").Replace(".","",StringComparison.Ordinal).Replace(",",".",StringComparison.Ordinal),System.Globalization.NumberStyles.Float,System.Globalization.CultureInfo.InvariantCulture,out var programMinimum)
						&&programMinimum!=0&&int.TryParse((ageRow[3]?.ToString()??"0").Replace(".","",StringComparison.Ordinal).Replace(",",".",StringComparison.Ordinal),System.Globalization.NumberStyles.Float,System.Globalization.CultureInfo.InvariantCulture,out var programMaximum)
						&&programMaximum!=0?(programMinimum,programMaximum):null;
					AgeMatchKind? programAge=programLimitAges==null?null:AlmanacValues.AgeMatch(birth,AlmanacValues.DateOnlyFromDate(startDate.Date),programLimitAges.Value.Minimum,programLimitAges.Value.Maximum,toleranceMonths);
					// For the program check, Close counts as fitting, unlike the group check
					// above.
					var programFits=programAge is AgeMatchKind.Fits or AgeMatchKind.Close;
					if(programLimitAges!=null&&form.Inputs["program_id"] is Control programControl){programControl.Background=programFits?matchBrush:warningBrush;programControl.Foreground=new Microsoft.UI.Xaml.Media.SolidColorBrush(Microsoft.UI.Colors.Black);}
				}catch(Exception exception){form.Children.Add(new InfoBar{Severity=InfoBarSeverity.Error,IsOpen=true,Message=$"{T("Проверката за возраст од договорниот акт не заврши успешно")}: {exception.Message}"});}
			}
		}
		// A new termination must name an active enrollment, listed as its name and year joined by
		// " · ".
		if(kind=="termination"&&row==null)
			form.Choice("enrollmentId","Запишување",choices.OfType<JObject>().Where(c=>c.Value<string>("module")=="ec_enrollments"&&c.Value<string>("status")=="active").Select(c=>(c["id"]!.ToString(),c.Value<string>("name")+" · "+c.Value<string>("year"))),"",true);
		NativeForm? custom=null;
		// A stored template_snapshot that fails to parse is treated as absent. It is added to the
		// choices only when no listed template carries contract_fields. The nested custom form
		// holds the template's extra fields. The template is applied on every selection change,
		// and once up front when a template is already selected.
		if(kind=="contract"){var templates=Items(_listing,"templates").OfType<JObject>().ToList();JObject? snapshot=null;try{snapshot=JObject.Parse(values.Value<string>("template_snapshot")??"null");}catch{}if(snapshot!=null&&!templates.Any(t=>t["contract_fields"]!=null))templates.Add(snapshot);var template=form.Choice("template_id","Шаблон на договор",templates.Select(t=>(t["id"]!.ToString(),t.Value<string>("name")+" · v"+t["revision"])),values.Value<string>("template_id")??"",true);custom=new NativeForm(_language,null);editor.custom=custom;form.Children.Add(custom);template.SelectionChanged+=async(_,_)=>await editor.ApplyTemplateAsync();if(form.Value("template_id")!="")await editor.ApplyTemplateAsync();
		}
		// Typing in the terms box clears its Tag. The terms stay read-only unless the annex type's
		// Tag is "custom".
		if(kind=="annex"){var edited=row!=null;bool generating=false;var terms=(TextBox)form.Inputs["terms"];terms.TextChanged+=(_,_)=>{if(!generating)terms.Tag=null;};((ComboBox)form.Inputs["annex_type"]).SelectionChanged+=(_,_)=>terms.IsReadOnly=((ComboBox)form.Inputs["annex_type"]).SelectedItem is ComboBoxItem{Tag:"custom"}?false:true;
			foreach(var fieldName in new[]{"effective_date","end_date","package","amount","schedule","pause_until","language"}){
				var input=form.Inputs.GetValueOrDefault(fieldName);
				// Terms are regenerated from the form only for a new annex. An edited annex keeps
				// its stored text while fields change.
				if(input is TextBox text)text.TextChanged+=(_,_)=>{if(!edited&&!generating)terms.Text=AnnexTerms(form);};
				else if(input is CalendarDatePicker date)date.DateChanged+=(_,_)=>{if(!edited&&!generating)terms.Text=AnnexTerms(form);};
				else if(input is ComboBox combo)combo.SelectionChanged+=(_,_)=>{if(!edited&&!generating)terms.Text=AnnexTerms(form);};
			}
			terms.IsReadOnly=((ComboBox)form.Inputs["annex_type"]).SelectedItem is ComboBoxItem{Tag:"custom"}?false:true;
		}
		// The save callback reshapes data per kind before handing it to the editor. The dialog's
		// truthy result triggers the reload below.
		if(await EditAsync(AdmissionTitle(kind),form,async data=>{
			if(kind=="contract"){
				// A contract without a template is refused before saving, because its text cannot
				// be generated.
				if(form.Value("template_id")==""){throw new InvalidOperationException("Контракт без шаблон не може да се генерира како текст.");}
				// The nested form's values are merged only when it contains a Grid tagged with an
				// Ellipse. A FormatException from reading them becomes a message asking the user
				// to check the extra fields.
				if(custom is not null&&custom.Children.OfType<Microsoft.UI.Xaml.Controls.Grid>().Any(element=>element.Tag is Microsoft.UI.Xaml.Shapes.Ellipse)){try{data.Merge(custom.Values());}catch(FormatException){throw new InvalidOperationException("Проверете ги додатните полиња на договорот.");}}
				await editor.SaveAsync(data);
			}
			else if(kind=="annex") {
				// Blank terms, or terms still equal to both the stored text and the current
				// generated text, are replaced with freshly generated text. Any manual wording is
				// kept.
				var text=form.Value("terms");if(string.IsNullOrWhiteSpace(text)||values.Value<string>("terms")==text&&text==AnnexTerms(form))text=AnnexTerms(form);data["terms"]=text;
				data["scheduled_adaptation_date"]??=AlmanacValues.WireDate((DateOnly.TryParse(data.Value<string>("effective_date"),out var annexStart)?annexStart:AlmanacValues.Today).AddMonths(12) is var adaptationDate&&adaptationDate<AlmanacValues.Today?adaptationDate:AlmanacValues.Today);
				await editor.SaveAsync(data);
			}else{
				// The form's notes field is saved under the comment key.
				if(data.ContainsKey("notes")){data["comment"]=data["notes"];data.Remove("notes");}
				// Service type becomes a list. mk or no language gives only the national program,
				// and any other language adds the bilingual program.
				if(data.ContainsKey("service_type"))data["service_type"]=new JArray(data.Value<string>("language")==null?new[]{"Национална програма"}:(data.Value<string>("language")=="mk"?new[]{"Национална програма"}:new[]{"Национална програма","Билингвална програма"}));
				await editor.SaveAsync(data);
			}
		} ,"Зачувај нацрт",fixedChild!=null,kind=="application"?620:360)) {
			// The caller's onSaved runs when given. Otherwise the editor reloads.
			await Run(onSaved??editor.Reload,true);
		}
	}
	/// <summary>
	/// Builds annex wording from the annex type and the form's language. Macedonian is matched
	/// first, then en, sq and ro. Any other language, or an unknown type, yields an empty string.
	/// For example, an extension in en with dates A and B reads "From A, the contract is extended
	/// until B…".
	/// </summary>
	static string AnnexTerms(NativeForm form) {
		var effective=form.Value("effective_date");var end=form.Value("end_date");var package=form.Value("package");var amount=form.Value("amount");var schedule=form.Value("schedule");var pause=form.Value("pause_until");
		return form.Value("annex_type") switch{
			"extension" when form.Value("language")=="mk"=>$"Од {effective} договорот се продолжува до {end}. Останатите договорни услови остануваат во сила.",
			"extension"=> form.Value("language")=="en"? $"From {effective}, the contract is extended until {end}. The other contract terms remain in force.": form.Value("language")=="sq"? $"Nga {effective}, kontrata zgjatet deri më {end}. Kushtet e tjera të kontratës mbeten në fuqi.": form.Value("language")=="ro"? $"De la {effective}, contractul se prelungește până la {end}. Celelalte condiții rămân în vigoare.": "",
			"subscription" when form.Value("language")=="mk"=>$"Од {effective} пакетот/претплатата е {package}, со надоместок {amount} МКД според постојниот начин на пресметка.",
			"subscription"=> form.Value("language")=="en"? $"From {effective}, the package/subscription is {package}, with a fee of {amount} MKD under the existing fee basis.": form.Value("language")=="sq"? $"Nga {effective}, paketa/abonimi është {package}, me tarifë {amount} MKD sipas bazës ekzistuese.": form.Value("language")=="ro"? $"De la {effective}, pachetul/abonamentul este {package}, cu tarifă {amount} MKD conform bazei existente.": "",
			"schedule" when form.Value("language")=="mk"=>$"Од {effective} се применува распоредот: {schedule}. Останатите договорни услови остануваат во сила.",
			"schedule"=> form.Value("language")=="en"? $"From {effective}, the schedule is: {schedule}. The other contract terms remain in force.": form.Value("language")=="sq"? $"Nga {effective}, zbatohet orari: {schedule}. Kushtet e tjera mbeten në fuqi.": form.Value("language")=="ro"? $"De la {effective}, se aplică programul: {schedule}. Celelalte condiții rămân în vigoare.": "",
			"pause" when form.Value("language")=="mk"=>$"Престојот мирува од {effective} до {pause}, вклучително. За овој период не се резервираат термини. Финансиските услови за мирувањето се уредуваат со овој анекс.",
			"pause"=> form.Value("language")=="en"? $"The stay is paused from {effective} through {pause}, inclusive. No sessions are booked for this period. The financial terms of the pause are set out in this annex.": form.Value("language")=="sq"? $"Qëndrimi pezullohet nga {effective} deri më {pause}, përfshirë. Nuk rezervohen seanca për këtë periudhë. Kushtet financiare përcaktohen në këtë aneks.": form.Value("language")=="ro"? $"Șederea se suspendă de la {effective} până la {pause}, inclusiv. Nu se rezervă sesiuni în acest interval. Condițiile financiare sunt stabilite prin acest act.": "",
			_=>""};
	}
}
