/*
 * Validates the receipt that a center-finance command sends back (`r`) against the request (`q`),
 * the target item, the payment allocations and the affected items (`effects`), plus the preview
 * and proposal payloads that refund recovery and refund correction use. ReceiptCommand checks the
 * state each command must leave, then hands off to the first matching receipt checker: staff
 * payout, contract closure, package closure, recovery, refund correction, credit, bank match, and
 * finally payment allocate, reverse and refund. Recovery and correction each pair an input
 * validator, a source-snapshot validator and a receipt validator, and the receipt compares the
 * affected items against the snapshot stored in the item's payload.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using root;

namespace Almanac {
 internal static partial class CenterFinanceContract {
  /// <summary>
  /// Any other command leaves only the state checks and the dispatch below, and a command that none
  /// of them matches returns without more checks.
  /// </summary>
  private static void ReceiptCommand(JObject q,JObject r,JObject item,JArray allocations,JArray effects){
   string c=r.Value<string>("command"),entity=item.Value<string>("entity"),state=item.Value<string>("state");
   long actor=r.Value<long>("actorUserId");
   if(c=="create"||c=="update")Check(state=="draft");
   if(c=="approve")Check(state=="approved"&&(entity=="tax_profile"||entity=="concession"||entity=="staff_rate"||entity=="billing_policy"||entity=="bank_statement"||entity=="package"||entity=="usage"));
   if(c=="issue")Check((entity=="charge"||entity=="payment"||entity=="invoice"||entity=="credit_note"||entity=="refund_correction"||entity=="package_closure"||entity=="contract_closure"||entity=="staff_accrual"||entity=="staff_payout")&&state==(entity=="payment"||entity=="staff_payout"?"posted":"issued"));
   // A never-approved item (approvedBy 0) or an approval-type entity must end "withdrawn", a
   // payment or staff payout must end "voided", and anything else must end "cancelled". A refund
   // can't be withdrawn this way because it is reversed through recovery.
   if(c=="withdraw"){
    bool origin=item.Value<long>("approvedBy")==0;
    Check(state==(origin||entity=="tax_profile"||entity=="concession"||entity=="staff_rate"||entity=="billing_policy"||entity=="bank_statement"||entity=="package"||entity=="usage"?"withdrawn":entity=="payment"||entity=="staff_payout"?"voided":"cancelled")&&entity!="refund");
    // A manager may withdraw only an item that was never approved and still has an empty number.
    if(r.Value<int>("actorRole")==(int)User_Role.Manager)Check(origin&&item.Value<string>("number")=="");
   }
   // The order of these probes matters, because the first predicate that matches decides which
   // receipt checker runs and the rest are skipped.
   if(StaffPayoutEffects(item,c)){StaffPayoutReceipt(q,r,item,effects);return;}
   if(ContractClosureEffects(item,c)){ContractClosureReceipt(r,item,effects);return;}
   if(PackageClosureEffects(item,c)){PackageClosureReceipt(r,item,effects);return;}
   if(RecoveryEffects(item,c)){RecoveryReceipt(q,r,item,effects);return;}
   if(RefundCorrectionEffects(item,c)){RefundCorrectionReceipt(r,item,effects);return;}
   if(CreditEffects(item,c)){CreditReceipt(r,item,effects);return;}
   if(c=="match"||c=="unmatch"){BankReceipt(q,r,item);return;}
   if(c!="allocate"&&c!="reverse"&&c!="refund")return;
   // Each of allocate, reverse and refund must act on a posted payment and report exactly one
   // affected item.
   Check(entity=="payment"&&state=="posted"&&effects.Count==1&&r["details"] is JObject);var d=(JObject)r["details"];
   Check(N(d,"paymentId",1,long.MaxValue)==item.Value<long>("id"));
   var e=(JObject)effects[0]["item"];
   if(c=="refund"){
    Check(d["fields"] is JObject);
    var refund=InputFields("refund",(JObject)d["fields"]);
    Check(e.Value<string>("entity")=="refund"&&e.Value<string>("state")=="posted"&&
     e.Value<long>("createdBy")==actor&&e.Value<long>("approvedBy")==actor&&
     JToken.DeepEquals(refund,e["payload"]["input"])&&
     e["payload"]["source"].Value<int>("paymentRevision")==item.Value<int>("revision")-1);
    if(q.Value<string>("action")=="center_finance_save")Check(JToken.DeepEquals(refund,q["fields"]));
    return;
   }
   Check(e.Value<string>("entity")=="charge"&&e.Value<string>("state")=="issued"&&N(d,"chargeId",1,long.MaxValue)==e.Value<long>("id"));
   var id=N(d,"allocationId",1,long.MaxValue);var amount=Money(S(d,"amount",12,false));
   // SingleOrDefault throws if two allocations share the id, so a duplicate id fails here rather
   // than at the null check.
   var a=allocations.OfType<JObject>().SingleOrDefault(x=>x.Value<long>("id")==id);
   Check(a!=null);Check(a.Value<long>("paymentId")==item.Value<long>("id")&&a.Value<long>("chargeId")==e.Value<long>("id")&&Money(a.Value<string>("amount"))==amount);
   // Allocate needs a live allocation created by the actor. Reverse needs an inactive one that
   // this actor reversed.
   if(c=="allocate")Check(a.Value<bool>("active")&&a.Value<long>("createdBy")==actor&&a.Value<long>("reversedBy")==0);
   else Check(!a.Value<bool>("active")&&a.Value<long>("reversedBy")==actor);
   if(q.Value<string>("action")=="center_finance_save"){var f=(JObject)q["fields"];
    if(c=="allocate")Check(f.Value<long>("chargeId")==e.Value<long>("id")&&Money(f.Value<string>("amount"))==amount);else Check(f.Value<long>("allocationId")==id);}
  }
  private static void RecoveryInput(JObject f){
   // Exact is called with only these eight keys. The five payment-like fields are then validated
   // with the refund rules, and fundsReceived must be true.
   Exact(f,"date","amount","method","bankAccount","reference","basisReference","basisSha256","fundsReceived");
   InputFields("refund",Keep(f,"date","amount","method","bankAccount","reference"));
   S(f,"basisReference",250,false);Digest(f,"basisSha256");Check(B(f,"fundsReceived"));
  }
  private static void RecoverySource(JObject payload,long parent){
   var s=(JObject)payload["source"];
   var origin=s["returnedRefund"] as JObject;
   // Without a returnedRefund snapshot the payment is an ordinary one and must have no parent.
   if(origin==null){Check(parent==0);return;}
   var input=(JObject)payload["input"];
   Check(parent>0&&N(origin,"id",1,long.MaxValue)==parent);
   N(origin,"revision",1,int.MaxValue - 1);S(origin,"number",80,false);N(origin,"paymentId",1,long.MaxValue);
   // The recovered amount can't exceed the refund, and the recovery date can't come before the
   // refund date. Dates are compared ordinally, so they must sort correctly as text.
   Check(N(origin,"payerId",1,long.MaxValue)==input.Value<long>("payerId")&&
    Money(S(origin,"amount",12,false))>=Money(payload.Value<string>("amount"))&&string.CompareOrdinal(Date(origin,"date"),input.Value<string>("date"))<=0);
   S(s,"basisReference",250,false);Digest(s,"basisSha256");Check(B(s,"fundsReceived"));
  }
  private static bool RecoveryEffects(JObject item,string command){
   // Withdrawal counts as recovery only for a voided payment whose source carries a returnedRefund
   // snapshot. Other withdrawals fall through to the later checkers.
   return command=="recover_refund"||command=="withdraw"&&item.Value<string>("entity")=="payment"&&item["payload"]?["source"]?["returnedRefund"] is JObject&&item.Value<string>("state")=="voided";
  }
  private static void RecoveryReceipt(JObject q,JObject r,JObject item,JArray effects){
   // Only an owner or direktor may recover or unrecover, and each case affects exactly one item.
   Check((r.Value<int>("actorRole")==(int)User_Role.Owner||r.Value<int>("actorRole")==(int)User_Role.Direktor)&&effects.Count==1&&r["details"] is JObject);
   var d=(JObject)r["details"];var recovery=(JObject)effects[0]["item"];
   if(r.Value<string>("command")=="recover_refund"){
    Check(item.Value<string>("entity")=="refund"&&item.Value<string>("state")=="posted"&&recovery.Value<string>("entity")=="payment"&&recovery.Value<string>("state")=="posted"&&
     recovery.Value<long>("parentId")==item.Value<long>("id")&&recovery.Value<long>("createdBy")==r.Value<long>("actorUserId")&&recovery.Value<long>("approvedBy")==r.Value<long>("actorUserId")&&
     d["fields"] is JObject);
    var f=InputFields("recover_refund",(JObject)d["fields"]);var s=(JObject)recovery["payload"]["source"];
    // Recovering raises the refund's revision, so the snapshot must hold the refund's previous
    // revision, number, amount and parent payment.
    Check(s["returnedRefund"].Value<long>("id")==item.Value<long>("id")&&s["returnedRefund"].Value<int>("revision")==item.Value<int>("revision")-1&&
     s["returnedRefund"].Value<string>("number")==item.Value<string>("number")&&
     s["returnedRefund"].Value<string>("amount")==item["payload"].Value<string>("amount")&&s["returnedRefund"].Value<long>("paymentId")==item.Value<long>("parentId"));
    foreach(var name in new[]{"date","amount","method","bankAccount","reference"})Check(JToken.DeepEquals(recovery["payload"]["input"][name],f[name]));
    foreach(var name in new[]{"basisReference","basisSha256","fundsReceived"})Check(JToken.DeepEquals(s[name],f[name]));
    Check(N(d,"refundId",1,long.MaxValue)==item.Value<long>("id")&&N(d,"returnedPaymentId",1,long.MaxValue)==recovery.Value<long>("id")&&
     recovery["payload"]["input"].Value<long>("payerId")==item["payload"]["source"]["payer"].Value<long>("id"));
    if(q.Value<string>("action")=="center_finance_save")Check(JToken.DeepEquals(f,q["fields"]));
    return;
   }
   // In the withdraw branch the item is the voided recovery payment and the effect is the refund
   // it came from.
   var origin=(JObject)item["payload"]["source"]["returnedRefund"];
   Check(item.Value<string>("state")=="voided"&&recovery.Value<string>("entity")=="refund"&&recovery.Value<string>("state")=="posted"&&recovery.Value<long>("id")==item.Value<long>("parentId")&&
    recovery.Value<int>("revision")>=origin.Value<int>("revision")+2&&recovery.Value<string>("number")==origin.Value<string>("number")&&recovery["payload"].Value<string>("amount")==origin.Value<string>("amount")&&
    recovery.Value<long>("parentId")==origin.Value<long>("paymentId")&&N(d,"refundId",1,long.MaxValue)==recovery.Value<long>("id")&&
    N(d,"returnedPaymentId",1,long.MaxValue)==item.Value<long>("id")&&Money(S(d,"amount",12,false))==Money(item["payload"].Value<string>("amount")));
  }
  private static void RecoveryPreview(JObject q,JObject r){
   Check(r["item"] is JObject&&r["proposal"] is JObject);
   var item=Item((JObject)r["item"]);var p=(JObject)r["proposal"];
   Check(item.Value<string>("entity")=="refund"&&item.Value<string>("state")=="posted"&&item.Value<long>("id")==q.Value<long>("id")&&
    p["refund"] is JObject&&JToken.DeepEquals(Item((JObject)p["refund"]),item)&&JToken.DeepEquals(p["input"],q["fields"]));
   // The proposal splits the refund into already recovered and still recoverable parts that must
   // add up to its amount. For example, a refund of 100.00 with 30.00 recovered leaves 70.00, so a
   // proposal of 80.00 fails.
   var amount=Money(item["payload"].Value<string>("amount"));var recovered=Money(S(p,"recovered",12,false),true);
   var recoverable=Money(S(p,"recoverable",12,false),true);var proposed=Money(S(p,"amount",12,false));
   Check(recovered+recoverable==amount&&proposed<=recoverable&&
    proposed==Money(q["fields"].Value<string>("amount"))&&
    string.CompareOrdinal(q["fields"].Value<string>("date"),item["payload"]["input"].Value<string>("date"))>=0&&
    string.CompareOrdinal(q["fields"].Value<string>("date"),r.Value<string>("businessDate"))<=0);
  }
  private static void RefundCorrectionInput(JObject f){
   Exact(f,"refundId","expectedRefundRevision","basisReference","basisSha256","noFundsMoved");
   // The upper bound is int.MaxValue minus 2, which keeps expected + 2, used when a withdrawal is
   // checked, within int range.
   N(f,"refundId",1,long.MaxValue);N(f,"expectedRefundRevision",1,2147483645);S(f,"basisReference",250,false);Digest(f,"basisSha256");Check(B(f,"noFundsMoved"));
  }
  private static void RefundCorrectionSource(JObject payload){
   Check(payload["source"] is JObject);
   var s=(JObject)payload["source"];
   Check(s["refund"] is JObject&&s["refund"].Value<string>("entity")=="refund"&&s["payment"] is JObject&&s["payment"].Value<string>("entity")=="payment");
   var refund=Item((JObject)s["refund"]);var payment=Item((JObject)s["payment"]);var input=(JObject)payload["input"];
   // The correction must target the exact refund revision given in the input, and that refund must
   // belong to the snapshot payment with the same payer. The correction always covers the whole
   // refund amount.
   Check(refund.Value<string>("state")=="posted"&&payment.Value<string>("state")=="posted"&&
    refund.Value<long>("id")==input.Value<long>("refundId")&&refund.Value<int>("revision")==input.Value<int>("expectedRefundRevision")&&
    refund.Value<long>("parentId")==payment.Value<long>("id")&&
    refund["payload"]["source"]["payer"].Value<long>("id")==payment["payload"]["source"]["payer"].Value<long>("id")&&
    Money(S(payload,"amount",12,false))==Money(refund["payload"].Value<string>("amount")));
   Check(s["paymentBalance"] is JObject);
   // The payment must already show at least this much as refunded, otherwise voiding the refund
   // would release more than was taken.
   Check(Money(Balance((JObject)s["paymentBalance"],payment).Value<string>("refunded"),true)>=Money(payload.Value<string>("amount")));
  }
  private static bool RefundCorrectionEffects(JObject item,string command){
   // A withdraw only counts as a correction receipt once the correction was approved. An
   // unapproved draft has no effects to check.
   return item.Value<string>("entity")=="refund_correction"&&(command=="issue"||command=="withdraw"&&item.Value<long>("approvedBy")>0);
  }
  private static void RefundCorrectionReceipt(JObject r,JObject item,JArray effects){
   bool withdraw=r.Value<string>("command")=="withdraw";
   Check((r.Value<int>("actorRole")==(int)User_Role.Owner||r.Value<int>("actorRole")==(int)User_Role.Direktor)&&
    item.Value<string>("state")==(withdraw?"cancelled":"issued")&&effects.Count==2&&
    r["details"] is JObject);
   var d=(JObject)r["details"];
   Check(N(d,"correctionId",1,long.MaxValue)==item.Value<long>("id")&&
    N(d,"refundId",1,long.MaxValue)==item["payload"]["input"].Value<long>("refundId"));
   var source=(JObject)item["payload"]["source"];var ids=new HashSet<long>();var events=new HashSet<long>();
   foreach(var e in effects){
    // Event ids must be distinct across the effects.
    Check(e is JObject&&events.Add(N((JObject)e,"eventId",1,long.MaxValue)));
    var i=(JObject)e["item"];
    Check(i.Value<string>("entity")=="payment"||i.Value<string>("entity")=="refund");
    // Each effect's id must equal its entity's snapshot id, and ids can't repeat, so the two
    // effects must be one payment and one refund.
    var expected=(JObject)source[i.Value<string>("entity")];
    Check(ids.Add(i.Value<long>("id"))&&i.Value<long>("id")==expected.Value<long>("id")&&
     JToken.DeepEquals(i["payload"],expected["payload"])&&
     (i.Value<string>("entity")=="refund"?
      i.Value<string>("state")==(withdraw?"posted":"voided")&&i.Value<int>("revision")==expected.Value<int>("revision")+(withdraw?2:1):
      i.Value<string>("state")=="posted"&&(withdraw?i.Value<int>("revision")>=expected.Value<int>("revision")+2:i.Value<int>("revision")==expected.Value<int>("revision")+1)));
   }
  }
  private static void RefundCorrectionReverseView(JObject r,JObject item){
   // A missing or null proposal means the correction can't be reversed, so canWithdraw must be
   // false.
   if(!(r["proposal"] is JObject p)){Check(r["proposal"]?.Type==JTokenType.Null&&!B(r,"canWithdraw"));return;}
   var source=(JObject)item["payload"]["source"];
   Check(p["refund"] is JObject&&p["payment"] is JObject&&p["paymentBalance"] is JObject);
   Check(p["refund"].Value<string>("entity")=="refund"&&p["payment"].Value<string>("entity")=="payment");
   var refund=Item((JObject)p["refund"]);var payment=Item((JObject)p["payment"]);
   Check(refund.Value<string>("state")=="voided"&&payment.Value<string>("state")=="posted"&&
    refund.Value<long>("id")==source["refund"].Value<long>("id")&&
    payment.Value<long>("id")==source["payment"].Value<long>("id")&&
    refund.Value<int>("revision")==source["refund"].Value<int>("revision")+1&&
    payment.Value<int>("revision")>=source["payment"].Value<int>("revision")+1&&
    JToken.DeepEquals(refund["payload"],source["refund"]["payload"])&&
    JToken.DeepEquals(payment["payload"],source["payment"]["payload"]));
   // Re-posting the refund needs the payment's available balance to cover the correction amount.
   Check(Money(Balance((JObject)p["paymentBalance"],payment).Value<string>("available"),true)
    >=Money(item["payload"].Value<string>("amount")));
  }
  private static void DraftPreview(JObject q,JObject r){
   var p=r["proposal"] as JObject;Check(p!=null&&JToken.DeepEquals(p["input"],q["fields"]));
   // A new draft, with id 0 in the request, is given id 1. The built draft is only passed through
   // Item, and its result isn't kept.
   Item(new JObject{["id"]=q.Value<long>("id")==0?1:q.Value<long>("id"),["revision"]=1,["entity"]=q.Value<string>("entity"),["state"]="draft",["number"]="",
    ["createdBy"]=q.Value<int>("expectedActorUserId"),["approvedBy"]=0,["parentId"]=0,["payload"]=r["proposal"].DeepClone()});
  }
 }
}
