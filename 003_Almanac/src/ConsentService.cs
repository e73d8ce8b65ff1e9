/*
 * Wraps the "almanac.consents" API for one user and one institution connection, covering reading
 * consent pages, listing child and guardian options, reading history, and creating or withdrawing
 * consents. Each call rechecks access both before and after the network round trip, and it rejects
 * a reply that names a different actor user or role. ReadAsync and OptionsAsync keep deep-cloned
 * copies of their last replies, and ChangeAsync depends on them: a create must match a listed
 * option, and a withdraw must match a row and revision in the last read. ChangeAsync checks the
 * outgoing request with ValidateInput and clears both copies before sending, so another change
 * needs a fresh read first. Validate checks a server reply against its request and returns a copy
 * holding only the known keys.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using static System.Text.RegularExpressions.Regex;
using static Almanac.AlmanacContract;
using static Almanac.AlmanacValues;

namespace Almanac;
/// <summary>
/// The company id and role are captured once here, so if the connection later reports a different
/// company or role, Require throws on every call.
/// </summary>
internal sealed class ConsentService{private root.User _user;private root.User_Connection _school;private readonly string _company;private readonly int _role;private JObject? _snapshot,_choices;public ConsentService(root.User user,root.User_Connection school){_user=user;_school=school;_company=_school.Company_ID;_role=(int)_school.Role;}
private const string ContractDetail="Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";
/// <summary>
/// After this, ChangeAsync throws "client-school-refresh-required" until ReadAsync succeeds again.
/// </summary>
internal void Invalidate(){_snapshot=_choices=null;}
/// <summary>
/// These keys are copied from the caller's fields into a create request, and ValidateInput then
/// checks each one.
/// </summary>
private static readonly string[] CreateFields={"purpose","scope","basis","validFrom","validTo","signedOn","originalReference","originalSha256","originalConfirmed"};
/// <summary>
/// Write operations ask SensitiveDataAccess for Write rather than Read, and a role that differs
/// from the one captured at construction is refused.
/// </summary>
private void Require(bool write=false){DesktopAccessPolicy.Require(_school.Role,"governance");SensitiveDataAccess.Require(_school.Role,"guardianship",write?SensitiveDataAccess.Operation.Write:SensitiveDataAccess.Operation.Read);AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID,_company);if((int)_school.Role!=_role)throw new DesktopAccessException();}
/// <summary>
/// The page defaults to 0, and ValidateInput accepts values from 0 to 100000.
/// </summary>
private JObject Request(string action,int page=0)=>new(){["companyGuid"]=InstitutionId.Read(_company).WireValue,["action"]=action,["page"]=page};
/// <summary>
/// Require runs again after the await so that an access change during the request is caught before
/// the reply is used, and the reply must name this same user and role.
/// </summary>
private async Task<JObject> SendAsync(JObject request,bool write=false){Require(write);var r=await AlmanacApiClient.SendAsync(_user,"almanac.consents",request);Require(write);if(r.Value<int>("actorUserId")!=_user.ID||r.Value<int>("actorRole")!=_role)throw new DesktopAccessException();return r;}
/// <summary>
/// The caches are cleared first, so a failed read leaves no stale snapshot behind. The stored clone
/// is not affected if the caller edits the returned object.
/// </summary>
internal async Task<JObject> ReadAsync(int page){Invalidate();var r=await SendAsync(Request("read",page));_snapshot=(JObject)r.DeepClone();return r;}
/// <summary>
/// The search text is trimmed before sending, and the options cache is dropped up front for the
/// same reason as in ReadAsync.
/// </summary>
internal async Task<JObject> OptionsAsync(string search,int page){_choices=null;var q=Request("options",page);q["search"]=search.Trim();var r=await SendAsync(q);_choices=(JObject)r.DeepClone();return r;}
/// <summary>
/// History replies are not cached, so they play no part in later changes.
/// </summary>
internal Task<JObject> HistoryAsync(JObject row,int page){var q=Request("history",page);q["id"]=row["id"].DeepClone();return SendAsync(q);}
/// <summary>
/// The snapshot's canWrite flag decides whether any change may be attempted, and its
/// institutionType is sent along for the server to compare.
/// </summary>
internal async Task<JObject> ChangeAsync(string action,JObject selected,JObject fields){Require(true);var s=_snapshot??throw new AlmanacEditConflictException("client-school-refresh-required");if(!s.Value<bool>("canWrite"))throw new DesktopAccessException();var q=Request(action,0);q["institutionType"]=s["institutionType"].DeepClone();
// A caller-supplied "_requestId" is reused when present, which lets a retry carry the same id.
// Validate later requires the reply to echo it.
q["expectedActorUserId"]=_user.ID;q["expectedActorRole"]=_role;q["requestId"]=fields.Value<string>("_requestId")??Guid.NewGuid().ToString("D");
// The selected child and guardian pair must appear in the cached options. SingleOrDefault throws
// if the pair appears more than once.
if(action=="create"){var person=_choices?["items"] is JArray a?a.OfType<JObject>().SingleOrDefault(p=>p.Value<long>("childId")==selected.Value<long>("childId")&&p.Value<long>("guardianId")==selected.Value<long>("guardianId")):null;
// The options must come from the same institution type as the read snapshot and must also allow
// writing.
if(person is null||_choices?.Value<string>("institutionType")!=s.Value<string>("institutionType")||_choices?.Value<bool>("canWrite")!=true)throw new DesktopAccessException();
q["childId"]=person["childId"].DeepClone();q["guardianId"]=person["guardianId"].DeepClone();
// A new consent is sent at revision 0, and Validate expects the saved reply to report revision 1.
q["revision"]=0;
foreach(var k in CreateFields)q[k]=fields[k]?.DeepClone();}
else if(action=="withdraw"){var r=((JArray)s["items"]).OfType<JObject>().SingleOrDefault(r=>r.Value<long>("id")==selected.Value<long>("id")&&r.Value<int>("revision")==selected.Value<int>("revision"))??throw new AlmanacEditConflictException("client-school-edit-conflict");if(r.Value<string>("withdrawnAt")!=String.Empty)throw new DesktopAccessException();q["id"]=r["id"].DeepClone();q["revision"]=r["revision"].DeepClone();q["withdrawalBasis"]=fields["withdrawalBasis"]?.DeepClone();}else throw new DesktopAccessException();
// In the withdraw branch above, the id and revision must match a snapshot row, or an edit conflict
// is raised. A row whose withdrawnAt is not empty is refused. The caches are cleared before
// sending, so they are gone even if the send fails.
ValidateInput(q);Invalidate();return await SendAsync(q,true);}
internal static void ValidateInput(JObject d)
{
 // The value must be a string that is not blank after trimming, and the length limit applies to
 // the untrimmed text.
 void Text(string key,int max){var v=d[key];if(v?.Type!=JTokenType.String||d.Value<string>(key)?.Trim().Length is not > 0||d.Value<string>(key).Length>max)throw new AlmanacValueException();}
 InstitutionId.Read(d.Value<string>("companyGuid"));var action=d.Value<string>("action");
 // Any action outside these five, or a page that is not an integer from 0 to 100000, is rejected.
 if(action is not ("read" or "options" or "history" or "create" or "withdraw")||d["page"]?.Type!=JTokenType.Integer||d.Value<int>("page") is < 0 or > 100000)throw new AlmanacValueException();
 // The search text may be empty, but it may not be longer than 160 characters.
 if(action=="options"){if(d["search"]?.Type!=JTokenType.String||d.Value<string>("search").Length>160)throw new AlmanacValueException();return;}
 if(action=="read")return;
 if(action is "history" or "withdraw")IdentifierNumber.Read(d["id"]);
 if(action=="history")return;
 // Only write actions reach this point, and each needs a non-empty GUID request id and one of the
 // three institution types.
 if(!Guid.TryParse(d.Value<string>("requestId"),out var requestId)||requestId==Guid.Empty||d.Value<string>("institutionType") is not ("school" or "kindergarten" or "education_center"))throw new AlmanacValueException();
 // A role outside the Owner to Manager range raises an access error rather than a value error, and
 // the revision must stay below int.MaxValue.
 IdentifierNumber.Read(d["expectedActorUserId"],false,int.MaxValue);if(d.Value<int>("expectedActorRole") is < (int)root.User_Role.Owner or > (int)root.User_Role.Manager||d["revision"]?.Type!=JTokenType.Integer||d.Value<long>("revision") is < 0 or >= int.MaxValue)throw new DesktopAccessException();
 // A withdrawal must target a revision of at least 1, and its reason must be non-blank text of up
 // to 2000 characters.
 if(action=="withdraw"){if(d.Value<int>("revision")<1)throw new AlmanacValueException();Text("withdrawalBasis",2000);return;}
 IdentifierNumber.Read(d["childId"]);IdentifierNumber.Read(d["guardianId"]);if(d.Value<int>("revision")!=0)throw new AlmanacValueException();
 Text("purpose",1000);Text("scope",2000);Text("basis",2000);Text("originalReference",1000);
 // The signing date may not fall after validFrom, so a consent signed on its start date passes and
 // one signed a day later fails. The hash must be exactly 64 hex digits in either case, and
 // originalConfirmed must be the boolean true.
 if(!TryCalendarDate(d.Value<string>("validFrom"),out var from)||!TryCalendarDate(d.Value<string>("validTo"),out var to)||to<from||!TryCalendarDate(d.Value<string>("signedOn"),out var signed)||signed>from||d.Value<string>("originalSha256") is not {} hash||
  !IsMatch(hash,@"\A[0-9a-fA-F]{64}\z")||d["originalConfirmed"]?.Type!=JTokenType.Boolean||!d.Value<bool>("originalConfirmed"))throw new AlmanacValueException();
}
/// <summary>
/// Keys missing from value are left out rather than set to null, and each copied token is
/// deep-cloned.
/// </summary>
internal static JObject Pick(JObject value,IEnumerable<string> keys)=>new(keys.Where(k=>value[k]is not null).Select(k=>new JProperty(k,value[k]!.DeepClone())));
internal static JObject Validate(JObject request,JObject result,bool uncertain)
{
 // Any failure other than an AlmanacContractException, such as a bad cast or a null, is turned
 // into one carrying the same uncertain flag. Existing contract exceptions pass through unchanged.
 try{
 static void Ensure(bool ok,bool uncertain){if(!ok)throw new AlmanacContractException(ContractDetail,uncertain);}
 static long I(JToken? v,bool u){Ensure(v?.Type==JTokenType.Integer,u);return IdentifierNumber.Read(v)!.Value;}
 // Empty strings pass this check, and the length limit is 2000 unless a smaller one is given.
 static string T(JObject o,string key,bool u,int max=2000){var v=o[key];Ensure(v?.Type==JTokenType.String&&o.Value<string>(key).Length<=max,u);return o.Value<string>(key)!;}
 JObject Row(JObject row,bool u){
 Ensure(I(row["id"],u)>0&&I(row["revision"],u) is <= int.MaxValue&&I(row["childId"],u)>0&&I(row["guardianId"],u)>0&&I(row["createdBy"],u) is <= int.MaxValue&&I(row["signerPolicyRevision"],u) is <= int.MaxValue,u);
 foreach(var k in new[]{"childName","guardianName","purpose","scope","basis","originalReference","withdrawalBasis"})T(row,k,u);
 // Unlike the request check, reply hashes must be in uppercase hex only.
 Ensure(TryCalendarDate(T(row,"validFrom",u,10),out var f)&&TryCalendarDate(T(row,"validTo",u,10),out var t)&&t>=f&&TryCalendarDate(T(row,"signedOn",u,10),out var sign)&&sign<=f&&IsMatch(T(row,"originalSha256",u,64),"\\A[0-9A-F]{64}\\z")&&row["originalConfirmed"]?.Type==JTokenType.Boolean&&row.Value<bool>("originalConfirmed")&&TryInstant(T(row,"createdAt",u),out _),u);
 // A row that is not withdrawn must report withdrawnBy as 0 and an empty basis. A withdrawn row
 // needs a valid instant and a non-empty basis.
 var w=T(row,"withdrawnAt",u);Ensure(w==string.Empty||TryInstant(w,out _),u);var wb=row["withdrawnBy"];Ensure(wb?.Type==JTokenType.Integer&&(w==string.Empty?row.Value<long>("withdrawnBy")==0&&row.Value<string>("withdrawalBasis")==string.Empty:I(row["withdrawnBy"],u)<=int.MaxValue&&row.Value<string>("withdrawalBasis").Length>0),u);
 // The dates are compared as ordinal strings against the reply's "date". For example, if the date
 // equals validTo, the comparison gives 0, so the row is not expired and counts as active once
 // validFrom is not later.
 var current=String.Compare(row.Value<string>("validTo"),result.Value<string>("date"),StringComparison.Ordinal)<0?"expired":String.Compare(row.Value<string>("validFrom"),result.Value<string>("date"),StringComparison.Ordinal)>0?"scheduled":"active";
 // Withdrawal overrides the date-based status, and effective must be true exactly when the status
 // is active.
 if(w!=String.Empty)current="withdrawn";Ensure(T(row,"status",u)==current&&row["effective"]?.Type==JTokenType.Boolean&&row.Value<bool>("effective")==(current=="active"),u);
 return Pick(row,new[]{"id","revision","childId","guardianId","childName","guardianName","purpose","scope","basis","validFrom","validTo","signedOn","originalReference","originalSha256","originalConfirmed","signerPolicyRevision","createdBy","createdAt","withdrawnAt","withdrawnBy","withdrawalBasis","status","effective"});
 }
 var action=request.Value<string>("action");var commonKeys=new[]{"consentVersion","companyGuid","institutionType","actorUserId","actorRole","action"};
 Ensure(Supports(result,"consentVersion")&&T(result,"action",uncertain,2000)==action&&T(result,"institutionType",uncertain,2000) is "school" or "kindergarten" or "education_center",uncertain);InstitutionId.Read(T(result,"companyGuid",uncertain));AlmanacIdentityContract.RequireSameInstitution(result.Value<string>("companyGuid"),request.Value<string>("companyGuid"));Ensure(I(result["actorUserId"],uncertain) is <= int.MaxValue&&result["actorRole"]?.Type==JTokenType.Integer&&result.Value<int>("actorRole") is >= (int)root.User_Role.Owner and <= (int)root.User_Role.Manager,uncertain);
 // The revision must be one more than the request's revision, so a create goes from 0 to 1. A
 // withdraw must also echo the requested id.
 if(action is "create" or "withdraw"){Ensure(result["saved"]?.Type==JTokenType.Boolean&&result.Value<bool>("saved")&&T(result,"requestId",uncertain)==request.Value<string>("requestId")&&result.Value<int>("actorUserId")==request.Value<int>("expectedActorUserId")&&result.Value<int>("actorRole")==request.Value<int>("expectedActorRole")&&result.Value<string>("institutionType")==request.Value<string>("institutionType"),uncertain);Ensure(I(result["id"],uncertain)>0&&I(result["revision"],uncertain)==request.Value<int>("revision")+1,uncertain);if(action=="withdraw")Ensure(result.Value<long>("id")==request.Value<long>("id"),uncertain);return Pick(result,commonKeys.Concat(new[]{"saved","requestId","id","revision"}));}
 // A page reply must echo the page number and carry at most 25 items.
 Ensure(result["page"]?.Type==JTokenType.Integer&&result.Value<int>("page")==request.Value<int>("page")&&result["hasMore"]?.Type==JTokenType.Boolean&&TryCalendarDate(T(result,"date",uncertain,10),out _)&&result["items"] is JArray items&&items.Count<=25,uncertain);
 // History replies must echo the consent id, and the other paged replies carry canWrite instead.
 if(action!="history")Ensure(result["canWrite"]?.Type==JTokenType.Boolean,uncertain);else Ensure(I(result["id"],uncertain)==request.Value<long>("id"),uncertain);
 if(action=="options")Ensure(T(result,"search",uncertain,160)==request.Value<string>("search"),uncertain);
 // Duplicates are caught by key: the child and guardian pair for options, and the id for read and
 // history items.
 var a=new JArray();var seen=new HashSet<string>();
 foreach(JToken token in (JArray)result["items"]!){
 Ensure(token is JObject,uncertain);var o=(JObject)token;
 if(action=="options"){Ensure(seen.Add($"{I(o["childId"],uncertain)}/{I(o["guardianId"],uncertain)}"),uncertain);T(o,"childName",uncertain);T(o,"guardianName",uncertain);a.Add(Pick(o,new[]{"childId","guardianId","childName","guardianName"}));continue;}
 if(action=="read"){Ensure(seen.Add(I(o["id"],uncertain).ToString()),uncertain);a.Add(Row(o,uncertain));continue;}
 Ensure(seen.Add(I(o["id"],uncertain).ToString())&&I(o["revision"],uncertain) is <= int.MaxValue&&I(o["actorId"],uncertain) is <= int.MaxValue&&T(o,"action",uncertain) is "create" or "withdraw"&&TryInstant(T(o,"at",uncertain),out _)&&o["record"] is JObject,uncertain);
 // Each history event must wrap a record of the requested consent whose revision equals the
 // event's own revision.
 var record=Row((JObject)o["record"],uncertain);Ensure(record.Value<long>("id")==request.Value<long>("id")&&record.Value<int>("revision")==o.Value<int>("revision"),uncertain);var eventRow=Pick(o,new[]{"id","revision","action","actorId","at"});eventRow["record"]=record;a.Add(eventRow);
 }
 // Because Pick leaves out absent keys, each reply type keeps only the fields it actually sent.
 var value=Pick(result,commonKeys.Concat(new[]{"page","hasMore","date","canWrite","search","id"}));value["items"]=a;return value;
 }catch(AlmanacContractException){throw;}catch{throw new AlmanacContractException(ContractDetail,uncertain);}
}
}
