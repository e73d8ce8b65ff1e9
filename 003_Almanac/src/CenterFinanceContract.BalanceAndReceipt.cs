/*
 * Validates a center-finance save or status response against the query that produced it, and
 * builds a normalized receipt from it. Receipt drives the flow. Header checks the shared identity,
 * role and permission fields, and Item parses the main item. Allocations and Balance then check
 * the allocation list and the balance figures against that item. Effect items are counted and
 * typed by command before ReceiptCommand runs, and bank statements also pass through the match
 * helpers. Amounts are handled as longs in hundredths and written back as two-decimal invariant
 * strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json.Linq;
using root;
namespace Almanac {
internal static partial class CenterFinanceContract {
/// <summary>
/// Cross-checks every balance figure against the item's entity and state and returns a copy with
/// the optional fields filled in. Example: a posted payment with total 100.00 (10000), allocated
/// 6000 and refunded 1000 must report available 3000 and outstanding 0.
/// </summary>
private static JObject Balance(JObject o,JObject item,JArray allocations=null){
 long total=Money(S(o,"total",12,false),true);
 long recovered=o.ContainsKey("recovered")?Money(S(o,"recovered",12,false),true):0;
 // When the response omits recoverable, it defaults to the full total for a posted refund and to 0
 // otherwise, so the check below still passes.
 long recoverable=o.ContainsKey("recoverable")?Money(S(o,"recoverable",12,false),true):((string)item["entity"]=="refund"&&(string)item["state"]=="posted")?total:0;
 // Recovered may be nonzero only on refunds. Recoverable must equal total minus recovered on a
 // posted refund and be 0 everywhere else.
 Check(recovered<=total&&recoverable==((string)item["entity"]=="refund"&&(string)item["state"]=="posted"?total-recovered:0)&&((string)item["entity"]=="refund"||recovered==0));
 long credited=o.ContainsKey("credited")?Money(S(o,"credited",12,false),true):0;
 long allocated=Money(S(o,"allocated",12,false),true);
 long refunded=Money(S(o,"refunded",12,false),true);
 long available=Money(S(o,"available",12,false),true);
 long outstanding=Money(S(o,"outstanding",12,false),true);
 // Total must match the payload amount. Credited, allocated and refunded are nested so that
 // together they never exceed the total.
 Check(total==Money((string)item["payload"]["amount"],true)&&credited<=total&&allocated<=total-credited&&refunded<=total-allocated-credited);
 // A credit is all or nothing: only a charge or invoice may carry it, and then it must equal the
 // total.
 Check(credited==0||(((string)item["entity"]=="charge"||(string)item["entity"]=="invoice")&&credited==total));
 Check(available==(((string)item["entity"]=="payment"&&(string)item["state"]=="posted")?total-allocated-refunded:0));
 // Outstanding applies only to issued charges and invoices. For example, a total of 5000 with 2000
 // allocated and nothing credited must show 3000.
 Check(outstanding==((((string)item["entity"]=="charge"||(string)item["entity"]=="invoice")&&(string)item["state"]=="issued")?total-allocated-credited:0));
 // For charges and payments, the active allocation amounts must add up exactly to allocated.
 // Reversed allocations are left out of the sum.
 if(allocations!=null&&((string)item["entity"]=="charge"||(string)item["entity"]=="payment"))Check(allocations.OfType<JObject>().Where(a=>(bool)a["active"]).Sum(a=>Money((string)a["amount"],true))==allocated);
 long unitCapacity=o.ContainsKey("unitCapacity")?N(o,"unitCapacity",0,100000000):0;
 long usedUnits=o.ContainsKey("usedUnits")?N(o,"usedUnits",0,100000000):0;
 long remainingUnits=o.ContainsKey("remainingUnits")?N(o,"remainingUnits",0,100000000):0;
 // Unit counters must split capacity exactly. Only a package has capacity, and it must equal the
 // payload's initialUnits.
 Check(usedUnits+remainingUnits==unitCapacity);
 if((string)item["entity"]=="package")Check(unitCapacity==(long)item["payload"]["initialUnits"]);else Check(unitCapacity==0);
 long payable=o.ContainsKey("payable")?Money(S(o,"payable",12,false),true):0;
 // Payable is allowed only on an issued staff accrual, where it must equal the total.
 Check(payable==0||((string)item["entity"]=="staff_accrual"&&(string)item["state"]=="issued"&&payable==total));
 var r=Keep(o,"total","allocated","refunded","available","outstanding");
 // These fields are always present in the result, written as "0.00" when the response left them
 // out.
 r["payable"]=(payable/100m).ToString("0.00",CultureInfo.InvariantCulture);
 r["recovered"]=(recovered/100m).ToString("0.00",CultureInfo.InvariantCulture);
 r["recoverable"]=(recoverable/100m).ToString("0.00",CultureInfo.InvariantCulture);
 r["credited"]=(credited/100m).ToString("0.00",CultureInfo.InvariantCulture);
 r["unitCapacity"]=unitCapacity;
 r["usedUnits"]=usedUnits;
 r["remainingUnits"]=remainingUnits;
 // Bank statements get extra balance handling that also writes into r.
 if((string)item["entity"]=="bank_statement")BankBalance(o,item,r);
 return r;
}
/// <summary>
/// Checks at most 1000 allocation records with unique ids. Each record links a payment and a charge
/// that differ, one of which is the item id. An active record must have reversedBy 0 and an
/// inactive one a positive value. The amount is parsed only for validation; Keep copies the
/// original fields.
/// </summary>
private static JArray Allocations(JArray list,long id){Check(list.Count<=1000);var r=new JArray();var ids=new HashSet<long>();foreach(var t in list){Check(t is JObject);var a=(JObject)t;Check(ids.Add(N(a,"id",1,long.MaxValue)));long payment=N(a,"paymentId",1,long.MaxValue),charge=N(a,"chargeId",1,long.MaxValue);Check(payment!=charge&&(payment==id||charge==id));Money(S(a,"amount",12,false),false);N(a,"createdBy",1,int.MaxValue);long reversed=N(a,"reversedBy",0,int.MaxValue);Check(B(a,"active")?reversed==0:reversed>0);r.Add(Keep(a,"id","paymentId","chargeId","amount","active","createdBy","reversedBy"));}return r;}

private static JObject Header(JObject q,JObject r,string action){
 // The response must name the expected company, actor and role, the given action, and the currency
 // MKD.
 Check(AlmanacContract.Supports(r,"centerFinanceVersion"));AlmanacIdentityContract.RequireSameInstitution(S(r,"companyGuid",36,false),(string)q["companyGuid"]);Check(N(r,"actorUserId",1,int.MaxValue)==(int)q["expectedActorUserId"]&&N(r,"actorRole",(int)User_Role.Owner,(int)User_Role.Manager)==(int)q["expectedActorRole"]&&S(r,"action",40,false)==action&&S(r,"currency",3,false)=="MKD");Date(r,"businessDate");
 // Preparing is allowed exactly when the license is not read-only, and approving additionally
 // needs actorRole 1 or 2. Optional feature versions are copied only when present and equal to 1.
 Check(B(r,"canPrepare")==!B(r,"licenseReadOnly")&&B(r,"canApprove")==((bool)r["canPrepare"]&&((int)r["actorRole"]==1||(int)r["actorRole"]==2)));var h=Keep(r,"centerFinanceVersion","companyGuid","actorUserId","actorRole","action","businessDate","currency","canPrepare","canApprove","licenseReadOnly");foreach(var key in new[]{"centerBankVersion","centerFinanceExportVersion","centerCreditVersion","centerRefundCorrectionVersion","centerRefundRecoveryVersion","centerPackageClosureVersion","centerContractClosureVersion","centerStaffFinanceVersion","centerFinanceReportsVersion"})if(r.ContainsKey(key)){Check(N(r,key,1,long.MaxValue)==1);h[key]=r[key].DeepClone();}return h;}
/// <summary>
/// For a status action, the expected role is taken from the response, so Header checks it against
/// itself. The effect count depends on the command and closure type. For example, a credit over
/// three source charges needs four effects. Each effect must reuse the main item's id or have the
/// entity its command implies. For a save, requestHash must equal uppercase hex SHA-256 of
/// "almanac.kindergarten\n" plus the compact JSON of q.
/// </summary>
private static JObject Receipt(JObject q,JObject r){JObject receiptSource=q;if((string)q["action"]=="center_finance_status"){N(r,"actorRole",(int)User_Role.Owner,(int)User_Role.Manager);receiptSource=(JObject)q.DeepClone();receiptSource["expectedActorRole"]=r["actorRole"].DeepClone();}var o=Header(receiptSource,r,"center_finance_save");Check(S(r,"operation",40,false)=="almanac.kindergarten"&&Uuid(q)==Uuid(r));Digest(r,"requestHash");N(r,"eventId",1,long.MaxValue);string cmd=S(r,"command",20,false);Check(cmd=="create"||cmd=="update"||cmd=="refund"||cmd=="issue"||cmd=="match"||cmd=="approve"||cmd=="reverse"||cmd=="unmatch"||cmd=="withdraw"||cmd=="allocate"||cmd=="recover_refund");Check(r["item"] is JObject&&r["effects"] is JArray&&r["allocations"] is JArray&&r["balance"] is JObject);var item=Item((JObject)r["item"]);if(StaffEntity((string)item["entity"]))Check((int)q["expectedActorRole"]==(int)User_Role.Owner||(int)q["expectedActorRole"]==(int)User_Role.Direktor);var allocs=Allocations((JArray)r["allocations"],(long)item["id"]);o["balance"]=Balance((JObject)r["balance"],item,allocs);var effects=new JArray();int expectedEffects=StaffPayoutEffects(item,cmd)?((JArray)item["payload"]["source"]["accruals"]).Count:ContractClosureEffects(item,cmd)?((JArray)item["payload"]["source"]["charges"]).Count:PackageClosureEffects(item,cmd)?1:RecoveryEffects(item,cmd)?1:RefundCorrectionEffects(item,cmd)?2:CreditEffects(item,cmd)?((JArray)item["payload"]["source"]["charges"]).Count+1:cmd=="allocate"||cmd=="reverse"||cmd=="refund"?1:0;Check(((JArray)r["effects"]).Count==expectedEffects);foreach(var t in (JArray)r["effects"]){Check(t is JObject);var e=(JObject)t;Check(N(e,"eventId",1,long.MaxValue)!=(long)r["eventId"]&&e["item"] is JObject);var child=Item((JObject)e["item"]);Check(((long)child["id"]==(long)item["id"])||(StaffPayoutEffects(item,cmd)?(string)child["entity"]=="staff_accrual":ContractClosureEffects(item,cmd)?(string)child["entity"]=="charge":PackageClosureEffects(item,cmd)?(string)child["entity"]=="package":RecoveryEffects(item,cmd)?(string)child["entity"]==(cmd=="recover_refund"?"payment":"refund"):RefundCorrectionEffects(item,cmd)?((string)child["entity"]=="payment"||(string)child["entity"]=="refund"):CreditEffects(item,cmd)?((string)child["entity"]=="charge"||(string)child["entity"]=="invoice"):(string)child["entity"]==(cmd=="refund"?"refund":"charge")));if(cmd=="refund")Check((long)child["parentId"]==(long)item["id"]&&(string)child["state"]=="posted");effects.Add(new JObject{["eventId"]=e["eventId"].DeepClone(),["item"]=child});}if((string)q["action"]=="center_finance_save"){Check(cmd==(string)q["command"]&&(string)item["entity"]==(string)q["entity"]&&(int)item["revision"]==(int)q["expectedRevision"]+1);Check(cmd=="create"?(int)item["createdBy"]==(int)q["expectedActorUserId"]:(long)item["id"]==(long)q["id"]);Check((string)r["requestHash"]==Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes("almanac.kindergarten\n"+q.ToString(Newtonsoft.Json.Formatting.None)))));if(cmd=="create"||cmd=="update")Check((string)item["state"]=="draft"&&JToken.DeepEquals(item["payload"]["input"],q["fields"]));if(cmd=="issue"||cmd=="approve")Check((int)item["approvedBy"]==(int)r["actorUserId"]&&((int)r["actorRole"]==(int)User_Role.Owner||(int)r["actorRole"]==(int)User_Role.Direktor));if(cmd=="allocate")Check(effects[0]["item"]["id"].Value<long>()==q["fields"].Value<long>("chargeId")&&effects[0]["item"]["revision"].Value<int>()==q["fields"].Value<int>("expectedChargeRevision")+1);}
 // Command-specific checks run after the generic ones, with the parsed item, allocations and
 // effects.
 ReceiptCommand(q,r,item,allocs,effects);
 // The reconciled balance is checked against the raw response balance using the normalized
 // matches.
 if((string)item["entity"]=="bank_statement"){Check(r["matches"] is JArray);o["matches"]=BankMatches((JArray)r["matches"],item);BankReconciledBalance((JObject)r["balance"],o["matches"].ToObject<JArray>());}
 // Only these fields are carried into the receipt. Details pass through Strip starting at depth 0.
 foreach(var key in new[]{"operation","requestId","requestHash","command","eventId"})o[key]=r[key].DeepClone();o["item"]=item;o["effects"]=effects;o["allocations"]=allocs;o["details"]=Strip(r["details"],0);return o;}
}}
