/*
 * Wraps one school's connection to the kindergarten and education-center service. Every request is
 * stamped with an institution id that is checked against the values captured at construction.
 * Portal reads and saves run one at a time behind a gate. An epoch counter decides whether a
 * cached daily portal snapshot may still be stored or used, and a save first refetches that
 * snapshot and attaches its scope hash. Contract profiles and period lists are cached for 30
 * seconds each. Static catalogs loaded from JSON supply module definitions and the
 * Macedonian-keyed English and Romanian label lookups.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using TranslateX;

#nullable enable
namespace Almanac;
public sealed partial class KindergartenService
{
 readonly root.User _user; readonly User_Connection _school;
 private readonly string _companyGuid, _username;
 /// <summary>
 /// Each gate admits one caller at a time and serializes, in order, profile refreshes, kindergarten
 /// year-list refreshes, and portal reads and saves.
 /// </summary>
 readonly SemaphoreSlim _profileGate, _periodGate, _dailyGate;
 readonly object _dailyStateGate;
 /// <summary>
 /// _dailyEpoch rises on every invalidation, and a daily snapshot may be stored only under the
 /// epoch it was fetched with. _periodRows holds either admission periods or kindergarten years,
 /// and both it and _contractProfile expire 30 seconds after their Stopwatch timestamp.
 /// </summary>
 long _dailyEpoch; JArray? _periodRows; long _periodReadAt; JObject? _contractProfile, _dailyPortal; long _profileReadAt;
 public KindergartenService(root.User user, User_Connection school){_user=user;_school=school;_companyGuid=_school.Company_ID;_username=_user.Username;_profileGate=new SemaphoreSlim(1,1);_periodGate=new SemaphoreSlim(1,1);_dailyGate=new SemaphoreSlim(1,1);_dailyStateGate=new();}
 /// <summary>
 /// Throws AlmanacIdentityException if the user's current username differs, ignoring case, from the
 /// one captured at construction, or if the connection's current Company_ID no longer matches the
 /// captured one. Otherwise it returns the wire form of the captured id, so reading this property
 /// alone runs the identity check.
 /// </summary>
 private string CompanyGuid{get{ if(!string.Equals(_username,_user.Username,StringComparison.OrdinalIgnoreCase))throw new AlmanacIdentityException(false);InstitutionId.Read(_school.Company_ID); AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID,_companyGuid); return InstitutionId.Read(_companyGuid).WireValue;}}
 /// <summary>
 /// Takes the institution type from the cached profile first and falls back to the static type
 /// cache. Any type other than "education_center", including null or "school", maps to the
 /// "kindergarten" scope.
 /// </summary>
 internal IdentityScope SelectionScope => IdentityScope.For(CompanyGuid, (_contractProfile?.Value<string>("institutionType") ?? TypeOf(CompanyGuid)) == "education_center" ? "education_center" : "kindergarten");
/// <summary>
/// The process-wide type cache is keyed by the GUID in "D" form when it parses, so differently
/// formatted or cased spellings of one GUID share an entry. Non-GUID strings are stored as given,
/// and every access locks the dictionary itself.
/// </summary>
static readonly Dictionary<string,string> Types=new(StringComparer.OrdinalIgnoreCase); static string TypeKey(string guid)=>Guid.TryParse(guid,out var g)?g.ToString("D"):guid; private static string? TypeOf(string guid){lock(Types)return Types.GetValueOrDefault(TypeKey(guid));} public static bool IsKindergarten(string guid)=>guid!=null&&TypeOf(guid)=="kindergarten"; public static bool IsEducationCenter(string guid)=>guid!=null&&TypeOf(guid)=="education_center"; public static JArray DefinitionsFor(string guid)=>IsEducationCenter(guid)?CenterDefinitions:Definitions;
/// <summary>
/// The caller's extra object is deep-cloned before the id and action are written. For portal_save,
/// whatever expectedPortalScope the request ended up with is copied back into the caller's object
/// in the finally block, so it is copied even when the call throws.
/// </summary>
public async Task<JObject> PortalAsync(string action,JObject? extra=null){var data=(extra?.DeepClone() as JObject)??new JObject();AlmanacIdentityContract.ValidateInstitutionHint(data,CompanyGuid);data["companyGuid"]=CompanyGuid;data["action"]=action;try{return await ExecuteAsync(data);}finally{if(action=="portal_save"&&extra!=null&&data["expectedPortalScope"]is JToken scope)extra["expectedPortalScope"]=scope.DeepClone();}}
internal Task<ClientAuditAction> BeginAuditAsync(string module,string kind)=>ClientAuditAction.BeginAsync(_user,CompanyGuid,_school.Role,module,kind);
/// <summary>
/// Reads CompanyGuid only to run its identity check, then requires the administration role and
/// export permission for the module.
/// </summary>
internal void RequireExport(string module){_=CompanyGuid;DesktopAccessPolicy.Require(_school.Role,"administration");SensitiveDataAccess.RequireModule(_school.Role,module,SensitiveDataAccess.Operation.Export);}
/// <summary>
/// Each page is fetched through SendAsync with the page number. An empty parentKey sends null
/// fields instead of a parentKey object.
/// </summary>
internal async Task<List<JObject>> ReadAllAsync(string module,string year="",string state="",string parentKey="") => await AlmanacListing.ReadAllAsync(page=>SendAsync("read",module,parentKey.Length==0?null:new JObject{["parentKey"]=parentKey},page:page,year:year,state:state));
/// <summary>
/// Whenever a response carries institutionType, the type cache entry for the current Company_ID is
/// updated, and a null value is stored as "school".
/// </summary>
public async Task<JObject> SendAsync(string action,string? module=null,object? fields=null,long id=0,int revision=0,string year="",int page=0,string decision="",string reason="",string? institutionType=null,string state="",string signedOriginal=""){var result=await ExecuteAsync(JObject.FromObject(new{companyGuid=CompanyGuid,action,module,fields,id,revision,year,page,decision,reason,institutionType,state,signedOriginal}));if(result["institutionType"]!=null&&_school.Company_ID is {} guid)lock(Types)Types[TypeKey(guid)]=result.Value<string>("institutionType")??"school";return result;}
 /// <summary>
 /// Only portal and portal_save go through the daily gate and epoch checks; every other action goes
 /// straight to ExecuteCoreAsync.
 /// </summary>
 private async Task<JObject> ExecuteAsync(JObject data)
 {
  var action = data.Value<string>("action");
  if (action is not ("portal" or "portal_save")) return await ExecuteCoreAsync(data);
  // A portal read takes a new epoch before it waits, which discards any cached snapshot. A save
  // keeps the current epoch.
  var epoch = action == "portal" ? InvalidateDailyScope() : Volatile.Read(ref _dailyEpoch);
  await _dailyGate.WaitAsync();
  try
  {
   // Only the newest portal read survives. If read A takes epoch 5 and read B then takes 6, A sees
   // 6 after entering the gate and throws. A's catch calls InvalidateDailyScope(5), which does
   // nothing because the epoch is already 6.
   if (action == "portal" && epoch != Volatile.Read(ref _dailyEpoch)) throw new KindergartenScopeException();
   return await ExecuteCoreAsync(data, epoch);
  }
  catch { if (action == "portal") InvalidateDailyScope(epoch); throw; }
  finally { _dailyGate.Release(); }
 }
 /// <summary>
 /// Clears the cached snapshot and returns the incremented epoch, which becomes the only epoch
 /// StoreDailyScope will accept.
 /// </summary>
 internal long InvalidateDailyScope()
 {
  lock (_dailyStateGate) { _dailyPortal = null; return ++_dailyEpoch; }
 }
 /// <summary>
 /// Does nothing once another invalidation has moved the epoch on, so a failed old read cannot
 /// discard a newer read's state.
 /// </summary>
 private void InvalidateDailyScope(long expected)
 {
  lock (_dailyStateGate) { if (expected == _dailyEpoch) { _dailyPortal = null; _dailyEpoch++; } }
 }
 private void StoreDailyScope(JObject scope, long? epoch)
 {
  lock (_dailyStateGate)
  {
   // A null epoch never equals the counter, so storing without an epoch always throws.
   if (epoch != _dailyEpoch) throw new KindergartenScopeException();
   _dailyPortal = (JObject)scope.DeepClone();
  }
 }
 /// <summary>
 /// Checks the save against the cached snapshot, then refetches the portal for the save's date
 /// under a new epoch, rechecks the role and target, and stores the minimized result. The scope
 /// hash of that fresh result is written into the request.
 /// </summary>
 private async Task PrepareDailySaveAsync(JObject data)
 {
  KindergartenDailyScope.ValidateInput(data);
  JObject portal;
  // The snapshot is read under the state lock so a concurrent invalidation cannot swap it
  // mid-read.
  lock (_dailyStateGate) portal = _dailyPortal!;
  KindergartenDailyScope.RequireTarget(portal, data);
  DesktopAccessPolicy.RequireDailyResult(_school.Role, portal);
  var epoch = InvalidateDailyScope();
  JObject current;
  try
  {
   // Calls AlmanacApiClient directly rather than ExecuteAsync, so this refetch skips the gate and
   // the epoch check in ExecuteAsync.
   current = await AlmanacApiClient.SendAsync(_user, "almanac.kindergarten", new JObject { ["companyGuid"] = CompanyGuid, ["action"] = "portal", ["date"] = data["date"]!.DeepClone() });
   DesktopAccessPolicy.RequireDailyResult(_school.Role, current);
   current = KindergartenDailyScope.Minimize(current); KindergartenDailyScope.RequireTarget(current, data); StoreDailyScope(current, epoch);
  }
  catch { InvalidateDailyScope(epoch); throw new KindergartenScopeException(); }
  // A save counts as a retry when WriteRecovery's pending id for this scope equals the request's
  // requestId. Only non-retries must match the current revision.
  var recovery = WriteRecovery.Scope(_user.Username, "almanac.kindergarten", data);
  if (WriteRecovery.PendingId(recovery) != data.Value<string>("requestId")) KindergartenDailyScope.RequireRevision(current, data);
  var scope = current.Value<string>("portalScope");
  // The scope must be version 1 and exactly 64 hex digits, and this check applies to retries too.
  if (current.Value<int?>("portalScopeVersion") != 1 || scope == null || scope.Length != 64 || !scope.All(Uri.IsHexDigit)) throw new KindergartenScopeException();
  // A first attempt gets the fresh scope as the first property. A retry keeps any
  // expectedPortalScope it already had, moved to first position.
  if (WriteRecovery.PendingId(recovery) != data.Value<string>("requestId")) { data.Remove("expectedPortalScope"); data.AddFirst(new JProperty("expectedPortalScope", scope)); }
  else if (data["expectedPortalScope"] is { } expected) { data.Remove("expectedPortalScope"); data.AddFirst(new JProperty("expectedPortalScope", expected)); }
 }
 /// <summary>
 /// Returns early when fields has no non-empty string year. It also returns when the profile lists
 /// the module as periodIndependent or without a "year" field. A module absent from the profile is
 /// still validated.
 /// </summary>
 private async Task ValidatePeriodAsync(JObject profile, JObject data)
 {
  if (data["fields"] is not JObject fields || fields["year"]?.Type != JTokenType.String || (fields.Value<string>("year")?.Length ?? 0) == 0) return;
  var module = data.Value<string>("module");
  if (profile["modules"] is JArray modules && modules.OfType<JObject>().FirstOrDefault(m => m.Value<string>("key") == module) is { } match && (match.Value<bool?>("periodIndependent") == true || !((match["fields"] as JArray)?.OfType<JObject>().Any(f => f.Value<string>("key") == "year") ?? false))) return;
  var scope = AlmanacIdentityContract.KindergartenScope(CompanyGuid, profile);
  if (scope.Kind == InstitutionKind.EducationCenter)
  {
   // Education centers resolve the year against the profile's own periods. Without them, the
   // admission_page periods are used, cached for 30 seconds, with kind defaulting to
   // "application", and a response lacking periods raises AlmanacIdentityException.
   var centerPeriods = profile["periods"] as JArray;
   if (centerPeriods == null)
   {
    if(_periodRows is null||Stopwatch.GetElapsedTime(_periodReadAt)>=TimeSpan.FromSeconds(30)){var page=await AlmanacApiClient.SendAsync(_user,"almanac.kindergarten",new{companyGuid=CompanyGuid,action="admission_page",kind=data.Value<string>("kind")??"application",page=0});_periodRows=(JArray)((page["periods"] as JArray)??throw new AlmanacIdentityException(false)).DeepClone();_periodReadAt=Stopwatch.GetTimestamp();}
    centerPeriods = _periodRows;
   }
   PeriodReference.Resolve(scope, fields.Value<string>("year"), centerPeriods.OfType<JObject>());
   return;
  }
  // Kindergartens require yearLifecycleVersion in the profile before the year list is consulted.
  AlmanacContract.RequireVersion(profile, "yearLifecycleVersion");
  await _periodGate.WaitAsync();
  try
  {
   // The cache is cleared before the fetch, so a failed fetch leaves no stale year list.
   if(_periodRows is null||Stopwatch.GetElapsedTime(_periodReadAt)>=TimeSpan.FromSeconds(30)){_periodRows=null;var current=await AlmanacApiClient.SendAsync(_user,"almanac.kindergarten",new{companyGuid=CompanyGuid,action="years"});_periodRows=(JArray?)current["items"]!.DeepClone();_periodReadAt=Stopwatch.GetTimestamp();}
   PeriodReference.Resolve(scope, fields.Value<string>("year"), _periodRows!.OfType<JObject>());
  }
  finally { _periodGate.Release(); }
 }
 /// <summary>
 /// Returns the cached profile while it is younger than 30 seconds unless fresh is true. The
 /// returned object is the cached instance, not a copy.
 /// </summary>
 private async Task<JObject> ContractProfileAsync(bool fresh, bool reconcileRead = false)
 {
  await _profileGate.WaitAsync();
  try
  {
   if (!fresh && _contractProfile is not null && Stopwatch.GetElapsedTime(_profileReadAt) < TimeSpan.FromSeconds(30)) return _contractProfile;
   var previousType = _contractProfile?.Value<string>("institutionType");
   // The profile is cleared before the request, so a failed fetch or validation leaves nothing
   // cached.
   _contractProfile = null;
   var current = await AlmanacApiClient.SendAsync(_user, "almanac.kindergarten", new { companyGuid = CompanyGuid, action = "profile" }, null, reconcileRead);
   KindergartenContract.ValidateProfile(current);
   // A change of institution type drops the period cache, because it may hold the other type's
   // period list.
   if (previousType != current.Value<string>("institutionType")) _periodRows = null;
   _contractProfile = (JObject)current.DeepClone();
   _profileReadAt = Stopwatch.GetTimestamp();
   return _contractProfile;
  }
  finally { _profileGate.Release(); }
 }
 /// <summary>
 /// The kindergarten catalog is loaded once, on first use, from Catalogs/kindergarten.json under
 /// the application base directory.
 /// </summary>
 public static JArray Definitions => Catalog.Value!;
 /// <summary>
 /// Loads the "modules" array of education-center.json once. Lazy&lt;T&gt; in its default mode
 /// caches a failure from the factory, so an unreadable file keeps failing later accesses.
 /// </summary>
 static readonly Lazy<JArray> CenterCatalog=new(()=>JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory,"Catalogs","education-center.json")))["modules"]!.ToObject<JArray>()!);
 public static JArray CenterDefinitions => CenterCatalog.Value!;
 static readonly Lazy<JArray> Catalog = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "kindergarten.json")))["modules"]!.ToObject<JArray>()!);
 /// <summary>
 /// Maps each "mk" label of modules, their fields and the fields' options to "en" across both
 /// catalogs. Kindergarten entries come first, so on a duplicate label the kindergarten text wins.
 /// </summary>
 static readonly Lazy<Dictionary<string,string>> English=new(()=>{var english=Definitions.OfType<JObject>().Concat(CenterDefinitions.OfType<JObject>()).SelectMany(m=>new[]{m}.Concat(m["fields"]!.OfType<JObject>()).Concat((m["fields"] as JArray)?.OfType<JObject>().SelectMany(f=>(f["options"] as JArray)?.OfType<JObject>()??Array.Empty<JObject>()) ?? Array.Empty<JObject>())).GroupBy(m=>m.Value<string>("mk")!).ToDictionary(g=>g.Key,g=>g.First().Value<string>("en")!);
 // The fixed entries are written with the indexer, so they replace any catalog translation of the
 // same text.
 foreach(var (key,value) in new Dictionary<string,string>
 {
 ["Зачувана содржина на лекцијата"]="Saved lesson content",["Прикачи датотека (до 512 KB)"]="Attach file (up to 512 KB)",["Преземи прикачена датотека"]="Download attached file",["За поголем материјал користете https врска."]="Use an https link for larger materials.",["Нема зачувана содржина."]="No saved content.",["Предмети на групата"]="Group subjects",["Активирај во нов период"]="Activate in a new period",["Активирај група во период"]="Activate group in period",["Активирај"]="Activate",["Група од каталог или претходен период"]="Group from catalog or previous period",["Преземи предмети од претходен период"]="Copy subjects from a previous period",["Без преземање"]="Do not copy subjects",["Изберете група."]="Select a group.",["Нема додадени предмети."]="No subjects added.",["Додај предмет од каталог"]="Add subject from catalog",["Прво дефинирајте група во Каталог на групи. Постоечка група може да се преземе без промена на историјата."]="Define a group in Group catalog first. An existing group can be reused while preserving its history.",
 ["Најави се со Google"]="Sign in with Google",
 ["Поврзи го постојниот профил со Google"]="Link an existing profile to Google",
["Периоди"]="Periods",["Нов период"]="New period",["Сите периоди"]="All periods",["Тековен"]="Current",["Постави како тековен"]="Set as current",["Датуми"]="Dates",["Датуми на периодот"]="Period dates",["Дополнете ги датумите"]="Complete the dates",["Архивиран"]="Archived",["Врати"]="Restore",["Нема периоди. Додај го првиот период."]="No periods. Add the first period.",["Почеток"]="Start",["Крај"]="End",["Назив"]="Name",["Филтер"]="Filter",["Нова група"]="New group",["нема записи"]="no records",["Креирај ја првата група"]="Create the first group",["Периодите бараат ажуриран Listener."]="Periods require an updated Listener.",["Одговорен наставник"]="Responsible teacher",["Пребарај наставник"]="Search teachers",["Додај наставник"]="Add teacher",["Зачувај и избери"]="Save and select",
["Освежи пред повторен обид."]="Refresh before retrying.",["Мој профил"]="My profile",["Одјави се"]="Sign out",["Дали сакаш да се одјавиш?"]="Do you want to sign out?",
["Јазик"]="Language",["Камера"]="Camera",["Сликај"]="Take photo",["Избери слика"]="Choose photo",["Сликата е преголема."]="The photo is too large.",["Камерата не е достапна."]="Camera unavailable.",["Регистрацијата на сите установи е бесплатна."]="Registration is free for every institution.",
["Образовен центар"]="Education center",["Преглед на образовниот центар"]="Education center overview",["Настава во избрани термини"]="Learning in selected sessions",["Евиденции за образовен центар"]="Education center records",["Период"]="Period",["Нова установа"]="New institution",["Креирај установа"]="Create institution",["Пребарај установи"]="Search institutions",["Термините се избираат за секое дете. Нема дневен престој."]="Sessions are selected for each child. There is no daily care.",["Типот е зачуван. Повторно отворете ја установата за новите модули."]="The type is saved. Reopen the institution for its modules.",
["Градинка"]="Kindergarten",["Тип на установа"]="Institution type",["Училиште"]="School",["Детска градинка"]="Kindergarten",["Воспитна година"]="Educational year",["Димензии според правилникот"]="Dimensions specified by the regulation",["Извези годишен документ"]="Export annual document",["Структуриран извод со сите полиња и исправки"]="Structured extract with all fields and corrections",["Целосен електронски извод за избраната година. Потпишаните хартиени оригинали се чуваат одделно."]="Complete electronic extract for the selected year. Signed paper originals are retained separately.",["Печатачот не го поддржува избраниот формат на хартија."]="The printer does not support the selected paper format.",["Печатената страница не може да ги смести податоците."]="The printed page cannot accommodate the data.",["Прикажи и архивирани записи"]="Include archived records",["Освежи"]="Refresh",["Нов запис"]="New record",["Извези CSV"]="Export CSV",["Печати евиденција"]="Print records",["Претходна"]="Previous",["Следна"]="Next",["Преглед / промена"]="View / edit",["Историја на исправки"]="Correction history",["Заклучи воспитна година"]="Lock educational year",["Завери запис"]="Finalize record",["Архивирај"]="Archive",["Број на решение за исправка"]="Correction decision number",["Причина за исправка"]="Correction reason",["Зачувај"]="Save",["Откажи"]="Cancel",["Затвори"]="Close",["Потврди"]="Confirm",["Број на решение"]="Decision number",["Причина"]="Reason",["Страница"]="Page",["записи"]="records",["Ревизија"]="Revision",["Статус"]="Status",["Печатач"]="Printer",["Печати"]="Print",["Нема записи."]="No records.",["Зачувано."]="Saved.",["Корисник"]="User",["Решение"]="Decision",["draft"]="Draft",["final"]="Finalized",["archived"]="Archived",["calculated"]="Calculated",["Преглед на градинката"]="Kindergarten overview",["Се вчитуваат податоците…"]="Loading data…",["Евиденција за градинка"]="Kindergarten records",["Евиденции за градинка"]="Kindergarten records",["Училиште или детска градинка"]="School or kindergarten",["Филтри"]="Filters",["Евиденција"]="Records",["Деца"]="Children",["Групи"]="Groups",["Прием и испис"]="Admissions / withdrawals",["Портфолија"]="Portfolios",["Типот се зачувува за установата. По промена повторно отворете ја категоријата Градинка."]="The type is saved for this institution. Reopen the Kindergarten category after changing it.",["Заверката ја заклучува целата воспитна година за понатамошни промени."]="Finalizing locks the whole educational year against changes.",["Заверените записи се исправаат само со број на решение и причина."]="Finalized records require a decision number and reason for correction.",
 })english[key]=value;return english;});
 /// <summary>
 /// Built only from the education-center catalog and only from entries that have "ro". The first
 /// occurrence of a duplicate "mk" label wins.
 /// </summary>
 static readonly Lazy<Dictionary<string,string>> CenterRomanian=new(()=>CenterDefinitions.OfType<JObject>().SelectMany(m=>new[]{m}.Concat(m["fields"]!.OfType<JObject>()).Concat((m["fields"] as JArray)?.OfType<JObject>().SelectMany(f=>(f["options"] as JArray)?.OfType<JObject>()??Array.Empty<JObject>()) ?? Array.Empty<JObject>())).Where(f=>f["ro"]!=null).GroupBy(f=>f.Value<string>("mk")!).ToDictionary(g=>g.Key,g=>g.First().Value<string>("ro")!));
 /// <summary>
 /// Consulted only when CenterRomanian has no entry, so these texts never override catalog
 /// translations.
 /// </summary>
 static readonly Dictionary<string,string> CenterRomanianExtra=new(){["Зачувана содржина на лекцијата"]="Conținutul salvat al lecției",["Прикачи датотека (до 512 KB)"]="Atașează fișier (până la 512 KB)",["Преземи прикачена датотека"]="Descarcă fișierul atașat",["За поголем материјал користете https врска."]="Pentru materiale mai mari folosește un link https.",["Нема зачувана содржина."]="Nu există conținut salvat.",["Предмети на групата"]="Materiile grupei",["Активирај во нов период"]="Activează într-o perioadă nouă",["Активирај група во период"]="Activează grupa în perioadă",["Активирај"]="Activează",["Група од каталог или претходен период"]="Grupă din catalog sau perioadă anterioară",["Преземи предмети од претходен период"]="Preia materiile dintr-o perioadă anterioară",["Без преземање"]="Fără preluare",["Изберете група."]="Selectează o grupă.",["Нема додадени предмети."]="Nu sunt adăugate materii.",["Додај предмет од каталог"]="Adaugă materie din catalog",["Прво дефинирајте група во Каталог на групи. Постоечка група може да се преземе без промена на историјата."]="Definește mai întâi grupa în catalog. O grupă existentă poate fi reutilizată păstrând istoricul.",
 ["Образовен центар"]="Centru educațional",
 ["Преглед на образовниот центар"]="Prezentarea centrului educațional",
 ["Евиденции за образовен центар"]="Evidențele centrului educațional",
 ["Настава во избрани термини"]="Învățare în ședințe selectate",
 ["Креирај установа"]="Creează instituție",
 ["Пребарај установи"]="Caută instituții",
 ["Нова установа"]="Instituție nouă",
 ["Термините се избираат за секое дете. Нема дневен престој."]="Ședințele sunt selectate pentru fiecare copil. Nu există îngrijire zilnică."};
 /// <summary>
 /// A non-empty NativeWorkflowLocalization result wins, then the language-specific maps, then
 /// TextTranslationData. For example, "Активирај" in English with no native entry yields
 /// "Activate". Romanian text missing from both Romanian maps falls through to TextTranslationData.
 /// </summary>
 public static string Translate(string text, LanguageX language)=>NativeWorkflowLocalization.Find(text,language) is {Length:>0} native?native:language==LanguageX.Romanski&&(CenterRomanian.Value.TryGetValue(text,out var romanian)||CenterRomanianExtra.TryGetValue(text,out romanian))?romanian:language==LanguageX.Angliski&&English.Value.TryGetValue(text,out var english)?english:TextTranslationData.Translate(text,language);
}
