/*
 * Validates finance records held as JSON objects. InputFields checks a submitted field set for
 * each record kind and returns a deep copy. BillingSource, ChargeUsageSource and ChargeConcession
 * check a stored record's source snapshots against its input and its derived amounts. Rules fail
 * through Check, which throws AlmanacValueException at the first false condition, so callers learn
 * only pass or fail. The readers N, S, B, Date and Digest each fetch one property, require its
 * exact JSON token type plus a range or shape, and return the value for later comparisons. Money
 * and ConcessionDiscount work in whole cents held as long.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac
{
internal static partial class CenterFinanceContract
{
static void BillingSource(JObject payload, string kind)
{
	// Both objects must be present before the casts below, or the casts would fail with an
	// unrelated exception instead of the validation error.
	Check(payload["source"] is JObject && payload["input"] is JObject);
	JObject source=(JObject)payload["source"], input=(JObject)payload["input"];
	// The amount must be the literal text "0.00", so a numeric zero or "0" is rejected.
	Check(payload.Value<string>("amount") == "0.00");
	// Billing policies are handed off whole. Package and usage records both continue with the
	// payer snapshot, which must be approved or superseded.
	if(kind == "billing_policy")
	{
		ProgramPeriodSource(source, input); return;
	}
	Check(source["payer"] is JObject);
	JObject payer=CenterPayerContract.Snapshot((JObject)source["payer"]);
	Check(payer.Value<string>("state") == "approved" || payer.Value<string>("state") == "superseded");
	if(kind == "package")
	{
		Check(source["purchase"] is JObject && source["purchase"].Value<string>("entity") == "charge");
		JObject purchase=Item((JObject)source["purchase"]);
		Check(purchase.Value<string>("state") == "issued" && purchase.Value<long>("id") == input.Value<long>("purchaseChargeId"));
		JObject purchaseInput=(JObject)purchase["payload"], priceFields=(JObject)purchaseInput["source"]["price"]["fields"];
		Check(priceFields.Value<string>("unit") == "package" && purchaseInput["input"]["usageIds"] == null);
		// checked makes an overflowing product throw instead of wrapping. For example, quantity 3
		// times packageUnits 10 gives 30, which must equal initialUnits (capped at 100000000).
		long units=checked(purchaseInput["input"].Value<long>("quantity")*priceFields.Value<long>("packageUnits"));
		Check(N(payload, "initialUnits", 1, 100000000)==units && JToken.DeepEquals(source["payer"], purchaseInput["source"]["payer"]));
		Check(N(source, "enrollmentId")==purchaseInput["input"].Value<long>("enrollmentId") && N(source, "programId")==priceFields.Value<long>("programId"));
		// The package's validity window must lie inside the purchase charge's service window.
		// Dates are compared ordinally as text.
		Check(string.CompareOrdinal(input.Value<string>("validFrom"), purchaseInput["input"].Value<string>("serviceFrom")) >= 0 && string.CompareOrdinal(input.Value<string>("validUntil"), purchaseInput["input"].Value<string>("serviceUntil")) <= 0);
		return;
	}
	// From here the record is a usage. It must point at the same payer as the snapshot and at an
	// approved billing policy with the input's id.
	Check(N(input, "payerId")==payer.Value<long>("id"));
	Check(source["policy"] is JObject && source["policy"].Value<string>("entity") == "billing_policy");
	JObject policy=Item((JObject)source["policy"]);
	Check(policy.Value<string>("state") == "approved" && policy.Value<long>("id")==input.Value<long>("billingPolicyId"));
	JObject policyInput=(JObject)policy["payload"]["input"];
	Check(source["term"] is JObject && source["enrollment"] is JObject);
	JObject term=(JObject)source["term"], enrollment=(JObject)source["enrollment"];
	Check(N(term, "id")==input.Value<long>("termId") && N(term, "programId")==policyInput.Value<long>("programId")); N(term, "revision", 1, int.MaxValue);
	Check(N(enrollment, "id")==input.Value<long>("enrollmentId")); N(enrollment, "revision", 1, int.MaxValue);
	Check(enrollment["fields"] is JObject); JObject fields=(JObject)enrollment["fields"];
	// Enrollment fields hold ids as strings, so the numeric ids are rendered with the invariant
	// culture for an exact text match.
	Check(S(fields, "child_id", 30)==payer["fields"].Value<long>("childId").ToString(CultureInfo.InvariantCulture) && S(fields, "program_id", 30)==term.Value<long>("programId").ToString(CultureInfo.InvariantCulture));
	string serviceDate=Date(term, "date");
	Check(string.CompareOrdinal(serviceDate, policyInput.Value<string>("validFrom")) >= 0 && string.CompareOrdinal(serviceDate, policyInput.Value<string>("validUntil")) <= 0);
	Check(string.CompareOrdinal(serviceDate, Date(fields, "start_date")) >= 0);
	// An empty end_date means no end. When present, it must be a valid date on or after the
	// service date.
	string end=S(fields, "end_date", 10, true); Check(end.Length==0 || (AlmanacValues.TryWireDate(end, out _) && string.CompareOrdinal(serviceDate, end) <= 0));
	Check(S(fields, "status", 20)=="active" || S(fields, "status", 20)=="withdrawn");
	N(source, "bookingId"); N(source, "bookingRevision", 1, int.MaxValue);
	string status=S(source, "attendanceStatus", 20); bool cancelled=status=="cancelled";
	Check(S(term, "status", 20)=="completed" || S(term, "status", 20)=="cancelled");
	// Attendance status decides the report rule. Cancelled attendance needs report revision 0 and
	// an empty hash. Any other status needs a completed term, revision 1 or more, and a
	// 64-character hex hash. So a cancelled term is only accepted together with cancelled
	// attendance.
	if(cancelled){ Check(N(source, "reportRevision", 0, int.MaxValue)==0 && S(source, "reportHash", 64, true)==""); }
	else{ Check(term.Value<string>("status")=="completed"); N(source, "reportRevision", 1, int.MaxValue); Digest(source, "reportHash"); }
	long packageId=N(input, "packageId", 0), used=N(source, "usedUnits", 0, 100000000), remaining=N(source, "remainingUnits", 0, 100000000);
	// packageId 0 means the usage is not drawn from a package. The package snapshot must then be
	// absent or null, and both unit counters must be zero.
	if(packageId==0){ Check(source["package"] == null || source["package"].Type==JTokenType.Null); Check(used==0 && remaining==0); }
	else{ Check(source["package"] is JObject && source["package"].Value<string>("entity") == "package"); JObject package=Item((JObject)source["package"]);
		Check(package.Value<string>("state") == "approved" && package.Value<long>("id")==packageId);
		Check(package["payload"]["source"]["payer"].Value<long>("id")==payer.Value<long>("id") && package["payload"]["source"].Value<long>("enrollmentId")==input.Value<long>("enrollmentId"));
		// The counters must add up to the package's initial units. For example, 30 initial units
		// with 12 used require 18 remaining.
		Check(used+remaining==package["payload"].Value<long>("initialUnits"));
		Check(string.CompareOrdinal(serviceDate, package["payload"]["input"].Value<string>("validFrom")) >= 0 && string.CompareOrdinal(serviceDate, package["payload"]["input"].Value<string>("validUntil")) <= 0); }
	// consumed stays 0 unless a makeup snapshot carries an originalUsage. originalUsage is only
	// allowed alongside makeup, and its consumedUnits is limited to 0 or 1.
	JObject makeup=source["makeup"] as JObject; long consumed=0;
	if(makeup==null){ Check(source["originalUsage"] == null || source["originalUsage"].Type==JTokenType.Null); }
	else{ N(makeup, "sourceBookingId"); N(makeup, "sourceEventId"); N(makeup, "makeupEventId");
		if(source["originalUsage"] is JObject original){ N(original, "id"); N(original, "revision", 1, int.MaxValue); consumed=N(original, "consumedUnits", 0, 1); }
		else Check(source["originalUsage"] == null || source["originalUsage"].Type==JTokenType.Null);
	}
	// BillingDecision supplies the expected billable units (Item1) and consumed units (Item2). The
	// payload must match both, and it cannot consume more than the package has remaining.
	var expected=BillingDecision(policyInput, status, cancelled, makeup!=null, consumed, packageId>0);
	Check(N(payload, "billableUnits", 0, 1)==expected.Item1 && N(payload, "consumedUnits", 0, 1)==expected.Item2 && expected.Item2 <= remaining);
}
/// <summary>
/// Without input usageIds, the charge must carry no usage snapshots. With them, snapshots must
/// match the ids one to one in the same order, and quantity must equal the list length.
/// </summary>
static void ChargeUsageSource(JObject payload, JObject source, JObject input)
{
	JArray wanted=input["usageIds"] as JArray;
	if(wanted==null){ Check(source["usages"] == null || source["usages"].Type==JTokenType.Null); return; }
	UsageIds(wanted); JArray rows=source["usages"] as JArray;
	Check(rows != null && rows.Count==wanted.Count); JArray snapshots=(JArray)source["usages"]; Check(input.Value<long>("quantity")==wanted.Count);
	for(int i=0; i<wanted.Count; i++)
	{
		Check(snapshots[i] is JObject && snapshots[i].Value<string>("entity")=="usage");
		JObject usage=Item((JObject)snapshots[i]), usagePayload=(JObject)usage["payload"];
		Check(usage.Value<long>("id")==wanted[i].Value<long>() && usage.Value<string>("state")=="approved");
		// Only usages outside any package, with exactly one billable unit and the charge's payer
		// and enrollment, can be billed this way.
		Check(usagePayload["input"].Value<long>("packageId")==0 && usagePayload.Value<long>("billableUnits")==1 && usagePayload["input"].Value<long>("payerId")==input.Value<long>("payerId") && usagePayload["input"].Value<long>("enrollmentId")==input.Value<long>("enrollmentId"));
		Check(usagePayload["source"]["term"].Value<long>("programId")==source["price"]["fields"].Value<long>("programId") && source["price"]["fields"].Value<string>("unit")=="session");
		string date=usagePayload["source"]["term"].Value<string>("date");
		// Each usage's term date must fall inside the charge's service window.
		Check(string.CompareOrdinal(date, input.Value<string>("serviceFrom")) >= 0 && string.CompareOrdinal(date, input.Value<string>("serviceUntil")) <= 0);
	}
}
internal static bool Handles(JObject q) { return Array.IndexOf(Reads, q.Value<string>("action")) >= 0 || q.Value<string>("action") == "center_finance_save"; }
static void Check(bool ok) { if(!ok) throw new AlmanacValueException(false); }
/// <summary>
/// The token must be a JSON integer, so "5" or 5.0 fails. The default minimum of 1 makes ids
/// positive; callers pass 0 to allow zero.
/// </summary>
static long N(JObject o, string k, long min=1, long max=long.MaxValue){ JToken v=o[k]; Check(v != null && v.Type==JTokenType.Integer); long n=o.Value<long>(k); Check(n >= min && n <= max); return n; }
/// <summary>
/// The string must be no longer than max, have no surrounding whitespace, and be non-empty unless
/// empty is true.
/// </summary>
static string S(JObject o, string k, int max, bool empty=false){ JToken v=o[k]; Check(v != null && v.Type==JTokenType.String); string s=o.Value<string>(k); Check(s.Length <= max && s==s.Trim() && (empty || s.Trim().Length > 0)); return s; }
static bool B(JObject o, string k){ JToken v=o[k]; Check(v != null && v.Type==JTokenType.Boolean); return o.Value<bool>(k); }
static string Date(JObject o, string k){ string s=S(o, k, 10); DateOnly d; Check(AlmanacValues.TryWireDate(s, out d)); return s; }
/// <summary>
/// Exactly 64 uppercase hex characters; lowercase is rejected.
/// </summary>
static string Digest(JObject o, string k){ string s=S(o, k, 64); Check(Regex.IsMatch(s, "^[A-F0-9]{64}$", RegexOptions.CultureInvariant)); return s; }
/// <summary>
/// Guid.ToString("D") prints lowercase, so the equality rejects uppercase or braced text and
/// accepts only the canonical hyphenated form. The all-zero guid is refused.
/// </summary>
static string Uuid(JObject o){ string s=S(o, "requestId", 36); Guid id; Check(Guid.TryParseExact(s, "D", out id) && id != Guid.Empty && s==id.ToString("D")); return s; }
/// <summary>
/// Copies only the named keys, deep-cloned. A key missing from o still appears with a null value.
/// </summary>
static JObject Keep(JObject o, params string[] keys){ return new JObject(keys.Select(k=>new JProperty(k, o[k]?.DeepClone()))); }
/// <summary>
/// NumberStyles.None rejects signs, whitespace and separators. The lower bound is 1, or 0 when
/// optional.
/// </summary>
internal static long Reference(string text, bool optional=false){ long id; Check(long.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, out id) && id>=(optional?0:1)); return id; }
/// <summary>
/// Returns cents; for example "12.34" becomes 1234. The pattern needs exactly two decimals and
/// allows no leading zeros. zero=false also rejects "0.00".
/// </summary>
internal static long Money(string s, bool zero=true){ Check(Regex.IsMatch(s, @"^(0|[1-9][0-9]{0,8})\.[0-9]{2}$", RegexOptions.CultureInvariant)); decimal d=decimal.Parse(s, CultureInfo.InvariantCulture); Check(d <= 999999999.99m && (zero ? d>=0 : d>0)); return (long)(d*100m); }
/// <summary>
/// The exception filter retries with zero allowed only when zero is true. Otherwise the first
/// failure propagates.
/// </summary>
internal static string Amount(string text, bool zero=false){ try{ return CenterPricingContract.InputAmount(text, false); } catch(AlmanacValueException) when (zero){ return CenterPricingContract.InputAmount(text, true); } }
/// <summary>
/// With distinct keys, the property count plus the membership test require exactly the listed
/// names, no more and no fewer.
/// </summary>
static void Exact(JObject f, params string[] keys){ Check(f.Properties().Count()==keys.Length && f.Properties().All(p=>keys.Contains(p.Name))); }
/// <summary>
/// Validates f for the given kind, or delegates to a per-kind validator. An unknown kind throws. On
/// success it returns a deep copy, so later changes to f don't reach the result.
/// </summary>
internal static JObject InputFields(string kind, JObject f)
{
	if(kind=="charge")
	{
		List<string> keys=new List<string>{ "payerId", "enrollmentId", "contractId", "priceId", "quantity", "serviceFrom", "serviceUntil", "dueDate", "billingKey", "installments" };
		// concessionId and usageIds are optional. Each is added to the allowed set only when
		// present, so Exact still rejects any other extra key.
		if(f.ContainsKey("concessionId")) keys.Add("concessionId");
		if(f.ContainsKey("usageIds")) keys.Add("usageIds");
		Exact(f, keys.ToArray());
		// concessionId may be 0, which ChargeConcession reads as no concession.
		if(f.ContainsKey("concessionId")) N(f, "concessionId", 0);
		if(f.ContainsKey("usageIds")) { Check(f["usageIds"] is JArray); UsageIds((JArray)f["usageIds"]); }
		foreach(string k in new[]{"payerId","enrollmentId","contractId","priceId"}) N(f, k);
		N(f, "quantity", 1, 10000);
		// The service window may be a single day, since from equal to until passes.
		Check(string.CompareOrdinal(Date(f, "serviceFrom"), Date(f, "serviceUntil"))<=0); Date(f, "dueDate");
		Check(Regex.IsMatch(S(f, "billingKey", 80), "^[A-Z0-9][A-Z0-9_./-]{0,79}$", RegexOptions.CultureInvariant));
		// previous starts empty, so the first installment date passes the ordering test.
		JArray rows=f["installments"] as JArray; Check(rows!=null && rows.Count>=1 && rows.Count<=60); string previous="";
		// Installment dates must be non-decreasing and none may be after the charge dueDate.
		// Amounts may be 0.00 here.
		foreach(JToken row in (JArray)f["installments"]){ Check(row is JObject); JObject i=(JObject)row; Exact(i, "dueDate", "amount"); string d=Date(i, "dueDate"); Check(string.CompareOrdinal(d, previous)>=0 && string.CompareOrdinal(d, f.Value<string>("dueDate"))<=0); previous=d; Money(S(i, "amount", 12), true); }
		// The last installment must fall exactly on the charge dueDate.
		Check(previous == f.Value<string>("dueDate"));
	}
	else if(kind=="payment" || kind=="refund")
	{
		// Refunds carry no payerId.
		if(kind=="payment"){ Exact(f, "payerId", "date", "amount", "method", "bankAccount", "reference"); N(f, "payerId"); }
		else Exact(f, "date", "amount", "method", "bankAccount", "reference");
		// Bank payments need a bank account; cash payments must leave it empty.
		Date(f, "date"); Money(S(f, "amount", 12), false); string method=S(f, "method", 16), bank=S(f, "bankAccount", 80, true); S(f, "reference", 120); Check(method=="bank" || method=="cash"); Check(method=="bank" ? bank.Length>0 : bank.Length==0);
	}
	else if(kind=="invoice")
	{
		Exact(f, "taxProfileId", "chargeIds", "dueDate"); N(f, "taxProfileId"); Date(f, "dueDate");
		// Charge ids must be strictly increasing, and previous starting at 0 forces them positive.
		// This rules out duplicates, e.g. [3,7,9] passes and [3,3] fails.
		JArray rows=f["chargeIds"] as JArray; Check(rows!=null && rows.Count>=1 && rows.Count<=50); HashSet<long> ids=new HashSet<long>(); long previous=0;
		foreach(JToken row in (JArray)f["chargeIds"]){ Check(row.Type==JTokenType.Integer && row.Value<long>()>previous && ids.Add(row.Value<long>())); previous=row.Value<long>(); }
	}
	else if(kind=="billing_policy" || kind=="package" || kind=="usage") BillingInput(kind, f);
	else if(StaffEntity(kind)) StaffInput(kind, f);
	else if(kind=="contract_closure") ContractClosureInput(f);
	else if(kind=="package_closure") PackageClosureInput(f);
	else if(kind=="recover_refund") RecoveryInput(f);
	else if(kind=="refund_correction") RefundCorrectionInput(f);
	else if(kind=="credit_note") CreditInput(f);
	else if(kind=="bank_statement") BankInput(f);
	else if(kind=="match") { Exact(f, "lineId", "recordId", "expectedRecordRevision", "allowDateDifference", "allowReferenceDifference"); N(f, "lineId", 1, int.MaxValue); N(f, "recordId"); N(f, "expectedRecordRevision", 1, int.MaxValue); B(f, "allowDateDifference"); B(f, "allowReferenceDifference"); }
	else if(kind=="unmatch") { Exact(f, "matchId"); N(f, "matchId"); }
	else if(kind=="concession") ConcessionFields(f);
	else if(kind=="tax_profile")
	{
		Exact(f, "issuerName", "issuerAddress", "registration", "taxNumber", "bankAccount", "mode", "rateBps", "basisReference", "basisSha256", "priceBasis");
		foreach(string k in new[]{"issuerName","issuerAddress","basisReference"}) S(f, k, 250); foreach(string k in new[]{"registration","taxNumber","bankAccount"}) S(f, k, 80);
		// rateBps is in basis points (10000 is 100%). Only taxable mode takes a non-zero rate, and
		// priceBasis must be "gross".
		Digest(f, "basisSha256"); Check(S(f, "priceBasis", 10)=="gross"); string mode=S(f, "mode", 20); long rate=N(f, "rateBps", 0, 10000); Check(mode=="taxable"||mode=="exempt"||mode=="not_registered"); Check(mode=="taxable" ? rate>0 : rate==0);
	}
	else if(kind=="allocate") { Exact(f, "chargeId", "expectedChargeRevision", "amount"); N(f, "chargeId"); N(f, "expectedChargeRevision", 1, int.MaxValue - 1); Money(S(f, "amount", 12), false); }
	else if(kind=="reverse") { Exact(f, "allocationId"); N(f, "allocationId"); }
	else throw new AlmanacValueException(false);
	return (JObject)f.DeepClone();
}
internal static JObject ConcessionFields(JObject f)
{
	// percent needs a rate and no amount, fixed needs an amount and no rate, and full needs
	// neither. Waiver is the only category allowed to use full.
	Exact(f, "code", "payerId", "programId", "category", "calculation", "rateBps", "amount", "validFrom", "validUntil", "basisReference", "basisSha256");
	Check(Regex.IsMatch(S(f, "code", 80), "^[A-Z0-9][A-Z0-9_./-]{0,79}$", RegexOptions.CultureInvariant));
	N(f, "payerId"); N(f, "programId"); string category=S(f, "category", 24), calc=S(f, "calculation", 16);
	long rate=N(f, "rateBps", 0, 10000), amount=Money(S(f, "amount", 12)); Check(category=="family_discount"||category=="scholarship"||category=="waiver"); Check(calc=="percent"||calc=="fixed"||calc=="full");
	Check(calc=="percent" ? rate>0 && amount==0 : calc=="fixed" ? rate==0 && amount>0 : rate==0 && amount==0); Check(category=="waiver" ? calc=="full" : calc!="full");
	Check(string.CompareOrdinal(Date(f,"validFrom"), Date(f,"validUntil"))<=0); S(f, "basisReference", 250); Digest(f, "basisSha256");
	return (JObject)f.DeepClone();
}
internal static long ConcessionDiscount(long gross, JObject fields)
{
	// gross is in cents, bounded to the largest value Money can produce.
	Check(gross>=0 && gross <= 99999999999L); JObject c=ConcessionFields(fields); string mode=c.Value<string>("calculation");
	// Percent rounds half away from zero. For example, gross 12345 at 1250 bps is 1543.125, which
	// gives 1543.
	long discount=mode=="full" ? gross : mode=="fixed" ? Money(c.Value<string>("amount")) : (long)decimal.Round(gross*(decimal)c.Value<long>("rateBps")/10000m, 0, MidpointRounding.AwayFromZero);
	// A fixed discount larger than gross fails here instead of going negative.
	Check(discount <= gross); return discount;
}
static void ChargeConcession(JObject payload, JObject source, JObject input, long grossBase)
{
	// grossBase falls back to amount when absent. Either way it must equal the passed grossBase,
	// and amount plus discount must add up to it, e.g. 9000 + 1000 = 10000.
	long amount=Money(payload.Value<string>("amount")), discount=payload.ContainsKey("discount") ? Money(S(payload, "discount", 12)) : 0, currentGross=payload.ContainsKey("grossBase") ? Money(S(payload, "grossBase", 12)) : amount;
	Check(currentGross==grossBase && amount+discount==grossBase); long concessionId=input.Value<long?>("concessionId") ?? 0;
	// Without a concession, there must be no discount and no concession snapshot.
	if(concessionId==0){ Check(discount==0 && (source["concession"] == null || source["concession"].Type==JTokenType.Null)); return; }
	Check(source["concession"] is JObject && source["concession"].Value<string>("entity")=="concession"); JObject concession=Item((JObject)source["concession"]);
	Check(concession.Value<long>("id")==concessionId && concession.Value<string>("state")=="approved"); JObject fields=(JObject)concession["payload"]["input"];
	Check(fields.Value<long>("payerId")==input.Value<long>("payerId") && fields.Value<long>("programId")==source["price"]["fields"].Value<long>("programId"));
	// The concession's validity must cover the whole service window of the charge.
	Check(string.CompareOrdinal(input.Value<string>("serviceFrom"), fields.Value<string>("validFrom")) >= 0 && string.CompareOrdinal(input.Value<string>("serviceUntil"), fields.Value<string>("validUntil")) <= 0);
	// The stored discount must equal the discount recomputed from the approved concession's
	// fields.
	Check(ConcessionDiscount(grossBase, fields)==discount);
}
}
}
