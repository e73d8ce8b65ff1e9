/*
 * Validates center finance payloads: bank statement imports and their reconciliation matches,
 * billing policies, packages, enrollment billing inputs, usage id lists and program/period
 * sources. It also holds the billing decision for a single attendance. Bank checks build in
 * layers: BankInput validates the raw rows, BankSource recomputes totals and hashes from those
 * rows, and BankMatch ties one match to a row of the approved statement item. BankMatches,
 * BankBalance, BankReconciledBalance, BankReceipt and BankPreview all build on those. Static
 * arrays fix the read action names, the entity kinds, the accepted payload keys and the export and
 * report column orders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static partial class CenterFinanceContract
{
    internal static readonly string[] Reads = { "center_finance_options", "center_finance_page", "center_finance_get", "center_finance_history",
        "center_finance_preview", "center_finance_status", "center_finance_report", "center_finance_export" };
    /// <summary>
    /// Seventeen entity kinds. Like Reads, this array is internal, so other code can test names
    /// against it.
    /// </summary>
    internal static readonly string[] Entities = { "charge", "payment", "refund", "invoice", "tax_profile", "concession", "billing_policy", "package",
        "usage", "bank_statement", "credit_note", "refund_correction", "package_closure", "contract_closure", "staff_rate", "staff_accrual", "staff_payout" };
    /// <summary>
    /// Ordinal comparison makes lookups case-sensitive, which is why camelCase and snake_case
    /// spellings such as "childId" and "child_id" are listed separately.
    /// </summary>
    private static readonly HashSet<string> SafeKeys = new(StringComparer.Ordinal)
    {
        "absentBillable", "absentConsumes", "accountHash", "accrualIds", "accruals", "active", "address",
        "agreedAmount", "allocated", "allocation", "allocationId", "allocations", "allowDateDifference",
        "allowReferenceDifference", "amount", "annexes", "announcedBillable", "announcedConsumes", "approvedAtUtc",
        "approvedBy", "archived", "attendanceStatus", "available", "balance", "bankAccount", "bankLineCount",
        "bankRow", "basisReference", "basisSha256", "billableUnits", "billingKey", "billingPolicyId", "bookingId",
        "bookingRevision", "calculation", "category", "charge", "chargeAllocations", "chargeBalance", "chargeId",
        "chargeIds", "chargeNumber", "chargeRevision", "charges", "childId", "childName", "childRevision",
        "child_id", "city", "closureId", "code", "command", "concession", "concessionId", "consumedUnits",
        "contract", "contractId", "contractUsed", "correctionId", "createdAtUtc", "createdBy",
        "creditMinor", "creditNoteId", "credited", "currency", "date", "debitMinor", "description",
        "details", "direction", "discount", "dueDate", "email", "endDate", "endTime", "end_date", "enrollment",
        "enrollmentId", "entity", "eventId", "expectedChargeRevision", "expectedContractRevision",
        "expectedInvoiceRevision", "expectedLocationRevision", "expectedPackageRevision", "expectedRecordRevision",
        "expectedRefundRevision", "fields", "fileSha256", "forfeitRemaining", "free", "frequency", "from",
        "fundsPaid", "fundsReceived", "gross", "grossBase", "holderName", "id", "initialUnits", "input",
        "installments", "invoice", "invoiceId", "issuedAtUtc", "issuedOn", "issuerAddress", "issuerName", "item",
        "kind", "lineId", "lines", "makeup", "makeupEventId", "makeupMode", "match", "matchId", "matchedCreditMinor",
        "matchedDebitMinor", "matchedLineCount", "matches", "method", "minutes", "mode", "model", "name", "net",
        "noFundsMoved", "number", "originalUsage", "outstanding", "outstandingNetMinor", "package",
        "packageClosures", "packageId", "packageUnits", "parentId", "parentRevision", "payable", "payer",
        "payerId", "payerName", "payload", "payment", "paymentBalance", "paymentId", "paymentNumber",
        "paymentRevision", "period", "periodEnd", "periodId", "periodName", "periodStart", "phone", "policy",
        "presentBillable", "presentConsumes", "price", "priceBasis", "priceId", "program", "programId",
        "programName", "program_id", "purchase", "purchaseChargeId", "quantity", "rateBps", "reason", "record",
        "recordId", "recordKind", "recordNumber", "recordRevision", "recoverable", "recovered", "reference",
        "referenceHash", "referenceScheme", "refund", "refundId", "refunded",
        "registration", "remainingUnits", "reportHash", "reportRevision", "returnedPaymentId", "returnedRefund",
        "reversedBy", "revision", "rows", "serviceFrom", "serviceUntil", "source", "sourceBookingId",
        "sourceEventId", "staff", "staffId", "staffRate", "staffRateId", "startDate", "startTime",
        "start_date", "state", "statementKey", "statementReference", "status", "supersedesId", "tax", "taxNumber",
        "taxProfile", "taxProfileId", "term", "termId", "terms", "title", "total", "transactionId",
        "unit", "unitCapacity", "unitGross", "units", "until", "usageIds", "usages", "usedUnits", "validFrom",
        "validUntil", "year"
    };
    /// <summary>
    /// Column order of the export rows; amounts appear under a single amount_mkd column.
    /// </summary>
    private static readonly string[] ExportColumns = { "event_id", "record_id", "revision", "entity", "state", "number", "command", "actor_id", "actor_role",
        "created_at_utc", "amount_mkd", "payer_id", "reason", "snapshot_sha256" };
    private static readonly string[] LocationFieldKeys = { "recordId", "locationId", "expectedRecordRevision", "expectedLocationRevision", "basisReference", "basisSha256" };
    internal static readonly string[] ReportMeasures = { "chargedGross", "chargeAllocated", "chargeCredited", "chargeOutstanding", "invoicedGross", "invoicedNet", "invoicedTax",
        "creditedGross", "creditedNet", "creditedTax", "receivedGross", "receiptAllocated", "receiptAvailable", "refundPaid",
        "staffAccrued", "staffPayable", "staffPaid" };
    /// <summary>
    /// Thirteen fixed columns, then the 17 ReportMeasures, then sourceSha256, for 31 columns in
    /// total. ReportMeasures is declared above this field, so static initialization fills it first;
    /// moving it below would make Concat receive null.
    /// </summary>
    private static readonly string[] ReportColumns = new[] { "recordId", "revision", "part", "entity", "state", "number", "date", "programId", "programName",
        "periodId", "periodName", "locationId", "locationBasis" }.Concat(ReportMeasures).Append("sourceSha256").ToArray();

    /// <summary>
    /// Canonicalizes an account number: NFKC, upper case, then whitespace, dots, slashes and
    /// hyphens are stripped. For example, " mk07 300.0000-0001" becomes "MK0730000000001". The
    /// length rule of 1 to 80 applies after stripping.
    /// </summary>
    private static string BankAccount(string s)
    {
        var t = Regex.Replace(s.Normalize(NormalizationForm.FormKC).ToUpperInvariant(), @"[\s./-]", "");
        int n = t.Length; Check(n >= 1 && n <= 80); return t;
    }
    /// <summary>
    /// Unlike BankAccount, this only trims the ends, so inner spaces and punctuation still count
    /// when references are compared.
    /// </summary>
    private static string BankReference(string s) => s.Trim().Normalize(NormalizationForm.FormKC).ToUpperInvariant();

    /// <summary>
    /// Validates a raw bank statement input: exactly the six keys, a from/until range that is not
    /// inverted, and 1 to 1000 rows.
    /// </summary>
    private static void BankInput(JObject f)
    {
        Exact(f, "bankAccount", "statementReference", "fileSha256", "from", "until", "rows"); BankAccount(S(f, "bankAccount", 80, false)); S(f, "statementReference", 120, false); Digest(f, "fileSha256");
        string start = Date(f, "from"), end = Date(f, "until");
        Check(string.CompareOrdinal(start, end) <= 0 && f["rows"] is JArray candidate && candidate.Count is >= 1 and <= 1000);
        JArray rows = (JArray)f["rows"]!;
        // previous starts at 0, so lineIds must rise strictly from the first row on; ids holds
        // normalized transaction ids.
        long previous = 0; var ids = new HashSet<string>(StringComparer.Ordinal);
        foreach (JToken token in rows)
        {
            Check(token is JObject); JObject r = (JObject)token; Exact(r, "lineId", "transactionId", "date", "direction", "amount", "reference");
            // Transaction ids must be unique after BankReference, so "ab-1" and " AB-1 " collide
            // and are rejected.
            long line = N(r, "lineId", 1, int.MaxValue); Check(line > previous && ids.Add(BankReference(S(r, "transactionId", 120, false)))); previous = line;
            string d = Date(r, "date");
            // Each row date must fall inside from..until inclusive, compared ordinally as strings,
            // and its direction must be "credit" or "debit".
            Check(string.CompareOrdinal(d, start) >= 0 && string.CompareOrdinal(d, end) <= 0 && S(r, "direction", 8, false) is "credit" or "debit");
            Money(S(r, "amount", 12, false), false); S(r, "reference", 120, true);
        }
    }

    /// <summary>
    /// Casts payload.input and its rows without checks, so the input must already have passed
    /// BankInput.
    /// </summary>
    private static void BankSource(JObject payload)
    {
        JObject input = (JObject)payload["input"]!; IEnumerable<JObject> rows = ((JArray)input["rows"]!).OfType<JObject>();
        // The stored credit total must equal the sum of Money over all credit rows; for example,
        // rows parsing to 5000 and 2500 require creditMinor 7500.
        Check(N(payload, "creditMinor", 0, 99999999999000) == rows.Where(r => r.Value<string>("direction") == "credit").Sum(r => Money(r.Value<string>("amount")!, false)));
        Check(N(payload, "debitMinor", 0, 99999999999000) == rows.Where(r => r.Value<string>("direction") == "debit").Sum(r => Money(r.Value<string>("amount")!, false)));
        // Convert.ToHexString gives upper-case hex and the comparison is exact, so the stored
        // digest must be in that form to match.
        Check(Digest(payload, "accountHash") == Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(BankAccount(input.Value<string>("bankAccount")!)))));
        // The statement key hashes the canonical account and the normalized reference joined by a
        // newline, so the same reference on another account gives a different key.
        Check(Digest(payload, "statementKey") == Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(
            BankAccount(input.Value<string>("bankAccount")!) + "\n" + BankReference(input.Value<string>("statementReference")!)))));
    }

    /// <summary>
    /// Validates one match against the statement item: a credit line pairs with a payment record
    /// and a debit line with a refund record.
    /// </summary>
    private static JObject BankMatch(JObject match, JObject item)
    {
        long id = N(match, "id", 1, long.MaxValue), line = N(match, "lineId", 1, int.MaxValue), recordId = N(match, "recordId", 1, long.MaxValue), revision = N(match, "recordRevision", 1, int.MaxValue);
        S(match, "recordNumber", 80, false); string dir = S(match, "direction", 8, false);
        Check(S(match, "recordKind", 20, false) == (dir == "credit" ? "payment" : "refund") && dir is "credit" or "debit");
        long amount = Money(S(match, "amount", 12, false), false);
        long creator = N(match, "createdBy", 1, int.MaxValue), reverser = N(match, "reversedBy", 0, int.MaxValue);
        // A match counts as active exactly when reversedBy is 0; an inactive match must name the
        // user who reversed it.
        Check(B(match, "active") ? reverser == 0 : reverser > 0);
        // lineIds are unique in a valid statement, so SingleOrDefault finds at most one row; a
        // missing row fails the null check that follows.
        JObject row = ((JArray)item["payload"]!["input"]!["rows"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("lineId") == line)!;
        Check(row is not null && row.Value<string>("direction") == dir && Money(row.Value<string>("amount")!, false) == amount);
        // The returned object is built by Keep from these eleven keys.
        return Keep(match, "id", "lineId", "recordId", "recordRevision", "recordNumber", "recordKind", "amount", "direction", "active", "createdBy", "reversedBy");
    }

    /// <summary>
    /// Validates the current match list: up to 1000 entries, every one active.
    /// </summary>
    private static JArray BankMatches(JArray matches, JObject item)
    {
        Check(matches.Count <= 1000); var result = new JArray(); var ids = new HashSet<long>(); var lines = new HashSet<long>(); var records = new HashSet<long>();
        foreach (JToken t in matches)
        {
            // The three sets make matching one-to-one: no match id, bank line or record may appear
            // twice.
            Check(t is JObject); JObject m = BankMatch((JObject)t, item); Check(m.Value<bool>("active") && ids.Add(m.Value<long>("id")) && lines.Add(m.Value<long>("lineId")) && records.Add(m.Value<long>("recordId"))); result.Add(m);
        }
        return result;
    }

    /// <summary>
    /// Validates the reconciliation balance against the statement and copies its six figures into
    /// result.
    /// </summary>
    private static void BankBalance(JObject balance, JObject item, JObject result)
    {
        // matchedLineCount is bounded by bankLineCount, which must equal the real row count.
        long lines = N(balance, "bankLineCount", 1, 1000), matched = N(balance, "matchedLineCount", 0, lines);
        Check(lines == ((JArray)item["payload"]!["input"]!["rows"]!).Count);
        foreach (string key in new[] { "creditMinor", "debitMinor" }) Check(N(balance, key, 0, 99999999999000) == item["payload"]!.Value<long>(key));
        // If any line is matched, the matched amounts must sum above zero; matchedLineCount 2 with
        // both matched totals at 0 fails.
        Check(N(balance, "matchedCreditMinor", 0, balance.Value<long>("creditMinor")) + N(balance, "matchedDebitMinor", 0, balance.Value<long>("debitMinor")) > 0 || matched == 0);
        foreach (string key in new[] { "bankLineCount", "matchedLineCount", "creditMinor", "debitMinor", "matchedCreditMinor", "matchedDebitMinor" }) result[key] = balance[key]!.DeepClone();
    }

    /// <summary>
    /// Validates the response to a match or unmatch command on an approved bank statement.
    /// </summary>
    private static void BankReceipt(JObject q, JObject r, JObject item)
    {
        Check(item.Value<string>("entity") == "bank_statement" && item.Value<string>("state") == "approved" && r["details"] is JObject && r["matches"] is JArray);
        JObject details = (JObject)r["details"]!; Check(details["match"] is JObject && details["input"] is JObject);
        string command = r.Value<string>("command")!; JObject input = InputFields(command, (JObject)details["input"]!);
        JObject match = BankMatch((JObject)details["match"]!, item); JArray matches = BankMatches((JArray)r["matches"]!, item); long actor = r.Value<long>("actorUserId");
        // The command decides the expected state: "match" needs an active match, and any other
        // command needs a reversed one.
        Check(match.Value<bool>("active") == (command == "match"));
        if (command == "match")
        {
            // A new match must be created by the acting user, on the requested line and record at
            // the expected revision, and must appear unchanged in the current list.
            Check(match.Value<long>("createdBy") == actor && match.Value<long>("lineId") == input.Value<long>("lineId") && match.Value<long>("recordId") == input.Value<long>("recordId") && match.Value<int>("recordRevision") == input.Value<int>("expectedRecordRevision"));
            Check(matches.OfType<JObject>().Any(m => JToken.DeepEquals(m, match)));
        }
        else
        {
            // Unmatching requires an Owner or Direktor actor, who must be recorded as the
            // reverser; the reversed id must equal matchId and be absent from the current list.
            Check(r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor && match.Value<long>("reversedBy") == actor && match.Value<long>("id") == input.Value<long>("matchId") && !matches.OfType<JObject>().Any(m => m.Value<long>("id") == match.Value<long>("id")));
        }
        // For a save action, the input echoed in details must equal the submitted fields exactly.
        if (q.Value<string>("action") == "center_finance_save") Check(JToken.DeepEquals(input, q["fields"]));
    }

    /// <summary>
    /// The balance must agree with the active matches. For example, two credit matches of 5000 and
    /// 2500 plus one debit of 1000 require a count of 3, matched credit 7500 and matched debit
    /// 1000.
    /// </summary>
    private static void BankReconciledBalance(JObject balance, JArray matches) => Check(
        balance.Value<long>("matchedLineCount") == matches.Count
        && balance.Value<long>("matchedCreditMinor") == matches.OfType<JObject>().Where(m => m.Value<string>("direction") == "credit").Sum(m => Money(m.Value<string>("amount")!, false))
        && balance.Value<long>("matchedDebitMinor") == matches.OfType<JObject>().Where(m => m.Value<string>("direction") == "debit").Sum(m => Money(m.Value<string>("amount")!, false)));

    /// <summary>
    /// Validates a preview of a proposed match or unmatch before it is saved.
    /// </summary>
    private static void BankPreview(JObject q, JObject r)
    {
        Check(r["item"] is JObject && r["proposal"] is JObject); JObject item = Item((JObject)r["item"]!); Check(item.Value<long>("id") == q.Value<long>("id") && item.Value<string>("entity") == "bank_statement" && item.Value<string>("state") == "approved");
        JObject proposal = (JObject)r["proposal"]!; Check(JToken.DeepEquals(proposal["input"], q["fields"]) && proposal["matches"] is JArray); var matches = BankMatches((JArray)proposal["matches"]!, item); JObject f = (JObject)q["fields"]!;
        // An unmatch proposal only needs the target match to be present in the current list.
        if (q.Value<string>("command") == "unmatch")
        {
            Check(proposal["match"] is JObject); JObject match = BankMatch((JObject)proposal["match"]!, item); Check(match.Value<long>("id") == f.Value<long>("matchId") && matches.OfType<JObject>().Any(m => JToken.DeepEquals(m, match))); return;
        }
        Check(proposal["record"] is JObject && proposal["bankRow"] is JObject); JObject record = Item((JObject)proposal["record"]!);
        // A line that is absent from the statement raises AlmanacValueException(false) directly.
        JObject bank = ((JArray)item["payload"]!["input"]!["rows"]!).OfType<JObject>().SingleOrDefault(row => row.Value<long>("lineId") == f.Value<long>("lineId")) ?? throw new AlmanacValueException(false);
        // The record must be posted, at the revision the caller expects, and of the kind the line
        // direction requires.
        Check(JToken.DeepEquals(bank, proposal["bankRow"]) && record.Value<long>("id") == f.Value<long>("recordId") && record.Value<int>("revision") == f.Value<int>("expectedRecordRevision") && record.Value<string>("state") == "posted" && record.Value<string>("entity") == (bank.Value<string>("direction") == "credit" ? "payment" : "refund"));
        // The paired record must be a bank payment on the same canonical account as the statement
        // and for the same amount.
        JObject payment = (JObject)record["payload"]!["input"]!; Check(payment.Value<string>("method") == "bank" && BankAccount(payment.Value<string>("bankAccount")!) == BankAccount(item["payload"]!["input"]!.Value<string>("bankAccount")!) && Money(payment.Value<string>("amount")!, false) == Money(bank.Value<string>("amount")!, false));
        // Neither the bank line nor the record may already belong to a match.
        Check(!matches.OfType<JObject>().Any(m => m.Value<long>("lineId") == f.Value<long>("lineId") || m.Value<long>("recordId") == record.Value<long>("id")));
        Check(f.Value<bool>("allowDateDifference") || payment.Value<string>("date") == bank.Value<string>("date"));
        // The record's reference is compared with the bank row's transactionId, not with its
        // reference field.
        Check(f.Value<bool>("allowReferenceDifference") || BankReference(payment.Value<string>("reference")!) == BankReference(bank.Value<string>("transactionId")!));
        // Allowing a date or reference mismatch requires the expected actor role to be Owner or
        // Direktor.
        if (f.Value<bool>("allowDateDifference") || f.Value<bool>("allowReferenceDifference")) Check(q.Value<int>("expectedActorRole") is (int)User_Role.Owner or (int)User_Role.Direktor);
    }

    /// <summary>
    /// Validates a billing policy with exactly thirteen keys and returns a deep clone, so the
    /// caller's copy is detached from f.
    /// </summary>
    internal static JObject BillingPolicyFields(JObject f)
    {
        Exact(f, "code", "programId", "validFrom", "validUntil", "presentBillable", "absentBillable", "announcedBillable", "presentConsumes", "absentConsumes", "announcedConsumes", "makeupMode", "basisReference", "basisSha256");
        // The code must start with an upper-case letter or digit, followed by upper-case letters,
        // digits or _ . / -, for example "TERM_A/2"; "abc" and "_X" fail.
        Check(Regex.IsMatch(S(f, "code", 80, false), @"^[A-Z0-9][A-Z0-9_./-]{0,79}$", RegexOptions.CultureInvariant));
        N(f, "programId", 1, long.MaxValue); Check(string.CompareOrdinal(Date(f, "validFrom"), Date(f, "validUntil")) <= 0);
        foreach (string field in new[] { "presentBillable", "absentBillable", "announcedBillable", "presentConsumes", "absentConsumes", "announcedConsumes" }) B(f, field);
        string mode = S(f, "makeupMode", 32, false); Check(mode is "same_as_regular" or "free_if_original_consumed");
        S(f, "basisReference", 250, false); Digest(f, "basisSha256"); return (JObject)f.DeepClone();
    }

    /// <summary>
    /// Returns 0/1 flags, not money: whether the attendance is billable and whether it consumes a
    /// package unit.
    /// </summary>
    internal static (long Amount, long Consumption) BillingDecision(JObject fields, string attendance, bool cancelled, bool makeup, long originalConsumed, bool hasPackage)
    {
        BillingPolicyFields(fields); Check(originalConsumed is 0 or 1);
        // Cancellation is checked before attendance, so a cancelled entry returns (0, 0) whatever
        // its attendance string.
        if (cancelled) return (0, 0);
        Check(attendance is "present" or "absent" or "announced");
        // For example, a makeup under free_if_original_consumed with originalConsumed 1 returns
        // (0, 0); under same_as_regular it falls through to the normal rules.
        if (makeup && fields.Value<string>("makeupMode") == "free_if_original_consumed" && originalConsumed > 0) return (0, 0);
        // The attendance value picks the flag by name, e.g. "absent" reads absentBillable; absent
        // and absentConsumes true without a package gives (1, 0).
        long amount = fields.Value<bool>(attendance + "Billable") ? 1 : 0;
        long consumption = hasPackage && fields.Value<bool>(attendance + "Consumes") ? 1 : 0;
        return (amount, consumption);
    }

    /// <summary>
    /// Accepts three shapes: a billing policy, a package, or the enrollment billing link with
    /// payer, enrollment, term, policy and package ids.
    /// </summary>
    private static void BillingInput(string kind, JObject f)
    {
        if (kind == "billing_policy") { BillingPolicyFields(f); return; }
        if (kind == "package")
        {
            Exact(f, "purchaseChargeId", "validFrom", "validUntil"); N(f, "purchaseChargeId", 1, long.MaxValue); Check(string.CompareOrdinal(Date(f, "validFrom"), Date(f, "validUntil")) <= 0); return;
        }
        Exact(f, "payerId", "enrollmentId", "termId", "billingPolicyId", "packageId");
        // packageId may be 0, while the other four ids must be at least 1.
        foreach (string field in new[] { "payerId", "enrollmentId", "termId", "billingPolicyId" }) N(f, field, 1, long.MaxValue); N(f, "packageId", 0, long.MaxValue);
    }

    /// <summary>
    /// Requires 1 to 100 integer ids in strictly ascending order; starting from 0 makes them all
    /// positive and rules out duplicates, so [3, 7, 9] passes and [3, 3] fails.
    /// </summary>
    private static void UsageIds(JArray ids)
    {
        Check(ids.Count is >= 1 and <= 100); long previous = 0;
        foreach (JToken token in ids) { Check(token.Type == JTokenType.Integer && token.Value<long>() > previous); previous = token.Value<long>(); }
    }

    /// <summary>
    /// Checks the program and period behind an input: the ids match, neither is archived, and the
    /// period name equals the program's year.
    /// </summary>
    private static void ProgramPeriodSource(JObject source, JObject input)
    {
        Check(source["program"] is JObject && source["period"] is JObject); JObject p = (JObject)source["program"]!, period = (JObject)source["period"]!;
        Check(N(p, "id", 1, long.MaxValue) == input.Value<long>("programId") && S(p, "state", 20, false) != "archived"); N(p, "revision", 1, int.MaxValue);
        Check(N(period, "id", 1, long.MaxValue) == N(p, "periodId", 1, long.MaxValue) && B(period, "archived") is false && S(period, "name", 150, false) == S(p, "year", 150, false)); N(period, "revision", 1, int.MaxValue);
        // Period dates are optional; an empty value skips its bound, while a present one must be a
        // valid wire date.
        string start = S(period, "startDate", 10, true), end = S(period, "endDate", 10, true);
        // validFrom may not come before the period start, and validUntil may not run past the
        // period end.
        Check(start.Length == 0 || (AlmanacValues.TryWireDate(start, out _) && string.CompareOrdinal(input.Value<string>("validFrom")!, start) >= 0));
        Check(end.Length == 0 || (AlmanacValues.TryWireDate(end, out _) && string.CompareOrdinal(input.Value<string>("validUntil")!, end) <= 0));
    }
}
