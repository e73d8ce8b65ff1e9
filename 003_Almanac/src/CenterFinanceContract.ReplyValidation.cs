/*
 * Checks a server reply against the request that produced it and builds a fresh response object
 * holding only the accepted fields. Validate branches on the request's action: save replies go
 * straight to receipt checking, while every other action starts from a header built from request
 * and reply and then adds its own fields. Cross-field rules tie the reply to the request through
 * matching ids, revisions, entity, command, page order and the caller's expected role. The
 * contract-closure and credit-note helpers check an entity's input, its embedded source snapshot
 * and the charges a receipt reports as changed.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Numerics;
using root;

namespace Almanac;

internal static partial class CenterFinanceContract
{
    /// <summary>
    /// q is the request and r the reply. The result is a new object built from their fields, and
    /// uncertain is used only in the exception raised on failure.
    /// </summary>
    internal static JObject Validate(JObject q, JObject r, bool uncertain)
    {
        // Any exception in this block is replaced by AlmanacContractException carrying the
        // uncertain flag, whether it comes from a failed Check, a missing key or a bad cast. The
        // inner exception is not kept.
        try
        {
            // The request is checked first. A save reply is validated as a receipt and returned
            // before any header is built.
            ValidateInput(q); string action = q.Value<string>("action"); if (action == "center_finance_save") return Receipt(q, r); var h = Header(q, r, action);
            if (action == "center_finance_report") return Report(q, r, h, false);
            if (action == "center_finance_export") return Export(q, r, h);
            if (action == "center_finance_status")
            {
                // The reply must echo the request's uuid, and only the statuses completed and
                // unknown are accepted.
                Check(Uuid(q) == Uuid(r)); var s = S(r, "status", 16, false); Check(s is "completed" or "unknown"); h["requestId"] = r["requestId"].DeepClone(); h["status"] = s;
                if (s == "completed")
                {
                    // A completed request must carry a receipt, which is validated against the
                    // request. An unknown one must carry an explicit null receipt instead.
                    Check(r["receipt"] is JObject);
                    h["receipt"] = Receipt(q, (JObject)r["receipt"]);
                }
                else
                {
                    Check(r["receipt"]?.Type == JTokenType.Null);
                    h["receipt"] = JValue.CreateNull();
                }
                return h;
            }
            if (action == "center_finance_options")
            {
                // staffMembers defaults to an empty list. A non-empty list passes only when the
                // request expects an Owner or Direktor role, so any other role can receive at most
                // an empty list.
                h["staffMembers"] = new JArray(); if (r["staffMembers"] is JArray staff)
                {
                    Check(staff.Count <= 1000); foreach (var item in staff) { Check(item is JObject); var o = (JObject)item; N(o, "id", 1, long.MaxValue); N(o, "revision", 1, int.MaxValue); S(o, "name", 250, false); S(o, "state", 20, false); } var role = q.Value<int>("expectedActorRole"); Check(role is (int)User_Role.Owner or (int)User_Role.Direktor || staff.Count == 0); h["staffMembers"] = Strip(staff, 0);
                }
                // Each of these ten lists must be present as an array of at most 1000 entries,
                // unlike staffMembers, which may be absent.
                foreach (var key in new[] { "payers", "prices", "enrollments", "contracts", "taxProfiles", "concessions", "programs", "billingPolicies", "packages", "billingTerms" }) { var list = r[key] as JArray; Check(list is not null && list.Count <= 1000); h[key] = Strip(r[key], 0); } return h;
            }
            if (action == "center_finance_preview")
            {
                // Entity and command must echo the request. A nonzero request id needs an item
                // object back, while id zero needs an explicit null item.
                Check(S(r, "entity", 20, false) == q.Value<string>("entity") && S(r, "command", 20, false) == q.Value<string>("command") && r["proposal"] is JObject); Digest(r, "sourceScope"); Check((q.Value<long>("id") != 0 ? r["item"] is JObject : r["item"]?.Type == JTokenType.Null)); h["entity"] = r["entity"].DeepClone(); h["command"] = r["command"].DeepClone(); h["sourceScope"] = r["sourceScope"].DeepClone(); h["item"] = r["item"] is JObject item ? Item(item) : JValue.CreateNull(); h["proposal"] = Strip(r["proposal"], 0);
                // Each command family gets its own deeper check. Commands outside these groups get
                // only the checks above.
                var command = q.Value<string>("command"); if (command is "create" or "update") DraftPreview(q, r); command = q.Value<string>("command"); if (command is "allocate" or "reverse" or "refund") MoneyPreview(q, r); if (q.Value<string>("command") == "recover_refund") RecoveryPreview(q, r); command = q.Value<string>("command"); if (command is "match" or "unmatch") BankPreview(q, r); return h;
            }
            if (action is "center_finance_page" or "center_finance_history")
            {
                // previous starts at long.MaxValue so the first row passes the ordering test.
                // History replies must name the same record as the request.
                var rows = r["items"] as JArray; Check(rows is not null && rows.Count <= 50); var items = new JArray(); long previous = long.MaxValue; if (action == "center_finance_history") Check(N(r, "recordId", 1, long.MaxValue) == N(q, "id", 1, long.MaxValue));
                foreach (var item in (JArray)r["items"]!)
                {
                    // Ids must strictly descend and stay below beforeId when it is nonzero. For
                    // example, beforeId 100 accepts 90, 80, 70 but rejects 90, 90 or a first row
                    // of 100.
                    Check(item is JObject); var row = (JObject)item; long id = N(row, "id", 1, long.MaxValue); Check(id < previous && (q.Value<long>("beforeId") == 0 || id < q.Value<long>("beforeId"))); previous = id;
                    if (action == "center_finance_page")
                    {
                        // Page rows must have the requested entity and, unless the filter is
                        // "all", the requested state. Each row's balance is rebuilt together with
                        // its item.
                        var public_ = Item(row); Check(public_.Value<string>("entity") == q.Value<string>("entity") && (q.Value<string>("state") == "all" || public_.Value<string>("state") == q.Value<string>("state"))); Check(row["balance"] is JObject); public_["balance"] = Balance((JObject)row["balance"]!, public_, null); items.Add(public_);
                    }
                    else
                    {
                        // actorRole must lie numerically between Owner and Manager, and the
                        // timestamp must parse. The snapshot must be the requested record at the
                        // entry's own revision, and staff snapshots need an Owner or Direktor
                        // caller. Only the listed keys, snapshot and details are copied.
                        N(row, "revision", 1, int.MaxValue); N(row, "actorUserId", 1, int.MaxValue); N(row, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager); S(row, "command", 20, false); S(row, "reason", 1000, false); Check(DateTimeOffset.TryParse(S(row, "createdAtUtc", 40, false), CultureInfo.InvariantCulture, DateTimeStyles.None, out _)); Check(row["snapshot"] is JObject); var snapshot = Item((JObject)row["snapshot"]!); if (StaffEntity(snapshot.Value<string>("entity"))) { var role = q.Value<int>("expectedActorRole"); Check(role is (int)User_Role.Owner or (int)User_Role.Direktor); } Check(snapshot.Value<long>("id") == q.Value<long>("id") && snapshot.Value<int>("revision") == row.Value<int>("revision")); var audit = Keep(row, "id", "revision", "actorUserId", "actorRole", "command", "reason", "createdAtUtc"); audit["snapshot"] = snapshot; audit["details"] = Strip(row["details"], 0); items.Add(audit);
                    }
                }
                // hasMore may be true only on a full page of 50. nextBeforeId must equal the last
                // returned id, or 0 when empty, so 50 rows ending at id 12 need nextBeforeId 12.
                bool more = B(r, "hasMore"); Check(!more || items.Count == 50); Check(N(r, "nextBeforeId", 0, long.MaxValue) == (items.Count == 0 ? 0 : items.Last.Value<long>("id"))); h["items"] = items; h["hasMore"] = more; h["nextBeforeId"] = r["nextBeforeId"].DeepClone(); if (action == "center_finance_history") h["recordId"] = r["recordId"].DeepClone(); return h;
            }
            // Any other action is a single-record view with consistent flags. canIssue needs
            // canApprove and a draft whose source is valid and matches. canEdit needs canPrepare
            // and a draft. Allocate, reverse and refund need canPrepare on a posted payment, and
            // reverse or refund also need canApprove. Bank statements add matches and
            // canMatch/canUnmatch, which need an approved statement. canRecoverRefund is false
            // when absent and needs a posted refund with recoverable above zero. canApprove and
            // canPrepare are read but not copied out.
            Check(r["item"] is JObject && r["balance"] is JObject && r["allocations"] is JArray); var item_ = Item((JObject)r["item"]!); if (StaffEntity(item_.Value<string>("entity"))) { var role = q.Value<int>("expectedActorRole"); Check(role is (int)User_Role.Owner or (int)User_Role.Direktor); } Check(item_.Value<long>("id") == q.Value<long>("id")); var allocations = Allocations((JArray)r["allocations"]!, item_.Value<long>("id")); var balance = Balance((JObject)r["balance"]!, item_, allocations); if (item_.Value<string>("entity") == "refund_correction" && item_.Value<string>("state") == "issued") RefundCorrectionReverseView(r, item_); Digest(r, "sourceScope"); foreach (var key in new[] { "sourceValid", "sourceMatches", "canEdit", "canIssue", "canWithdraw", "canAllocate", "canReverse", "canRefund" }) B(r, key); S(r, "sourceErrorCode", 100, true); Check(!r.Value<bool>("canIssue") || (r.Value<bool>("canApprove") && item_.Value<string>("state") == "draft" && r.Value<bool>("sourceValid") && r.Value<bool>("sourceMatches"))); Check(!r.Value<bool>("canEdit") || (r.Value<bool>("canPrepare") && item_.Value<string>("state") == "draft")); foreach (var key in new[] { "canAllocate", "canReverse", "canRefund" }) Check(!r.Value<bool>(key) || (r.Value<bool>("canPrepare") && item_.Value<string>("entity") == "payment" && item_.Value<string>("state") == "posted")); Check(!r.Value<bool>("canReverse") && !r.Value<bool>("canRefund") || r.Value<bool>("canApprove")); foreach (var key in new[] { "sourceValid", "sourceMatches", "sourceScope", "sourceErrorCode", "canEdit", "canIssue", "canWithdraw", "canAllocate", "canReverse", "canRefund" }) h[key] = r[key].DeepClone(); if (item_.Value<string>("entity") == "bank_statement") { Check(r["matches"] is JArray); h["matches"] = BankMatches((JArray)r["matches"]!, item_); BankReconciledBalance((JObject)r["balance"]!, (JArray)h["matches"]!); foreach (var key in new[] { "canMatch", "canUnmatch" }) { B(r, key); Check(!r.Value<bool>(key) || (r.Value<bool>("canPrepare") && item_.Value<string>("state") == "approved")); h[key] = r[key].DeepClone(); } Check(!r.Value<bool>("canUnmatch") || r.Value<bool>("canApprove")); } bool recovery = r.ContainsKey("canRecoverRefund") && B(r, "canRecoverRefund"); Check(!recovery || (r.Value<bool>("canApprove") && item_.Value<string>("entity") == "refund" && item_.Value<string>("state") == "posted" && Money(balance.Value<string>("recoverable"), true) > 0)); h["canRecoverRefund"] = recovery; h["item"] = item_; h["balance"] = balance; h["allocations"] = allocations; h["proposal"] = Strip(r["proposal"], 0); return h;
        }
        catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
    }

    private static void ContractClosureInput(JObject f)
    {
        // A closure request names a contract at an expected revision, with a closure date, a basis
        // reference and its digest.
        Exact(f, "contractId", "expectedContractRevision", "date", "basisReference", "basisSha256");
        N(f, "contractId", 1, long.MaxValue);
        N(f, "expectedContractRevision", 1, int.MaxValue - 2);
        Date(f, "date");
        S(f, "basisReference", 250, false);
        Digest(f, "basisSha256");
    }

    private static void ContractClosureSource(JObject payload)
    {
        // The source must hold contract and enrollment objects and at most 1000 charges and
        // package closures. A closure's amount must be exactly "0.00".
        Check(payload["source"] is JObject && payload["source"]!["contract"] is JObject && payload["source"]!["enrollment"] is JObject &&
            payload["source"]!["charges"] is JArray { Count: <= 1000 } &&
            payload["source"]!["packageClosures"] is JArray { Count: <= 1000 } && payload.Value<string>("amount") == "0.00");
        var source = (JObject)payload["source"]!;
        var input = (JObject)payload["input"]!;
        var contractRow = (JObject)source["contract"]!;
        // The snapshot contract must be the one named in the input, at the expected revision.
        Check(N(contractRow, "id", 1, long.MaxValue) == input.Value<long>("contractId") && N(contractRow, "revision", 1, int.MaxValue - 2) == input.Value<int>("expectedContractRevision"));
        S(contractRow, "number", 80, false);
        var enrollmentRow = (JObject)source["enrollment"]!;
        // The enrollment must be the contract's own enrollment and must not be archived.
        Check(N(enrollmentRow, "id", 1, long.MaxValue) == N(contractRow, "enrollmentId", 1, long.MaxValue) && enrollmentRow["fields"] is JObject && S(enrollmentRow, "state", 20, false) != "archived");
        N(enrollmentRow, "revision", 1, int.MaxValue);
        var enrollment = (JObject)enrollmentRow["fields"]!;
        // Only active or withdrawn enrollments can close, and their end date must fall strictly
        // before the closure date. The ordinal string comparison orders correctly only when both
        // dates share one zero-padded, year-first form.
        string status = S(enrollment, "status", 20, false); Check(status is "active" or "withdrawn"); Check(string.CompareOrdinal(Date(enrollment, "end_date"), input.Value<string>("date")) < 0);
        var chargeIds = new HashSet<long>();
        foreach (JToken raw in (JArray)source["charges"]!)
        {
            Check(raw is JObject && raw.Value<string>("entity") == "charge" && raw["balance"] is JObject); JObject charge = Item((JObject)raw);
            // Each charge must be issued, appear once, belong to this contract and have nothing
            // outstanding.
            Check(chargeIds.Add(charge.Value<long>("id")) && charge.Value<string>("state") == "issued" && charge["payload"]!["input"]!.Value<long>("contractId") == contractRow.Value<long>("id"));
            Check(Money(Balance((JObject)raw["balance"]!, charge, null).Value<string>("outstanding"), true) == 0);
        }
        var ids = new HashSet<long>(); var packages = new HashSet<long>();
        foreach (JToken raw in (JArray)source["packageClosures"]!)
        {
            Check(raw is JObject); var p = (JObject)raw;
            // Package closures must be unique both by their own id and by package.
            Check(ids.Add(N(p, "id", 1, long.MaxValue)) && packages.Add(N(p, "packageId", 1, long.MaxValue)));
            N(p, "revision", 1, int.MaxValue); S(p, "number", 80, false);
        }
    }

    /// <summary>
    /// A closure changes charges when it is issued, or when it is withdrawn after approval
    /// (approvedBy positive). Withdrawing an unapproved closure has no effects.
    /// </summary>
    private static bool ContractClosureEffects(JObject item, string command) =>
        item.Value<string>("entity") == "contract_closure" && (command == "issue" || (command == "withdraw" && item.Value<long>("approvedBy") > 0));

    private static void ContractClosureReceipt(JObject r, JObject item, JArray effects)
    {
        bool withdraw = r.Value<string>("command") == "withdraw";
        // Only Owner or Direktor receipts are accepted. Withdraw must leave the closure cancelled,
        // and issue must leave it issued.
        Check(r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor && item.Value<string>("state") == (withdraw ? "cancelled" : "issued") && r["details"] is JObject);
        var details = (JObject)r["details"]!;
        Check(N(details, "closureId", 1, long.MaxValue) == item.Value<long>("id") && N(details, "contractId", 1, long.MaxValue) == item["payload"]!["input"]!.Value<long>("contractId"));
        var sources = ((JArray)item["payload"]!["source"]!["charges"]!).OfType<JObject>().ToArray();
        // There must be exactly one effect per source charge.
        Check(effects.Count == sources.Length);
        var affected = new HashSet<long>(); var eventIds = new HashSet<long>();
        foreach (JToken raw in effects)
        {
            // Each effect must match a source charge, with no charge id or eventId repeated.
            var effect = raw["item"]!; var source = sources.SingleOrDefault(x => x.Value<long>("id") == effect.Value<long>("id")); Check(source is not null && affected.Add(effect.Value<long>("id")) && eventIds.Add(N((JObject)raw, "eventId", 1, long.MaxValue)));
            // Charges stay issued with an unchanged payload. Revision rises by one on issue and by
            // two on withdraw, so source revision 3 must come back as 4 or 5.
            Check(effect.Value<string>("entity") == "charge" && effect.Value<string>("state") == "issued" && effect.Value<int>("revision") == source!.Value<int>("revision") + (withdraw ? 2 : 1) && JToken.DeepEquals(effect["payload"], source["payload"]));
        }
    }

    /// <summary>
    /// A credit-note request names an invoice at an expected revision, with a basis reference and
    /// its digest.
    /// </summary>
    private static void CreditInput(JObject f) { Exact(f, "invoiceId", "expectedInvoiceRevision", "basisReference", "basisSha256"); N(f, "invoiceId", 1, long.MaxValue); N(f, "expectedInvoiceRevision", 1, int.MaxValue - 2); S(f, "basisReference", 250, false); Digest(f, "basisSha256"); }
    private static void CreditSource(JObject payload)
    {
        // A credit note covers between 1 and 50 charges.
        Check(payload["source"] is JObject && payload["source"]!["invoice"] is JObject && payload["source"]!["charges"] is JArray { Count: >= 1 and <= 50 });
        var source = (JObject)payload["source"]!; var invoiceRow = (JObject)source["invoice"]!;
        Check(invoiceRow.Value<string>("entity") == "invoice"); var invoice = Item(invoiceRow);
        // The snapshot invoice must be issued and be the one named in the input, at the expected
        // revision.
        var input = (JObject)payload["input"]!; Check(invoice.Value<string>("state") == "issued" && invoice.Value<long>("id") == input.Value<long>("invoiceId") && invoice.Value<int>("revision") == input.Value<int>("expectedInvoiceRevision"));
        var invoicePayload = (JObject)invoice["payload"]!;
        // The credit must repeat the invoice's amount, net, tax and lines, and net plus tax must
        // equal the amount; for example, net 100.00 and tax 18.00 require 118.00.
        Check(Money(payload.Value<string>("amount"), false) == Money(invoicePayload.Value<string>("amount"), false) && Money(S(payload, "net", 12, false), true) + Money(S(payload, "tax", 12, false), true) == Money(payload.Value<string>("amount"), false) && JToken.DeepEquals(payload["lines"], invoicePayload["lines"]) && payload.Value<string>("net") == invoicePayload.Value<string>("net") && payload.Value<string>("tax") == invoicePayload.Value<string>("tax"));
        Check(JToken.DeepEquals(source["payer"], invoicePayload["source"]!["payer"])); var ids = new HashSet<long>();
        foreach (JToken raw in (JArray)source["charges"]!)
        {
            Check(raw is JObject && raw.Value<string>("entity") == "charge"); var charge = Item((JObject)raw);
            Check(charge.Value<string>("state") == "issued" && ids.Add(charge.Value<long>("id"))); N(charge, "revision", 1, int.MaxValue - 2);
            // SingleOrDefault throws if two invoice lines share a chargeId, so each charge must
            // have one line.
            var line = ((JArray)invoicePayload["lines"]!).OfType<JObject>().SingleOrDefault(l => l.Value<long>("chargeId") == charge.Value<long>("id"));
            // The charge amount must equal the line's gross as a string, and the charge's payer
            // must be the source payer.
            Check(line is not null && charge["payload"]!.Value<string>("amount") == line.Value<string>("gross") && charge["payload"]!["source"]!["payer"]!.Value<long>("id") == source["payer"]!.Value<long>("id"));
        }
        // Sorted charge ids must equal the invoice's chargeIds in order and count, so that list
        // must be ascending. For example, charges 7 and 3 match [3,7] but not [7,3].
        Check(ids.OrderBy(x => x).SequenceEqual(((JArray)invoicePayload["input"]!["chargeIds"]!).Values<long>()));
    }
    /// <summary>
    /// Same effect rule as for closures: issuing, or withdrawing an approved credit note, changes
    /// charges.
    /// </summary>
    private static bool CreditEffects(JObject item, string command) =>
        item.Value<string>("entity") == "credit_note" && (command == "issue" || (command == "withdraw" && item.Value<long>("approvedBy") > 0));
}
