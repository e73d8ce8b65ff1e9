/*
 * Checks the request and response JSON for the center-session get, status, history and save
 * actions, and rebuilds each response from its checked fields only. ValidateInput checks a request
 * before it is sent. Validate checks the request again, then the response through Header,
 * Snapshot, Report and Receipt, and returns a new JObject that holds only the kept keys. Each
 * check throws AlmanacValueException. Validate turns any failure into one AlmanacContractException
 * carrying the caller's uncertain flag.
 */
using System.Globalization;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static class CenterSessionContract {
  internal static readonly string[] Reads = ["center_session_get","center_session_status","center_session_history"];
  internal static bool Handles(JObject q)=>Reads.Contains(q.Value<string>("action"))||q.Value<string>("action")=="center_session_save";
  static void Check(bool ok){if(!ok)throw new AlmanacValueException(false);}
  /// <summary>
  /// Requires a JSON integer token, not a numeric string, and then an inclusive range check. The
  /// default minimum of 1 makes ids zero or above only where a caller passes 0.
  /// </summary>
  static long N(JObject o,string k,long min=1,long max=long.MaxValue){Check(o[k] is not null&&o[k]!.Type==JTokenType.Integer);long v=o.Value<long>(k);Check(v>=min&&v<=max);return v;}
  /// <summary>
  /// Rejects blank strings unless empty is set. Length is counted in UTF-16 chars.
  /// </summary>
  static string S(JObject o,string k,int max,bool empty=false){Check(o[k] is not null&&o[k]!.Type==JTokenType.String);string v=o.Value<string>(k)!;Check(v.Length<=max&&(empty||!string.IsNullOrWhiteSpace(v)));return v;}
  static bool B(JObject o,string k){Check(o[k] is not null&&o[k]!.Type==JTokenType.Boolean);return o.Value<bool>(k);}
  static string Date(JObject o,string k){string v=S(o,k,10);Check(DateOnly.TryParseExact(v,"yyyy-MM-dd",CultureInfo.InvariantCulture,DateTimeStyles.None,out _));return v;}
  /// <summary>
  /// Accepts only 64 uppercase hex chars, the shape Convert.ToHexString gives for a SHA-256 digest.
  /// </summary>
  static string Digest(JObject o,string k){string v=S(o,k,64);Check(v.Length==64&&v.All(c=>c is >='0' and <='9' or >='A' and <='F'));return v;}
  /// <summary>
  /// The round trip through ToString("D") accepts only the lowercase hyphenated form. An uppercase
  /// GUID parses but fails the comparison, and the all-zero GUID is refused.
  /// </summary>
  static string Uuid(JObject o){string v=S(o,"requestId",36);Check(Guid.TryParseExact(v,"D",out Guid g)&&g!=Guid.Empty&&v==g.ToString("D"));return v;}
  /// <summary>
  /// Builds a new object from deep clones of the listed keys only, so extra properties in the
  /// source are dropped.
  /// </summary>
  static JObject Keep(JObject o,params string[] keys)=>new(keys.Select(k=>new JProperty(k,o[k]?.DeepClone())));
  /// <summary>
  /// The fields object must have exactly the four keys. When final is set, all keys except
  /// internalNote must be non-blank. Drafts may leave any of them empty.
  /// </summary>
  static JObject Fields(JObject f,bool final){
    string[] keys=["covered","outcomes","nextSteps","internalNote"];
    Check(f.Properties().Count()==4&&f.Properties().All(p=>keys.Contains(p.Name)));
    foreach(string k in keys)S(f,k,12000,!final||k=="internalNote");
    return Keep(f,keys);
  }
  internal static void ValidateInput(JObject q){
    Check(Handles(q));
    InstitutionId.Read(S(q,"companyGuid",36));
    N(q,"expectedActorUserId",1,int.MaxValue);
    // The range check bounds the role by its enum values, and the next line narrows it to the four
    // allowed roles.
    long role=N(q,"expectedActorRole",(int)User_Role.Owner,(int)User_Role.Teacher);
    Check(role is (int)User_Role.Owner or (int)User_Role.Direktor or (int)User_Role.Manager or (int)User_Role.Teacher);
    N(q,"termId");
    Date(q,"date");
    // Holds the keys each action allows. Any request property outside this set fails the check at
    // the end.
    HashSet<string> keys=new(["companyGuid","action","expectedActorUserId","expectedActorRole","termId","date"]);
    string? action=q.Value<string>("action");
    if(action is "center_session_save" or "center_session_status"){keys.Add("requestId");Uuid(q);} 
    if(action=="center_session_history"){keys.Add("beforeId");N(q,"beforeId",0);}
    if(action=="center_session_save"){
      keys.UnionWith(["expectedCenterSessionReportVersion","expectedRevision","expectedScope","command","fields"]);
      // Only the Teacher role may save. The revision must be 0 or more and stay below int.MaxValue
      // so the receipt's +1 cannot overflow.
      Check(q.Value<int>("expectedActorRole")==(int)User_Role.Teacher);
      Check(N(q,"expectedCenterSessionReportVersion",1,long.MaxValue)==1);N(q,"expectedRevision",0,int.MaxValue-1);Digest(q,"expectedScope");
      string c=S(q,"command",16);Check(c is "draft" or "complete");Check(q["fields"] is JObject);Fields((JObject)q["fields"]!,c=="complete");
    }
    Check(q.Properties().All(p=>keys.Contains(p.Name)));
  }
  static JObject Header(JObject q,JObject r,string action){
    Check(AlmanacContract.Supports(r,"centerSessionReportVersion"));
    AlmanacIdentityContract.RequireSameInstitution(S(r,"companyGuid",36),q.Value<string>("companyGuid"));
    // The response must echo the request's actor, role, action, term and date. A reply meant for
    // another request or user is refused.
    Check(N(r,"actorUserId",1,int.MaxValue)==N(q,"expectedActorUserId",1,long.MaxValue)&&N(r,"actorRole",1)==N(q,"expectedActorRole",1)&&S(r,"action",40)==action&&N(r,"termId",1)==N(q,"termId",1,long.MaxValue)&&Date(r,"date")==q.Value<string>("date"));
    Date(r,"businessDate");
    // canWrite may be true only when the actor is a Teacher.
    Check(!B(r,"canWrite")||r.Value<int>("actorRole")==(int)User_Role.Teacher);
    return Keep(r,"centerSessionReportVersion","companyGuid","actorUserId","actorRole","action","termId","date","canWrite","businessDate");
  }
  static JObject Snapshot(JObject q,JObject s){
    Check(N(s,"termId",1)==N(q,"termId",1,long.MaxValue)&&Date(s,"date")==q.Value<string>("date"));N(s,"termRevision",1,int.MaxValue);
    string state=S(s,"termState",16);Check(state is "draft" or "final");state=S(s,"status",16);Check(state is "scheduled" or "completed");
    S(s,"title",2000,true);N(s,"programId");N(s,"staffId");foreach(string t in new[]{"startTime","endTime"})Check(TimeOnly.TryParseExact(S(s,t,5),"HH:mm",CultureInfo.InvariantCulture,DateTimeStyles.None,out _));
    // An ordinal compare works because both times are zero-padded HH:mm. For example, "08:30" is
    // before "09:00", and an equal start and end fails.
    Check(string.CompareOrdinal(s.Value<string>("startTime"),s.Value<string>("endTime"))<0);
    foreach(string c in new[]{"activeCount","presentCount","absentCount","announcedCount","unrecordedCount"})N(s,c,0,250);
    // Roster and lessons are capped at 250 entries, matching the 0–250 range of the counters.
    Check(s["roster"] is JArray{Count:<=250}&&s["lessons"] is JArray{Count:<=250});JArray roster=[];HashSet<long> bookings=[];Dictionary<string,int> counts=new(){{"present",0},{"absent",0},{"announced",0},{"unrecorded",0}};
    // attendanceId and attendanceRevision are both 0 or both nonzero. Zero means attendanceState
    // "none" with status "unrecorded", and a real attendance must be draft or final with a
    // recorded status. Duplicate bookingIds are refused.
    foreach(JToken v in (JArray)s["roster"]!){Check(v is JObject);JObject o=(JObject)v;Check(bookings.Add(N(o,"bookingId")));N(o,"bookingRevision",1,int.MaxValue);N(o,"enrollmentId");long id=N(o,"attendanceId",0),rev=N(o,"attendanceRevision",0,int.MaxValue);Check(id==0==(rev==0));state=S(o,"status",16);Check(counts.ContainsKey(state));counts[state]+=1;string attendance=S(o,"attendanceState",16);Check(id==0?attendance=="none"&&state=="unrecorded":attendance is "draft" or "final"&&state!="unrecorded");roster.Add(Keep(o,"bookingId","bookingRevision","enrollmentId","attendanceId","attendanceRevision","attendanceState","status"));}
    // The declared counters must equal the tallies from the roster. For example, 3 present plus 1
    // unrecorded needs activeCount 4. The set is cleared so it can check assignmentIds for
    // duplicates next.
    Check(roster.Count==s.Value<int>("activeCount")&&counts["present"]==s.Value<int>("presentCount")&&counts["absent"]==s.Value<int>("absentCount")&&counts["announced"]==s.Value<int>("announcedCount")&&counts["unrecorded"]==s.Value<int>("unrecordedCount"));JArray lessons=[];bookings.Clear();
    foreach(JToken v in (JArray)s["lessons"]!){Check(v is JObject);JObject o=(JObject)v;Check(bookings.Add(N(o,"assignmentId")));N(o,"revision",1,int.MaxValue);S(o,"title",2000,true);Digest(o,"snapshotHash");lessons.Add(Keep(o,"assignmentId","revision","title","snapshotHash"));}
    JObject r=Keep(s,"termId","termRevision","termState","title","date","startTime","endTime","status","programId","staffId","activeCount","presentCount","absentCount","announcedCount","unrecordedCount");r["roster"]=roster;r["lessons"]=lessons;return r;
  }
  /// <summary>
  /// A final report also needs at least one present child and no unrecorded ones.
  /// </summary>
  static JObject Report(JObject q,JObject r){N(r,"revision",1,int.MaxValue);N(r,"authorUserId",1,int.MaxValue);string state=S(r,"state",16);Check(state is "draft" or "final");Check(r["fields"] is JObject&&r["snapshot"] is JObject);JObject o=Keep(r,"revision","authorUserId","state");o["fields"]=Fields((JObject)r["fields"]!,state=="final");o["snapshot"]=Snapshot(q,(JObject)r["snapshot"]!);if(state=="final")Check(o["snapshot"]!.Value<int>("presentCount")>0&&o["snapshot"]!.Value<int>("unrecordedCount")==0);return o;}
  static JObject Receipt(JObject q,JObject r){
    JObject o=Header(q,r,"center_session_save");Check(S(r,"operation",40)=="almanac.kindergarten"&&Uuid(r)==Uuid(q));Digest(r,"requestHash");N(r,"eventId");N(r,"termRevision",1,int.MaxValue);N(r,"revision",1,int.MaxValue);string c=S(r,"command",16);Check(c is "draft" or "complete");Check(S(r,"state",16)==(c=="complete"?"final":"draft"));Check(r["report"] is JObject);
    // Completing bumps the term revision by one. A snapshot at termRevision 4 gives a receipt
    // termRevision 5 for complete and 4 for draft.
    JObject report=Report(q,(JObject)r["report"]!);Check(report.Value<int>("revision")==r.Value<int>("revision")&&report.Value<string>("state")==r.Value<string>("state")&&report.Value<int>("authorUserId")==r.Value<int>("actorUserId")&&r.Value<int>("termRevision")==report["snapshot"]!.Value<int>("termRevision")+(c=="complete"?1:0));
    // This check is skipped when the receipt comes inside a status reply, since that request
    // carries no command, fields or revision.
    if(q.Value<string>("action")=="center_session_save"){
      // Recomputes the request hash as the uppercase hex SHA-256 of "almanac.kindergarten" plus a
      // newline plus the compact JSON of the request. Any change to key order or values changes
      // the hash.
      Check(c==q.Value<string>("command")&&r.Value<int>("revision")==q.Value<int>("expectedRevision")+1);Check(r.Value<string>("requestHash")==Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(Encoding.UTF8.GetBytes("almanac.kindergarten\n"+q.ToString(Formatting.None)))));
      // Each stored field must equal the submitted value with whitespace trimmed.
      foreach(var f in ((JObject)q["fields"]!).Properties())Check(report["fields"]!.Value<string>(f.Name)==f.Value.Value<string>()!.Trim());
    }
    foreach(string k in new[]{"operation","requestId","requestHash","command","revision","state","eventId","termRevision"})o[k]=r[k]!.DeepClone();o["report"]=report;return o;
  }
  internal static JObject Validate(JObject q,JObject r,bool uncertain){
    try{
      ValidateInput(q);string action=q.Value<string>("action")!;
      if(action=="center_session_save"){return Receipt(q,r);}
      JObject o=Header(q,r,action);
      if(action=="center_session_status"){
        // An "unknown" status needs an explicit null receipt. A missing key fails the check.
        Check(Uuid(q)==Uuid(r));string status=S(r,"status",16);Check(status is "unknown" or "completed");o["requestId"]=r["requestId"]!.DeepClone();o["status"]=status;
        if(status=="unknown"){Check(r["receipt"] is not null&&r["receipt"]!.Type==JTokenType.Null);o["receipt"]=JValue.CreateNull();}else{Check(r["receipt"] is JObject);o["receipt"]=Receipt(q,(JObject)r["receipt"]!);}
        return o;
      }
      if(action=="center_session_history"){
        Check(r["items"] is JArray{Count:<=50});JArray items=[];long last=long.MaxValue;
        foreach(JToken v in (JArray)r["items"]!){
          // Ids must strictly decrease, and when beforeId is nonzero they must be below it. For
          // example, with beforeId 100, ids 90 then 75 pass, but 90 then 90 fail.
          Check(v is JObject);JObject i=(JObject)v;long id=N(i,"id");Check(id<last&&(q.Value<long>("beforeId")==0||id<q.Value<long>("beforeId")));last=id;N(i,"revision",1,int.MaxValue);N(i,"actorUserId",1,int.MaxValue);string state=S(i,"state",16);Check(state is "draft" or "final");Check(DateTimeOffset.TryParse(S(i,"createdAtUtc",40),CultureInfo.InvariantCulture,DateTimeStyles.None,out _));
          JObject report=i["report"] as JObject??throw new AlmanacValueException(false);Check(report["fields"] is JObject&&report["snapshot"] is JObject);JObject source=(JObject)i["report"]!;JObject item=Keep(i,"id","revision","state","actorUserId","createdAtUtc");item["report"]=new JObject{["fields"]=Fields((JObject)source["fields"]!,state=="final"),["snapshot"]=Snapshot(q,(JObject)source["snapshot"]!)};items.Add(item);
        }
        // hasMore may be true only for a full page of 50. nextBeforeId must be the last id, or 0
        // for an empty page: ids 90 and 75 give 75.
        bool hasMore=B(r,"hasMore");Check(!hasMore||items.Count==50);Check(N(r,"nextBeforeId",0)==(items.Count==0?0:items.Last!.Value<long>("id")));
        o["items"]=items;o["hasMore"]=hasMore;o["nextBeforeId"]=r["nextBeforeId"]!.DeepClone();return o;
      }
      // The get response: edit needs write access, and complete needs edit.
      Digest(r,"scope");bool canEdit=B(r,"canEdit"),canComplete=B(r,"canComplete");Check(!canEdit||r.Value<bool>("canWrite"));Check(!canComplete||canEdit);Check(r["snapshot"] is JObject);JObject s=Snapshot(q,(JObject)r["snapshot"]!);
      // Completion needs a draft term, a still-scheduled session with present children and no
      // unrecorded ones, and a session date no later than businessDate. An ordinal compare on
      // yyyy-MM-dd follows calendar order.
      if(canComplete)Check(s.Value<int>("activeCount")>0&&s.Value<int>("presentCount")>0&&s.Value<int>("unrecordedCount")==0&&s.Value<string>("termState")=="draft"&&s.Value<string>("status")=="scheduled"&&string.CompareOrdinal(s.Value<string>("date"),r.Value<string>("businessDate"))<=0);
      o["snapshot"]=s;o["scope"]=r["scope"]!.DeepClone();o["canEdit"]=canEdit;o["canComplete"]=canComplete;
      // A null report is kept as null. Editing needs a draft authored by the actor, and a final
      // report rules out both edit and complete.
      if(r["report"] is not null&&r["report"]!.Type==JTokenType.Null)o["report"]=JValue.CreateNull();else{Check(r["report"] is JObject);JObject report=Report(q,(JObject)r["report"]!);Check(!canEdit||report.Value<string>("state")=="draft"&&report.Value<int>("authorUserId")==r.Value<int>("actorUserId"));Check(report.Value<string>("state")!="final"||(!canEdit&&!canComplete));o["report"]=report;}
      return o;
    }catch{throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",uncertain);}
  }
}
