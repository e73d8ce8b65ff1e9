/*
 * Validates finance requests and stored finance records before they are used. ValidateInput checks
 * an incoming request against a key allowlist that widens per action, plus role and command rules.
 * Item checks one stored record's state, approval fields, payload totals and source snapshots,
 * then returns a copy whose payload is filtered through Strip. Source and DiscountLine call Item
 * again on nested tax profile and concession records, so nested records meet the same rules. Each
 * rule is a Check call on a boolean condition.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac
{
    internal static partial class CenterFinanceContract
    {
        private static void DiscountLine(JObject line, long gross, long payer)
        {
            long full = checked(Money(S(line, "unitGross", 12), true) * line.Value<long>("quantity"));
            long discount = line.ContainsKey("discount") ? Money(S(line, "discount", 12), true) : 0L;
            // grossBase is optional; when it is absent, the line's own gross must already equal
            // the undiscounted full amount.
            Check((line.ContainsKey("grossBase") ? Money(S(line, "grossBase", 12), true) : gross) == full && gross + discount == full);
            // A line with no discount and no concession needs no further checks; any nonzero
            // discount must be backed by a concession.
            if (discount == 0L && (line["concession"] == null || line["concession"].Type == JTokenType.Null)) return;
            Check(line["concession"] is JObject && line["concession"].Value<string>("entity") == "concession");
            // The concession is validated as a full record by Item, so its own state, payload and
            // source rules apply before its input is read.
            JObject approved = Item((JObject)line["concession"]);
            Check(approved.Value<string>("state") == "approved");
            JObject input = (JObject)approved["payload"]["input"];
            // Dates are compared as ordinal strings, which orders them correctly only while both
            // sides share one fixed-width date layout.
            Check(input.Value<long>("payerId") == payer &&
                string.CompareOrdinal(line.Value<string>("serviceFrom"), input.Value<string>("validFrom")) >= 0 &&
                string.CompareOrdinal(line.Value<string>("serviceUntil"), input.Value<string>("validUntil")) <= 0);
            // The discount is recomputed from the undiscounted amount and the concession input, so
            // a stored discount that disagrees with the concession is rejected.
            Check(ConcessionDiscount(full, input) == discount);
        }

        /// <summary>
        /// Every action accepts the four base keys; each action branch adds the keys it reads and
        /// validates them, and the last line rejects any property outside that set.
        /// </summary>
        internal static void ValidateInput(JObject q)
        {
            Check(Handles(q));
            InstitutionId.Read(S(q, "companyGuid", 36));
            N(q, "expectedActorUserId", 1, int.MaxValue);
            // The allowed role range assumes the enum values from Owner through Manager are
            // contiguous.
            long role = N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Manager);
            string action = S(q, "action", 40);
            HashSet<string> keys = new HashSet<string>(new[] { "companyGuid", "action", "expectedActorUserId", "expectedActorRole" });
            if (action == "center_finance_save" || action == "center_finance_status"){ keys.Add("requestId"); Uuid(q); }
            // center_finance_history matches both this branch and the next, so it needs both id
            // and beforeId.
            if(action=="center_finance_get"||action=="center_finance_history"){ keys.Add("id"); N(q,"id",1,long.MaxValue); }
            if(action=="center_finance_history"||action=="center_finance_page"){ keys.Add("beforeId"); N(q,"beforeId",0,long.MaxValue); }
            // Reports and exports are limited to the Owner and Direktor roles; a programId or
            // periodId of 0 is accepted.
            if(action=="center_finance_report"){ keys.UnionWith(new[]{"from","until","programId","periodId"}); Check(role is (int)User_Role.Owner or (int)User_Role.Direktor); N(q,"programId",0,long.MaxValue); N(q,"periodId",0,long.MaxValue); ExportRange(q.Value<string>("from"),q.Value<string>("until")); }
            if(action=="center_finance_export"){ keys.UnionWith(new[]{"from","until"}); Check(role is (int)User_Role.Owner or (int)User_Role.Direktor); ExportRange(q.Value<string>("from"),q.Value<string>("until")); }
            if(action=="center_finance_page"){
                keys.UnionWith(new[]{"entity","state"});
                Check(Entities.Contains(S(q,"entity",20)));
                if(StaffEntity(q.Value<string>("entity"))) Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
                Check(S(q,"state",20) is "all" or "draft" or "issued" or "posted" or "voided" or "approved" or "withdrawn" or "cancelled");
            }
            if(action=="center_finance_save"||action=="center_finance_preview"){
                keys.UnionWith(new[]{"entity","id","command"});
                string entity=S(q,"entity",20); Check(Entities.Contains(entity));
                if(StaffEntity(entity)) Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
                string command=S(q,"command",20); long id=N(q,"id",0,long.MaxValue);
                // create must use id 0, and every other command must name an existing id greater
                // than 0.
                Check(command=="create"?id==0:id>0);
                Check(command is "create" or "update" or "refund" or "issue" or "match" or "approve" or "reverse" or "unmatch" or "withdraw" or "allocate" or "recover_refund");
                if(action=="center_finance_preview") Check(command is "create" or "update" or "refund" or "allocate" or "reverse" or "unmatch" or "match" or "recover_refund");
                if(command is "create" or "update" or "refund" or "allocate" or "reverse" or "unmatch" or "match" or "recover_refund"){
                    keys.Add("fields"); Check(q["fields"] is JObject);
                    // Money-movement commands validate fields by the command's own rules, and the
                    // rest by the entity's. Refund records cannot be created or updated directly.
                    InputFields(command is "allocate" or "reverse" or "refund" or "match" or "unmatch" or "recover_refund" ? command : entity,(JObject)q["fields"]); Check(!(command is "create" or "update") || entity != "refund");
                }
                if(action=="center_finance_save"){
                    keys.UnionWith(new[]{"expectedCenterFinanceVersion","expectedRevision","expectedScope","reason","confirmed"});
                    // Only center finance version 1 is accepted.
                    Check(N(q,"expectedCenterFinanceVersion",1,long.MaxValue)==1);
                    // A new record has revision 0; every later command must state the revision the
                    // caller expects.
                    long revision=N(q,"expectedRevision",0,int.MaxValue - 1); Check(command=="create"?revision==0:revision>0);
                    Digest(q,"expectedScope"); S(q,"reason",1000); bool confirmed=B(q,"confirmed");
                    // Every command except create and update needs confirmed set to true.
                    Check((command is "create" or "update") || confirmed);
                    if(command is "issue" or "approve" or "reverse" or "refund" or "unmatch" or "recover_refund") Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
                    if(command is "match" or "unmatch") Check(entity=="bank_statement");
                    // A Manager may match only when neither tolerance flag is true in the fields.
                    if(command=="match" && role==(int)User_Role.Manager) Check(!q["fields"].Value<bool>("allowDateDifference") && !q["fields"].Value<bool>("allowReferenceDifference"));
                    if(command=="approve") Check(entity is "tax_profile" or "concession" or "staff_rate" or "billing_policy" or "bank_statement" or "package" or "usage");
                    if(command=="issue") Check(entity is "charge" or "payment" or "invoice" or "credit_note" or "refund_correction" or "package_closure" or "contract_closure" or "staff_accrual" or "staff_payout");
                    // The second Check on this line does not depend on the if: recover_refund is
                    // accepted only on refund records.
                    if(command is "allocate" or "reverse" or "refund") Check(entity=="payment"); Check(command!="recover_refund"||entity=="refund");
                }
            }
            // Unknown keys fail here, including keys that belong to a different action.
            Check(q.Properties().All(p=>keys.Contains(p.Name)));
        }

        /// <summary>
        /// Copies a token, keeping only object properties named in SafeKeys. Nesting deeper than 20
        /// levels, arrays over 1000 items and strings over 12000 characters are rejected.
        /// </summary>
        private static JToken Strip(JToken token,int depth=0){
            Check(depth<=20); if(token==null)return null;
            if(token is JObject o){JObject c=new JObject();foreach(JProperty p in o.Properties().Where(p=>SafeKeys.Contains(p.Name)))c[p.Name]=Strip(p.Value,depth+1);return c;}
            // Only string, integer, boolean and null scalars pass, so floats, dates and other
            // token types are rejected.
            if(token is JArray a){Check(a.Count<=1000);return new JArray(a.Select(t=>Strip(t,depth+1)));}Check(token.Type is JTokenType.String or JTokenType.Integer or JTokenType.Boolean or JTokenType.Null);if(token.Type==JTokenType.String)Check(token.Value<string>().Length<=12000);return token.DeepClone();
        }

        /// <summary>
        /// Returns a reduced copy of the record: the listed top-level keys plus a payload passed
        /// through Strip.
        /// </summary>
        private static JObject Item(JObject o)
        {
            N(o,"id",1,long.MaxValue);N(o,"revision",1,int.MaxValue);string e=S(o,"entity",20);Check(Entities.Contains(e));
            string state=S(o,"state",20);Check(state is "draft" or "withdrawn" or "cancelled" or "issued" or "posted" or "voided" or "approved");
            // The state must match the entity family: documents go draft, withdrawn, issued or
            // cancelled; payments post or void; refunds exist only as posted or voided;
            // policy-like records become approved; any other entity must be posted.
            Check(e is "charge" or "invoice" or "credit_note" or "refund_correction" or "package_closure" or "contract_closure" or "staff_accrual"
                ?state is "draft" or "withdrawn" or "issued" or "cancelled"
                :e is "payment" or "staff_payout"?state is "draft" or "withdrawn" or "posted" or "voided"
                :e=="refund"?state is "posted" or "voided"
                :e is "package" or "tax_profile" or "concession" or "staff_rate" or "billing_policy" or "bank_statement" or "usage"?state is "draft" or "withdrawn" or "approved"
                :state=="posted");
            S(o,"number",80,true);N(o,"createdBy",1,int.MaxValue);long approved=N(o,"approvedBy",0,int.MaxValue);N(o,"parentId",0,long.MaxValue);
            // A draft carries no approver and an empty number.
            if(state=="draft")Check(approved==0&&o.Value<string>("number")=="");
            // Each finalised state needs an approver and a non-blank number. Withdrawn records
            // skip both checks.
            if(state is "issued" or "posted" or "approved" or "cancelled" or "voided")Check(approved>0&&!string.IsNullOrWhiteSpace(o.Value<string>("number")));
            Check(o["payload"] is JObject);JObject p=(JObject)o["payload"];Money(S(p,"amount",12),true);
            if(state is "issued" or "posted" or "approved" or "cancelled" or "voided"){Date(p,"issuedOn");Check(DateTimeOffset.TryParse(S(p,"issuedAtUtc",40),CultureInfo.InvariantCulture,DateTimeStyles.None,out _));}
            Check(p["input"] is JObject); InputFields(e,(JObject)p["input"]);
            // These reference and policy records carry no money, so their amount must be exactly
            // "0.00".
            if(e is "tax_profile" or "concession" or "billing_policy" or "package" or "usage" or "bank_statement") Check(p.Value<string>("amount")=="0.00");
            // One to sixty installments must add up to the charge amount, and the stored schedule
            // must equal the one in the input.
            if(e=="charge"){JArray q=p["installments"] as JArray; Check(q!=null&&q.Count>=1&&q.Count<=60);long parts=0;foreach(JObject t in q.OfType<JObject>()){Date(t,"dueDate");parts=checked(parts+Money(S(t,"amount",12),true));}Check(parts==Money(p.Value<string>("amount"),true)&&JToken.DeepEquals(p["installments"],p["input"]["installments"]));}
            if(e=="invoice"){
                long net=Money(S(p,"net",12),true),tax=Money(S(p,"tax",12),true);Check(net+tax==Money(p.Value<string>("amount"),true));
                JArray q=p["lines"] as JArray; Check(q!=null&&q.Count>=1&&q.Count<=50);
                long sum=0L,lineNet=0L,lineTax=0L;HashSet<long> seen=new HashSet<long>();
                // Each line must name a distinct charge and satisfy net + tax = gross. The payer
                // id passed to DiscountLine falls back to 0 when the source has no payer.
                foreach(JToken token in (JArray)p["lines"]){Check(token is JObject);JObject l=(JObject)token;Check(seen.Add(N(l,"chargeId",1,long.MaxValue)));N(l,"chargeRevision",1,int.MaxValue);S(l,"chargeNumber",80);Date(l,"serviceFrom");Date(l,"serviceUntil");S(l,"description",150);N(l,"quantity",1,10000);long gross=Money(S(l,"gross",12),true),ln=Money(S(l,"net",12),true),lt=Money(S(l,"tax",12),true);Check(ln+lt==gross);DiscountLine(l,gross,p["source"]?["payer"]?.Value<long>("id")??0L);sum+=gross;lineNet+=ln;lineTax+=lt;}
                // Line totals must reproduce the invoice amount, net and tax exactly.
                Check(sum==Money(p.Value<string>("amount"),true)&&lineNet==net&&lineTax==tax);
            }
            Source(p,e,o.Value<long>("parentId"));
            JObject safe=Keep(o,"id","revision","entity","state","number","createdBy","approvedBy","parentId"),input=(JObject)Strip(p);
            // Strip must leave input unchanged, so any input property outside SafeKeys or of an
            // unsupported type rejects the record.
            Check(JToken.DeepEquals(input["input"],p["input"]));safe["payload"]=input;return safe;
        }

        /// <summary>
        /// Dispatches source checks by entity kind. Kinds without a dedicated handler fall through
        /// to shared payer checks and then kind-specific checks.
        /// </summary>
        private static void Source(JObject payload,string kind,long parent)
        {
            if(StaffEntity(kind)){StaffSource(payload,kind);return;}
            if(kind=="contract_closure"){ContractClosureSource(payload);return;}
            if(kind=="package_closure"){PackageClosureSource(payload);return;}
            if(kind=="refund_correction"){RefundCorrectionSource(payload);return;}
            if(kind=="credit_note"){CreditSource(payload);return;}
            if(kind=="bank_statement"){BankSource(payload);return;}
            // tax_profile needs no source. Every kind that reaches the payer checks must carry a
            // source object with a payer object.
            if(kind=="tax_profile")return;if(kind is "billing_policy" or "package" or "usage"){BillingSource(payload,kind);return;}Check(payload["source"] is JObject);JObject s=(JObject)payload["source"];Check(s["payer"] is JObject);
            // A superseded payer snapshot is accepted as well as an approved one.
            JObject payer=CenterPayerContract.Snapshot((JObject)s["payer"]);string st=payer.Value<string>("state");Check(st=="approved"||st=="superseded");JObject i=(JObject)payload["input"];
            if(kind is "charge" or "payment" or "concession") Check(payer.Value<long>("id")==i.Value<long>("payerId"));
            if(kind=="payment") RecoverySource(payload,parent);
            // Payment and refund amounts are compared with Money's second argument false, unlike
            // the true used elsewhere.
            if(kind is "payment" or "refund") Check(Money(payload.Value<string>("amount"),false)==Money(i.Value<string>("amount"),false));
            // The period must be the one the program points to, unarchived, and its name must
            // equal the program's year.
            if(kind=="concession"){Check(s["program"] is JObject && s["period"] is JObject);JObject p=(JObject)s["program"],x=(JObject)s["period"];Check(N(p,"id",1,long.MaxValue)==i.Value<long>("programId") && S(p,"state",20)!="archived");N(p,"revision",1,int.MaxValue);Check(N(x,"id",1,long.MaxValue)==N(p,"periodId",1,long.MaxValue) && !B(x,"archived") && S(x,"name",150)==S(p,"year",150));
 // Empty period dates leave that side of the concession window open; set dates must enclose
 // validFrom and validUntil.
 N(x,"revision",1,int.MaxValue);string f=S(x,"startDate",10,true),u=S(x,"endDate",10,true);Check(f.Length==0||AlmanacValues.TryWireDate(f,out _)&&string.CompareOrdinal(i.Value<string>("validFrom"),f)>=0);Check(u.Length==0||AlmanacValues.TryWireDate(u,out _)&&string.CompareOrdinal(i.Value<string>("validUntil"),u)<=0);}
            if(kind=="refund"){Check(N(s,"paymentId",1,long.MaxValue)==parent);N(s,"paymentRevision",1,int.MaxValue);S(s,"paymentNumber",80);}
            if(kind=="charge"){
                Check(s["price"] is JObject && s["enrollment"] is JObject && s["contract"] is JObject && s["program"] is JObject && s["period"] is JObject);
                JObject price=CenterPricingContract.Snapshot((JObject)s["price"]);string pst=price.Value<string>("state");Check(pst=="approved"||pst=="superseded");Check(price.Value<long>("id")==i.Value<long>("priceId"));
                // The undiscounted component amount is the price amount times quantity, with
                // overflow checked. For example, 4000 × 3 gives 12000 for the concession check.
                long componentGross=checked(Money(price["fields"].Value<string>("amount"),true)*i.Value<long>("quantity"));
                ChargeConcession(payload,s,i,componentGross);ChargeUsageSource(payload,s,i);
                JObject e=(JObject)s["enrollment"];N(e,"revision",1,int.MaxValue);Check(N(e,"id",1,long.MaxValue)==i.Value<long>("enrollmentId") && e["fields"] is JObject);JObject f=(JObject)e["fields"];
                // The enrollment must belong to the payer's child and to the price's program,
                // compared as invariant-culture strings.
                Check(S(f,"child_id",30)==payer["fields"].Value<long>("childId").ToString(CultureInfo.InvariantCulture));
                Check(S(f,"program_id",30)==price["fields"].Value<long>("programId").ToString(CultureInfo.InvariantCulture));
                JObject c=(JObject)s["contract"];Check(N(c,"id",1,long.MaxValue)==i.Value<long>("contractId") && N(c,"enrollmentId",1,long.MaxValue)==i.Value<long>("enrollmentId"));N(c,"revision",1,int.MaxValue);S(c,"number",80);
                // The service window must start on or after the contract start. An empty end_date
                // leaves the end open.
                Check(c["terms"] is JObject && c["annexes"] is JArray a && a.Count<=1000);JObject t=(JObject)c["terms"];string freq=S(t,"frequency",16);Check(freq is "monthly" or "total");string sf=i.Value<string>("serviceFrom"),su=i.Value<string>("serviceUntil");Check(string.CompareOrdinal(sf,Date(t,"start_date"))>=0);string end=S(t,"end_date",10,true);Check(end.Length==0||AlmanacValues.TryWireDate(end,out _)&&string.CompareOrdinal(su,end)<=0);
                Check(S(t,"child_id",30)==payer["fields"].Value<long>("childId").ToString(CultureInfo.InvariantCulture));
                // The terms amount must have at most two decimals and equal agreedAmount in minor
                // units. For example, "150.5" gives 15050 and passes, while "150.555" gives
                // 15055.5, which is not whole, so it fails.
                Check(decimal.TryParse(S(t,"amount",32),NumberStyles.AllowDecimalPoint,CultureInfo.InvariantCulture,out decimal terms)&&terms>=0&&decimal.Truncate(terms*100)==terms*100 && terms*100==Money(s.Value<string>("agreedAmount"),true));
                // The contract's used amount plus this charge must not exceed the agreed amount.
                long used=Money(S(s,"contractUsed",12),true),agreed=Money(S(s,"agreedAmount",12),true);Check(used+Money(payload.Value<string>("amount"),true)<=agreed);
                JObject p=(JObject)s["program"],x=(JObject)s["period"];Check(N(p,"id",1,long.MaxValue)==price["fields"].Value<long>("programId")&&N(x,"id",1,long.MaxValue)==price["fields"].Value<long>("periodId"));N(p,"revision",1,int.MaxValue);N(x,"revision",1,int.MaxValue);Check(!B(x,"archived"));
            }
            // Line charge ids, sorted, must equal input chargeIds in their stored order, so that
            // list must be ascending. Tax is taken out of the gross at rateBps, rounding away from
            // zero. For example, gross 12100 at 2100 bps gives 2100, and gross 1000 at 2000 bps
            // gives 166.67, rounded to 167.
            if(kind=="invoice"){Check(s["taxProfile"] is JObject);Check(s["taxProfile"].Value<string>("entity")=="tax_profile");JObject tax=Item((JObject)s["taxProfile"]);Check(tax.Value<string>("entity")=="tax_profile"&&tax.Value<string>("state")=="approved"&&tax.Value<long>("id")==i.Value<long>("taxProfileId"));int bps=tax["payload"]["input"].Value<int>("rateBps");var all=((JArray)payload["lines"]).OfType<JObject>().ToArray();Check(all.Select(l=>l.Value<long>("chargeId")).OrderBy(x=>x).SequenceEqual(((JArray)i["chargeIds"]).Values<long>()));foreach(JObject l in all){JToken t=l;long want=(long)decimal.Round((decimal)Money(t.Value<string>("gross"),true)*bps/(10000+bps),0,MidpointRounding.AwayFromZero);Check(Money(t.Value<string>("tax"),true)==want);}}
        }
    }
}
