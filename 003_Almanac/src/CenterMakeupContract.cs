/*
 * Checks requests and server responses for the center makeup actions against a fixed contract.
 * ValidateInput rejects a request whose action, fields or value ranges fall outside the allowed
 * shape. Validate repeats that request check, then verifies the response for the same action and
 * builds a new result object instead of returning the response. Small helpers read integers,
 * strings, digests, GUIDs and linked records, and each throws through Check on the first mismatch.
 * Validate turns any failure inside it into one AlmanacContractException that carries the caller's
 * uncertain flag.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using root;

namespace Almanac;
internal static class CenterMakeupContract
{
    /// <summary>
    /// Read-only actions. Together with center_makeup_save, these are the only actions Handles
    /// accepts and Validate dispatches on.
    /// </summary>
    internal static readonly string[] Reads =
    {
        "center_makeup_options", "center_makeup_source", "center_makeup_plan",
        "center_makeup_status", "center_makeup_history"
    };

    internal static bool Handles(JObject q)
        => Reads.Contains(q.Value<string>("action")) || q.Value<string>("action") == "center_makeup_save";

    /// <summary>
    /// Every failed rule in this class goes through here. Inside Validate, the resulting
    /// AlmanacValueException is caught and replaced by the contract exception.
    /// </summary>
    private static void Check(bool value)
    {
        if (!value) throw new AlmanacValueException(false);
    }

    /// <summary>
    /// The token must be a JSON integer, not a numeric string or a float, and must lie within the
    /// inclusive range. For example, "5" or 5.0 fails, and 0 fails under the default minimum of 1.
    /// </summary>
    private static long N(JObject o, string key, long min = 1, long max = long.MaxValue)
    {
        Check(o[key]?.Type == JTokenType.Integer);
        long value = o.Value<long>(key)!;
        Check(value >= min && value <= max);
        return value;
    }

    /// <summary>
    /// Rejects a missing or non-string token, an empty or whitespace-only value, and any value
    /// longer than max characters.
    /// </summary>
    private static string S(JObject o, string key, int max)
    {
        Check(o[key]?.Type == JTokenType.String);
        string value = o.Value<string>(key)!;
        Check(!string.IsNullOrWhiteSpace(value) && value.Length <= max);
        return value;
    }
    /// <summary>
    /// Produces 64 uppercase hex characters, which is the exact form Digest accepts.
    /// </summary>
    private static string Hash(string text)
        => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(text)));
    private static string Digest(JObject o, string key)
    {
        string value = S(o, key, 64);
        // Only uppercase hex is allowed, so a lowercase digest of the same bytes fails. This keeps
        // string comparison with Hash output exact.
        Check(value.Length == 64 && value.All(c => c is >= '0' and <= '9' or >= 'A' and <= 'F'));
        return value;
    }
    private static string Uuid(JObject o)
    {
        string value = S(o, "requestId", 36);
        // The value must be in canonical form. An all-zero GUID is rejected. The round-trip
        // comparison also rejects uppercase input, because ToString("D") yields lowercase, so
        // "A0..." parses but still fails.
        Check(Guid.TryParseExact(value, "D", out var id) && id != Guid.Empty && value == id.ToString("D"));
        return value;
    }
    /// <summary>
    /// Builds a new object with only the listed keys, in the listed order, holding deep copies.
    /// Later changes to the result therefore do not touch the source object.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys)
        => new(keys.Select(k => new JProperty(k, o[k]?.DeepClone())));
    private static HashSet<long> Selection(JObject o)
    {
        // Requires 1 to 250 entries. Each must be a positive integer, and Add returning false
        // rejects duplicates, so [5, 5] fails.
        Check(o["sourceBookingIds"] is JArray { Count: >= 1 and <= 250 });
        HashSet<long> result = [];
        foreach (JToken item in (JArray)o["sourceBookingIds"]!)
        {
            Check(item.Type == JTokenType.Integer && item.Value<long>() > 0 && result.Add(item.Value<long>()));
        }
        return result;
    }

    internal static void ValidateInput(JObject q)
    {
        Check(Handles(q));
        // companyGuid must be a string of at most 36 characters. It is handed to
        // InstitutionId.Read, and the result is not kept.
        InstitutionId.Read(S(q, "companyGuid", 36));
        N(q, "expectedActorUserId", max: int.MaxValue);
        // The role must lie numerically between the Owner and Manager enum values, inclusive.
        N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Manager);
        // Collects the property names allowed for this action. Required ones are already enforced
        // by the N, S and Uuid calls, and the final check rejects everything else.
        HashSet<string> keys = ["companyGuid", "action", "expectedActorUserId", "expectedActorRole"];
        string action = q.Value<string>("action")!;
        if (action == "center_makeup_options")
        {
            keys.UnionWith(["page", "state"]);
            N(q, "page", 0, 10000);
            string state = S(q, "state", 16);
            Check(state is "pending" or "all");
        }
        else if (action == "center_makeup_status")
        {
            keys.Add("requestId");
            Uuid(q);
        }
        else
        {
            keys.Add("sourceEventId");
            N(q, "sourceEventId");
            if (action == "center_makeup_history")
            {
                keys.Add("beforeId");
                N(q, "beforeId", 0);
            }
            else if (action != "center_makeup_source")
            {
                // Only plan and save reach this branch. Both name a target term and a booking
                // selection.
                keys.UnionWith(["targetTermId", "sourceBookingIds"]);
                N(q, "targetTermId");
                HashSet<long> selected = Selection(q);
                if (action == "center_makeup_save")
                {
                    keys.UnionWith([
                        "requestId", "expectedCenterMakeupVersion", "expectedPlanHash",
                        "expectedAffectedCount", "reason"]);
                    Uuid(q);
                    Check(AlmanacContract.Supports(q, "expectedCenterMakeupVersion"));
                    Digest(q, "expectedPlanHash");
                    // The stated count must equal the number of distinct selected ids. For
                    // example, three booking ids require expectedAffectedCount 3.
                    Check(N(q, "expectedAffectedCount", 1, 250) == selected.Count);
                    S(q, "reason", 1000);
                }
            }
        }
        // Any unexpected property, including one valid only for another action, fails the request.
        Check(q.Properties().All(p => keys.Contains(p.Name)));
    }

    /// <summary>
    /// Confirms that the response echoes the requested action, institution, actor id and actor
    /// role, and reports canWrite as a boolean. The trimmed copy it returns is the base of every
    /// result.
    /// </summary>
    private static JObject Header(JObject q, JObject r, string action)
    {
        Check(AlmanacContract.Supports(r, "centerMakeupVersion") && r.Value<string>("action") == action);
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid")!);
        Check(N(r, "actorUserId", max: int.MaxValue) == q.Value<long>("expectedActorUserId") &&
            N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager) == q.Value<long>("expectedActorRole") &&
            r["canWrite"]?.Type == JTokenType.Boolean);
        return Keep(r, "centerMakeupVersion", "companyGuid", "actorUserId", "actorRole", "action", "canWrite");
    }

    /// <summary>
    /// A record needs a positive id, a revision of at least 1, the expected module name, one of
    /// three states, and a fields object.
    /// </summary>
    private static void Record(JObject r, string module)
    {
        N(r, "id");
        N(r, "revision", 1, int.MaxValue);
        bool ok = S(r, "module", 40) == module &&
            S(r, "state", 20) is "draft" or "final" or "archived" &&
            r["fields"] is JObject;
        Check(ok);
    }

    /// <summary>
    /// The field must be a string containing an integer. For example, "42" gives 42, while the
    /// number 42 or the string "0" fails.
    /// </summary>
    private static long Reference(JToken fields, string key)
    {
        Check(fields[key]?.Type == JTokenType.String &&
            long.TryParse(fields[key]!.Value<string>(), NumberStyles.Integer,
                CultureInfo.InvariantCulture, out long value));
        // This second parse runs only after TryParse has succeeded, so it cannot throw.
        long parsed = long.Parse(fields[key]!.Value<string>()!, NumberStyles.Integer, CultureInfo.InvariantCulture);
        Check(parsed > 0);
        return parsed;
    }

    /// <summary>
    /// Checks a booking, enrollment and child chain. The booking must be a draft with status
    /// cancelled and point to the enrollment, which must point to the child, and neither of those
    /// may be archived. Returns the booking id, which callers use for duplicate and selection
    /// checks.
    /// </summary>
    private static long Pending(JObject r)
    {
        Check(r["booking"] is JObject && r["enrollment"] is JObject && r["child"] is JObject);
        JObject b = (JObject)r["booking"]!;
        JObject e = (JObject)r["enrollment"]!;
        JObject k = (JObject)r["child"]!;
        Record(b, "ec_bookings");
        Record(e, "ec_enrollments");
        Record(k, "ec_children");
        Check(b.Value<string>("state") == "draft" && e.Value<string>("state") != "archived" &&
            k.Value<string>("state") != "archived" && b["fields"]!.Value<string>("status") == "cancelled" &&
            Reference(b["fields"]!, "enrollment_id") == e.Value<long>("id") &&
            Reference(e["fields"]!, "child_id") == k.Value<long>("id"));
        return b.Value<long>("id");
    }

    /// <summary>
    /// When status is false, the receipt answers a save request and is matched against that
    /// request's fields. When true, it comes from a status lookup whose request carries only
    /// requestId, so only the structural rules apply.
    /// </summary>
    private static JObject Receipt(JObject q, JObject r, bool status)
    {
        JObject result = Header(q, r, "center_makeup_save");
        Check(Uuid(r) == q.Value<string>("requestId") &&
            S(r, "operation", 40) == "almanac.kindergarten");
        string digest = Digest(r, "requestHash");
        // The hash covers the fixed prefix plus the request in compact Newtonsoft form, including
        // its property order. The same data serialized in another order gives a different digest.
        if (!status) Check(digest == Hash("almanac.kindergarten\n" + q.ToString(Formatting.None)));
        N(r, "eventId");
        N(r, "sourceEventId");
        N(r, "targetTermId");
        Digest(r, "planHash");
        long affected = N(r, "affectedCount", 1, 250);
        Check(r.Value<string>("state") == "reserved" &&
            r.Value<string>("notificationState") == "pending" &&
            r.Value<string>("financialState") == "review_required" &&
            r["mappings"] is JArray m && m.Count == affected);
        if (!status)
        {
            Check(r.Value<long>("sourceEventId") == q.Value<long>("sourceEventId") &&
                r.Value<long>("targetTermId") == q.Value<long>("targetTermId") &&
                affected == q.Value<long>("expectedAffectedCount") &&
                r.Value<string>("planHash") == q.Value<string>("expectedPlanHash"));
        }
        HashSet<long> source = [];
        HashSet<long> target = [];
        JArray rows = [];
        foreach (JToken token in (JArray)r["mappings"]!)
        {
            Check(token is JObject);
            JObject row = (JObject)token;
            // Source ids and target ids must each be unique within the receipt.
            Check(source.Add(N(row, "sourceBookingId")) && target.Add(N(row, "targetBookingId")));
            N(row, "enrollmentId");
            Check(row.Value<string>("state") == "reserved");
            rows.Add(Keep(row, "sourceBookingId", "targetBookingId", "enrollmentId", "state"));
        }
        // In the status case, the selection comparison is skipped by short-circuiting. The status
        // request has no sourceBookingIds, so calling Selection there would fail.
        Check(!source.Overlaps(target) && (status || source.SetEquals(Selection(q))));
        foreach (string key in new[] {
            "requestId", "requestHash", "operation", "eventId", "sourceEventId", "targetTermId",
            "planHash", "affectedCount", "state", "notificationState", "financialState"})
        {
            // Every copied key was checked above, so the null-forgiving access holds.
            result[key] = r[key]!.DeepClone();
        }
        result["mappings"] = rows;
        return result;
    }

    /// <summary>
    /// The request is validated again, so a response is never accepted for a malformed request.
    /// Save responses are handled by Receipt alone, and the other actions build on Header.
    /// </summary>
    internal static JObject Validate(JObject q, JObject r, bool uncertain)
    {
        try
        {
            ValidateInput(q);
            string action = q.Value<string>("action")!;
            if (action == "center_makeup_save") return Receipt(q, r, false);
            JObject result = Header(q, r, action);
            if (action == "center_makeup_status")
            {
                Check(Uuid(r) == q.Value<string>("requestId"));
                string status = S(r, "status", 16);
                Check(status is "unknown" or "completed");
                result["requestId"] = q["requestId"]!.DeepClone();
                result["status"] = status;
                if (status == "completed")
                {
                    Check(r["receipt"] is JObject);
                    result["receipt"] = Receipt(q, (JObject)r["receipt"]!, true);
                }
                else
                {
                    // The receipt must be an explicit JSON null. An absent key yields no token,
                    // its Type is not Null, and the check fails.
                    Check(r["receipt"]?.Type == JTokenType.Null);
                    result["receipt"] = null;
                }
                return result;
            }
            if (action == "center_makeup_source")
            {
                Check(r["source"] is JObject);
                JObject source = (JObject)r["source"]!;
                Check(N(source, "sourceEventId") == q.Value<long>("sourceEventId") &&
                    source["sourceTerm"] is JObject && source["pending"] is JArray &&
                    source["allocations"] is JArray);
                Record((JObject)source["sourceTerm"]!, "ec_terms");
                Check(source["sourceTerm"]!.Value<string>("state") == "draft" &&
                    source["sourceTerm"]!["fields"]!.Value<string>("status") == "cancelled" &&
                    ((JArray)source["pending"]!).Count + ((JArray)source["allocations"]!).Count <= 250);
                HashSet<long> sourceIds = [];
                foreach (JToken token in (JArray)source["pending"]!)
                {
                    Check(token is JObject);
                    JObject row = (JObject)token;
                    // Each pending booking must be unique and belong to the cancelled source term.
                    Check(sourceIds.Add(Pending(row)) &&
                        Reference(row["booking"]!["fields"]!, "term_id") == source["sourceTerm"]!.Value<long>("id"));
                }
                HashSet<long> targetIds = [];
                foreach (JToken token in (JArray)source["allocations"]!)
                {
                    Check(token is JObject);
                    JObject allocation = (JObject)token;
                    // Allocation source ids share the set with pending bookings, so a booking
                    // cannot be both pending and allocated.
                    Check(sourceIds.Add(N(allocation, "sourceBookingId")) &&
                        targetIds.Add(N(allocation, "targetBookingId")));
                    N(allocation, "targetTermId");
                    N(allocation, "enrollmentId");
                    N(allocation, "makeupEventId");
                    N(allocation, "targetBookingRevision", 1, int.MaxValue);
                    bool ok = allocation.Value<string>("state") == "reserved" &&
                        allocation.Value<string>("targetBookingStatus") is "booked" or "cancelled" &&
                        allocation.Value<string>("targetTermStatus") is "scheduled" or "completed" or "cancelled";
                    Check(ok);
                }
                // No booking may appear as both a source and a target.
                Check(!sourceIds.Overlaps(targetIds));
                result["source"] = source.DeepClone();
                return result;
            }
            if (action == "center_makeup_plan")
            {
                Check(r["plan"] is JObject);
                JObject plan = (JObject)r["plan"]!;
                string planDigest = Digest(r, "planHash");
                // The digest is taken over the plan re-serialized by System.Text.Json, so it
                // matches only when computed over that same text form, not over Newtonsoft's.
                Check(planDigest == Hash(JsonNode.Parse(plan.ToString(Formatting.None))!.ToJsonString()));
                Check(N(plan, "sourceEventId") == q.Value<long>("sourceEventId") &&
                    plan["sourceTerm"] is JObject && plan["target"] is JObject &&
                    plan["selected"] is JArray && N(plan, "affectedCount", 1, 250) == ((JArray)plan["selected"]!).Count);
                Record((JObject)plan["sourceTerm"]!, "ec_terms");
                Record((JObject)plan["target"]!, "ec_terms");
                Check(plan["target"]!.Value<long>("id") == q.Value<long>("targetTermId"));
                N(plan, "targetRoomCapacity", 1, 10000);
                JToken sourceTerm = plan["sourceTerm"]!;
                JToken target = plan["target"]!;
                // The move must go from a cancelled draft term to a different, scheduled draft
                // term in the same program and year.
                Check(sourceTerm.Value<string>("state") == "draft" &&
                    sourceTerm["fields"]!.Value<string>("status") == "cancelled" &&
                    target.Value<string>("state") == "draft" &&
                    target["fields"]!.Value<string>("status") == "scheduled" &&
                    sourceTerm.Value<long>("id") != target.Value<long>("id") &&
                    Reference(sourceTerm["fields"]!, "program_id") == Reference(target["fields"]!, "program_id") &&
                    sourceTerm["fields"]!.Value<string>("year") == target["fields"]!.Value<string>("year"));
                HashSet<long> selected = [];
                foreach (JToken token in (JArray)plan["selected"]!)
                {
                    Check(token is JObject);
                    JObject row = (JObject)token;
                    Check(selected.Add(Pending(row)) &&
                        Reference(row["booking"]!["fields"]!, "term_id") == sourceTerm.Value<long>("id"));
                }
                // The plan must cover exactly the requested bookings, with none missing and none
                // extra.
                Check(selected.SetEquals(Selection(q)));
                result["planHash"] = planDigest;
                result["plan"] = plan.DeepClone();
                return result;
            }
            // The remaining actions are the paged lists options and history, with at most 25 items
            // per page.
            Check(r["items"] is JArray { Count: <= 25 } && r["hasMore"]?.Type == JTokenType.Boolean);
            bool hasMore = r.Value<bool>("hasMore");
            JArray rows = [];
            // Ids must fall strictly below the cursor. Options and a history beforeId of 0 start
            // from long.MaxValue. For example, beforeId 100 accepts 99, 80, 12 and rejects 99, 99.
            long lower = action == "center_makeup_options" || q.Value<long>("beforeId") == 0
                ? long.MaxValue : q.Value<long>("beforeId");
            foreach (JToken token in (JArray)r["items"]!)
            {
                Check(token is JObject);
                JObject row = (JObject)token;
                if (action == "center_makeup_options")
                {
                    long id = N(row, "sourceEventId");
                    Check(id < lower);
                    lower = id;
                    N(row, "sourceTermId");
                    // The pending count must equal the total minus the reserved count. For
                    // example, total 10 and reserved 4 require pendingCount 6. With state pending,
                    // the minimum is 1, so total 3 with reserved 3 fails.
                    long totalCount = N(row, "totalCount", 0, 250);
                    long reservedCount = N(row, "reservedCount", 0, totalCount);
                    Check(N(row, "pendingCount", q.Value<string>("state") == "all" ? 0 : 1, 250) ==
                        totalCount - reservedCount);
                    rows.Add(Keep(row, "sourceEventId", "sourceTermId", "pendingCount", "totalCount", "reservedCount"));
                }
                else
                {
                    long id = N(row, "id");
                    Check(id < lower);
                    lower = id;
                    long targetTermId = N(row, "targetTermId");
                    N(row, "actorUserId", max: int.MaxValue);
                    N(row, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager);
                    S(row, "reason", 1000);
                    // The timestamp must parse and carry a zero offset.
                    Check(row["payload"] is JObject &&
                        DateTimeOffset.TryParse(S(row, "createdAtUtc", 50),
                            CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTimeOffset at) &&
                        at.Offset == TimeSpan.Zero);
                    JObject payload = (JObject)row["payload"]!;
                    // Each history entry's plan must match the requested source event and name
                    // this row's target term.
                    Check(payload["mappings"] is JArray { Count: >= 1 and <= 250 } &&
                        payload["plan"] is JObject &&
                        payload["plan"]!.Value<long>("sourceEventId") == q.Value<long>("sourceEventId") &&
                        payload["plan"]!["target"]?.Value<long>("id") == targetTermId);
                    HashSet<long> sources = [];
                    HashSet<long> targets = [];
                    foreach (JToken mapping in (JArray)payload["mappings"]!)
                    {
                        Check(mapping is JObject);
                        JObject value = (JObject)mapping;
                        Check(sources.Add(N(value, "sourceBookingId")) &&
                            targets.Add(N(value, "targetBookingId")) &&
                            value.Value<string>("state") == "reserved");
                        N(value, "enrollmentId");
                    }
                    Check(!sources.Overlaps(targets));
                    // The whole row is copied once its checked parts pass.
                    rows.Add(row.DeepClone());
                }
            }
            // More pages can be reported only after a full page of 25 items.
            Check(!hasMore || rows.Count == 25);
            result["items"] = rows;
            result["hasMore"] = hasMore;
            if (action == "center_makeup_options")
            {
                Check(N(r, "page", 0, 10000) == q.Value<long>("page") &&
                    S(r, "state", 16) == q.Value<string>("state"));
                result["page"] = q["page"]!.DeepClone();
                result["state"] = q["state"]!.DeepClone();
            }
            else
            {
                // The cursor for the next page must be the last (smallest) id on this page when
                // more follow, and 0 otherwise. For example, hasMore with a last id of 40 requires
                // nextBeforeId 40.
                Check(N(r, "sourceEventId") == q.Value<long>("sourceEventId") &&
                    N(r, "nextBeforeId", 0) == (hasMore ? lower : 0));
                result["sourceEventId"] = q["sourceEventId"]!.DeepClone();
                result["nextBeforeId"] = r["nextBeforeId"]!.DeepClone();
            }
            return result;
        }
        catch
        {
            // Whatever failed in the try block, the caller receives this single exception, which
            // carries the uncertain flag.
            throw new AlmanacContractException(
                "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. "
                + "Освежете или побарајте усогласување на верзиите.",
                uncertain);
        }
    }
}
