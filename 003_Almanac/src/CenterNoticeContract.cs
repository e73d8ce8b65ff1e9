/*
 * Validates center notice requests before they are sent and the server's replies to them, and
 * turns each accepted reply into a new object that holds only whitelisted fields. ValidateInput
 * checks the request alone: the action, the actor role and the exact set of keys each action
 * allows. Validate runs ValidateInput, then Header for the shared actor and permission fields,
 * then a branch for the action. Writes and completed status lookups go through Receipt, and
 * previews and read items go through Public. All the small readers fail through Check, and
 * Validate turns any failure into one AlmanacContractException that carries the caller's uncertain
 * flag.
 */
namespace Almanac;

using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

internal static class CenterNoticeContract {
    internal static readonly string[] Reads = ["center_notice_options", "center_notice_preview", "center_notice_read", "center_notice_status", "center_notice_history", "center_notice_recipients"];
    internal static readonly string[] Writes = ["center_notice_save", "center_notice_seen"];
    /// <summary>
    /// Accepts a query only when its action is one of the eight listed names; a missing action
    /// yields null, which neither list contains.
    /// </summary>
    internal static bool Handles(JObject q) => Reads.Contains(q.Value<string>("action")) || Writes.Contains(q.Value<string>("action"));
    /// <summary>
    /// All the readers below fail through this single throw, so callers see one exception type for
    /// any malformed field.
    /// </summary>
    private static void Check(bool valid) { if (!valid) throw new AlmanacValueException(false); }
    /// <summary>
    /// Requires a JSON integer, so a float such as 3.0 or a numeric string fails, and then checks
    /// the inclusive range; the default minimum of 1 keeps ids positive unless a caller passes 0.
    /// </summary>
    private static long N(JObject o, string key, long min = 1, long max = long.MaxValue) { Check(o[key] is { Type: JTokenType.Integer }); long v = o.Value<long>(key); Check(v >= min && v <= max); return v; }
    /// <summary>
    /// Length is counted in UTF-16 chars. With empty false, blank or whitespace-only text fails;
    /// with empty true, "" and spaces pass.
    /// </summary>
    private static string S(JObject o, string key, int max, bool empty = false) { Check(o[key] is { Type: JTokenType.String }); string v = o.Value<string>(key)!; Check(v.Length <= max && (empty || !string.IsNullOrWhiteSpace(v))); return v; }
    private static bool B(JObject o, string key) { Check(o[key] is { Type: JTokenType.Boolean }); return o.Value<bool>(key); }
    /// <summary>
    /// The exact fixed-width yyyy-MM-dd form makes ordinal string order match calendar order, which
    /// the validFrom/validUntil comparison relies on.
    /// </summary>
    private static string Day(JObject o, string key) { string v = S(o, key, 10); Check(DateOnly.TryParseExact(v, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateOnly d) && d.Year is >= 1900 and <= 2100); return v; }
    /// <summary>
    /// Only a timestamp whose parsed offset is zero passes; text with no offset is read as local
    /// time, so it passes only where the local offset is zero. With nullable, a JSON null is
    /// accepted, but a missing key still fails.
    /// </summary>
    private static void Utc(JObject o, string key, bool nullable = false) { if (nullable && o[key] is { Type: JTokenType.Null }) return; Check(DateTimeOffset.TryParse(S(o, key, 50), CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTimeOffset d) && d.Offset == TimeSpan.Zero); }
    /// <summary>
    /// Accepts exactly 64 uppercase hex digits, the form Convert.ToHexString gives for a SHA-256
    /// hash; lowercase digits fail.
    /// </summary>
    private static string Digest(JObject o, string key) { string v = S(o, key, 64); Check(v.Length == 64 && v.All(c => c is (>= '0' and <= '9') or (>= 'A' and <= 'F'))); return v; }
    /// <summary>
    /// The round-trip comparison lets only the lowercase hyphenated form pass, and the all-zero
    /// GUID is refused.
    /// </summary>
    private static string Uuid(JObject o) { string v = S(o, "requestId", 36); Check(Guid.TryParseExact(v, "D", out Guid g) && g != Guid.Empty && g.ToString("D") == v); return v; }
    /// <summary>
    /// Builds a new object with just the named keys, deep-cloned so later edits never reach the
    /// source; a missing key becomes a null property instead of failing.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k]?.DeepClone())));
    private static string Kind(JObject o) { string v = S(o, "sourceKind", 16); Check(v is "schedule" or "makeup"); return v; }
    internal static void ValidateInput(JObject q) {
        Check(Handles(q));
        InstitutionId.Read(S(q, "companyGuid", 36));
        N(q, "expectedActorUserId", 1, int.MaxValue);
        long role = N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Parent);
        // Roles strictly between Manager and Teacher are excluded, so only the two outer bands
        // pass; the code below treats role <= Manager as admin.
        Check(role is (>= (int)User_Role.Owner and <= (int)User_Role.Manager) or (>= (int)User_Role.Teacher and <= (int)User_Role.Parent));
        string action = q.Value<string>("action")!;
        bool admin = role <= (int)User_Role.Manager;
        // Every role may send a status lookup. Otherwise admins may use every action except read
        // and seen, and other roles may use only those two.
        Check(action == "center_notice_status" || (admin ? action is not ("center_notice_read" or "center_notice_seen") : action is "center_notice_read" or "center_notice_seen"));
        // Grows per action into the full whitelist that the last check enforces, so any extra
        // property rejects the request.
        HashSet<string> keys = ["companyGuid", "action", "expectedActorUserId", "expectedActorRole"];
        if (action == "center_notice_options") {
            keys.UnionWith(["sourceKind", "page"]); Kind(q); N(q, "page", 0, 100000);
        } else if (action == "center_notice_read") {
            // Teachers must send childId 0; other roles may send 0 or a positive child id.
            keys.UnionWith(["childId", "page"]); Check(N(q, "childId", 0) == 0 || q.Value<long>("expectedActorRole") != (int)User_Role.Teacher); N(q, "page", 0, 100000);
        } else if (action == "center_notice_status") {
            keys.Add("requestId"); Uuid(q);
        } else if (action == "center_notice_history") {
            keys.UnionWith(["id", "beforeId"]); N(q, "id"); N(q, "beforeId", 0);
        } else if (action == "center_notice_recipients") {
            keys.UnionWith(["id", "expectedRevision", "page"]); N(q, "id"); N(q, "expectedRevision", 1, int.MaxValue); N(q, "page", 0, 100000);
        } else {
            // For preview and save, id 0 means a notice that does not exist yet; seen needs an
            // existing notice.
            keys.Add("id"); long id = N(q, "id", action == "center_notice_seen" ? 1 : 0);
            // && binds tighter than ||, so command is read only for save. Withdraw needs no source
            // fields, and since they then stay off the whitelist, sending them with withdraw
            // fails. Equal validFrom and validUntil days are allowed.
            if (action == "center_notice_preview" || action == "center_notice_save" && S(q, "command", 16) == "publish") { keys.UnionWith(["sourceKind", "sourceId", "validFrom", "validUntil"]); Kind(q); N(q, "sourceId"); Check(string.CompareOrdinal(Day(q, "validFrom"), Day(q, "validUntil")) <= 0); }
            if (Writes.Contains(action)) {
                keys.UnionWith(["expectedRevision", "expectedCenterNoticeVersion", "requestId"]);
                Check(N(q, "expectedCenterNoticeVersion") == 1 && Uuid(q) != null);
                // Capped at int.MaxValue - 1 so that the save receipt's revision, expectedRevision
                // + 1, still fits Receipt's int.MaxValue bound. Only a new notice (id 0) may send
                // 0.
                long expectedRevision = N(q, "expectedRevision", id == 0 ? 0 : 1, int.MaxValue - 1);
                // A new notice must expect revision 0.
                Check(id > 0 || expectedRevision == 0);
                // Non-teachers need a child id of at least 1. For teachers the minimum is 0, and
                // the second test then rejects any value but 0.
                if (action == "center_notice_seen") { keys.Add("childId"); Check(N(q, "childId", q.Value<long>("expectedActorRole") != (int)User_Role.Teacher ? 1 : 0) == 0 || q.Value<long>("expectedActorRole") != (int)User_Role.Teacher); }
                else {
                    // reason is required for both commands and must not be blank.
                    keys.UnionWith(["command", "reason"]); string command = S(q, "command", 16); Check(command is "publish" or "withdraw"); S(q, "reason", 1000);
                    // Publishing also needs the expectedSourceScope digest, the same field that a
                    // preview reply carries.
                    if (command == "withdraw") Check(id > 0);
                    else { keys.Add("expectedSourceScope"); Digest(q, "expectedSourceScope"); }
                }
            }
        }
        Check(q.Properties().All(p => keys.Contains(p.Name)));
    }
    /// <summary>
    /// Checks the reply fields all actions share, both against the request and against each other,
    /// and returns them as the start of the output object.
    /// </summary>
    private static JObject Header(JObject q, JObject r, string action) {
        Check(AlmanacContract.Supports(r, "centerNoticeVersion") && S(r, "action", 40) == action);
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid")!);
        long role = N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Parent); Check(N(r, "actorUserId", 1, int.MaxValue) == q.Value<long>("expectedActorUserId") && role == q.Value<long>("expectedActorRole"));
        // Permissions must agree with the role: canManage exactly for admins, canPublish for
        // admins without a read-only license, and canAcknowledge never for admins or under a
        // read-only license.
        bool admin = role <= 3; Check(B(r, "canManage") == admin); bool ro = B(r, "licenseReadOnly");
        Check(B(r, "canPublish") == (admin && !ro)); bool ack = B(r, "canAcknowledge"); Check(!ack || (!admin && !ro));
        // Teachers and parents must be able to acknowledge exactly when the license is not
        // read-only; for students acknowledgement may still be false.
        Check((role is not ((int)User_Role.Teacher or (int)User_Role.Parent) || ack == !ro)); Day(r, "businessDate");
        return Keep(r, "centerNoticeVersion", "companyGuid", "actorUserId", "actorRole", "action", "canManage", "canPublish", "canAcknowledge", "licenseReadOnly", "businessDate");
    }
    /// <summary>
    /// Validates the public description of a schedule change. Each time slot must end strictly
    /// after it starts, so 09:00 to 09:00 fails.
    /// </summary>
    private static JObject Public(JObject o) {
        JObject clock(JObject c) { Day(c, "date"); Check(TimeOnly.TryParseExact(S(c, "startTime", 5), "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out TimeOnly a) && TimeOnly.TryParseExact(S(c, "endTime", 5), "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out TimeOnly b) && b > a); return Keep(c, "date", "startTime", "endTime"); }
        string change = S(o, "changeKind", 16); Check(change is "cancel" or "reschedule" or "makeup");
        string sourceStatus = S(o, "currentSourceStatus", 16); Check(sourceStatus is "scheduled" or "completed" or "cancelled" or "archived");
        Check(o["source"] is JObject);
        var r = Keep(o, "changeKind", "currentSourceStatus", "currentTargetStatus");
        r["source"] = clock((JObject)o["source"]!);
        // A cancellation has no new slot, so target and currentTargetStatus must both be JSON
        // null; reschedule and makeup need a target slot and its status.
        if (o.Value<string>("changeKind") == "cancel") { Check(o["target"] is { Type: JTokenType.Null } && o["currentTargetStatus"] is { Type: JTokenType.Null }); r["target"] = null; }
        else {
            Check(o["target"] is JObject);
            string targetStatus = S(o, "currentTargetStatus", 16); Check(targetStatus is "scheduled" or "completed" or "cancelled" or "archived");
            r["target"] = clock((JObject)o["target"]!);
        }
        return r;
    }
    /// <summary>
    /// With status false, r is the direct reply to q and is matched to it field by field. With
    /// status true, q is a status lookup, so only the institution, actor and requestId can be
    /// compared with it.
    /// </summary>
    private static JObject Receipt(JObject q, JObject r, bool status) {
        string action = S(r, "action", 40); Check(Writes.Contains(action)); JObject h = Header(q, r, action);
        Check(Uuid(r) == q.Value<string>("requestId") && S(r, "operation", 40) == "almanac.kindergarten");
        // The hash covers the compact JSON of the request exactly as held, so any change in
        // property order or value gives a different digest.
        var request = Encoding.UTF8.GetBytes("almanac.kindergarten\n" + q.ToString(Formatting.None));
        string hash = Digest(r, "requestHash");
        if (!status) Check(action == q.Value<string>("action") && hash == Convert.ToHexString(SHA256.HashData(request)));
        N(r, "id"); N(r, "revision", 1, int.MaxValue);
        if (action == "center_notice_save") {
            // The admin role is read from q, which in a status lookup is the lookup's own actor,
            // already matched to the receipt's actorRole by Header.
            Check(q.Value<long>("expectedActorRole") <= (int)User_Role.Manager); N(r, "eventId"); Kind(r); N(r, "sourceId"); string command = S(r, "command", 16); Check(command is "publish" or "withdraw" && S(r, "state", 16) == (command == "publish" ? "published" : "withdrawn"));
            if (!status) {
                // A save raises the revision by one: expectedRevision 4 must give revision 5. A
                // new notice (id 0) may receive any id.
                Check(command == q.Value<string>("command") && r.Value<long>("revision") == q.Value<long>("expectedRevision") + 1 && (q.Value<long>("id") == 0 || r.Value<long>("id") == q.Value<long>("id")));
                if (command == "publish") Check(r.Value<string>("sourceKind") == q.Value<string>("sourceKind") && r.Value<long>("sourceId") == q.Value<long>("sourceId"));
            }
            foreach (string key in new[] { "eventId", "sourceKind", "sourceId", "command", "state" }) h[key] = r[key]!.DeepClone();
        }
        else {
            // Seen receipts belong to non-admin roles; teachers carry childId 0, and other roles a
            // child id of at least 1.
            long role = q.Value<long>("expectedActorRole"); Check(role is (int)User_Role.Teacher or (int)User_Role.Student or (int)User_Role.Parent); Check(N(r, "childId", role != (int)User_Role.Teacher ? 1 : 0) == 0 || role != (int)User_Role.Teacher); N(r, "seenId"); Utc(r, "seenAtUtc");
            // Marking a notice seen leaves its revision unchanged, so the revision must equal the
            // expected one instead of advancing.
            if (!status) Check(r.Value<long>("id") == q.Value<long>("id") && r.Value<long>("revision") == q.Value<long>("expectedRevision") && r.Value<long>("childId") == q.Value<long>("childId"));
            foreach (string key in new[] { "childId", "seenId", "seenAtUtc" }) h[key] = r[key]!.DeepClone();
        }
        // The fields common to both writes are added last; h already holds the header fields.
        foreach (string key in new[] { "requestId", "requestHash", "operation", "id", "revision" }) h[key] = r[key]!.DeepClone();
        return h;
    }
    internal static JObject Validate(JObject q, JObject r, bool uncertain) {
        // q is checked inside the same try, so a bad request and a bad reply both end in the same
        // exception. Any failure, including cast errors, is replaced with a fixed user-facing
        // message, and uncertain is passed through unchanged. Reply fields that are not copied are
        // dropped, not rejected.
        try {
            ValidateInput(q); string action = q.Value<string>("action")!;
            if (Writes.Contains(action)) return Receipt(q, r, false);
            JObject o = Header(q, r, action);
            if (action == "center_notice_status") {
                // An unknown status must come with a null receipt, and a completed one with a
                // receipt that passes Receipt in status mode.
                Check(Uuid(r) == q.Value<string>("requestId")); string status = S(r, "status", 16); Check(status is "completed" or "unknown"); o["requestId"] = q["requestId"]!.DeepClone(); o["status"] = status;
                if (status == "completed") { Check(r["receipt"] is JObject); o["receipt"] = Receipt(q, (JObject)r["receipt"]!, true); }
                else { Check(r["receipt"] is { Type: JTokenType.Null }); o["receipt"] = null; }
                return o;
            }
            if (action == "center_notice_preview") {
                // The lower revision bound depends on id: an unsaved preview (id 0) may have
                // revision 0, and an existing notice needs at least 1. When the request named a
                // notice, the reply must be for that notice.
                long id = N(r, "id", 0); Check(N(r, "revision", id == 0 ? 0 : 1, int.MaxValue) >= 0 && (q.Value<long>("id") == 0 || id == q.Value<long>("id")));
                Check(Kind(r) == Kind(q) && N(r, "sourceId") == q.Value<long>("sourceId"));
                Check(Day(r, "validFrom") == q.Value<string>("validFrom") && Day(r, "validUntil") == q.Value<string>("validUntil"));
                Digest(r, "expectedSourceScope"); S(r, "adminTitle", 500, true); string state = S(r, "state", 16); Check(state is "unpublished" or "published" or "scheduled" or "expired" or "withdrawn");
                Check(r["public"] is JObject && r["childTargets"] is JArray && r["staffTargetIds"] is JArray);
                var targets = new JArray(); var ids = new HashSet<long>();
                // Child ids must be unique and names may be empty. At most 250 children and 2
                // staff ids pass, the same bounds as childCount and staffCount in options items.
                foreach (JToken t in (JArray)r["childTargets"]!) { Check(t is JObject); var x = (JObject)t; Check(ids.Add(N(x, "id"))); S(x, "name", 500, true); targets.Add(Keep(x, "id", "name")); }
                Check(ids.Count <= 250); var staff = new HashSet<long>();
                // Staff ids are bare positive integers, each one unique.
                foreach (JToken t in (JArray)r["staffTargetIds"]!) Check(t.Type == JTokenType.Integer && t.Value<long>() > 0 && staff.Add(t.Value<long>()));
                Check(staff.Count <= 2);
                foreach (string key in new[] { "id", "revision", "state", "sourceKind", "sourceId", "validFrom", "validUntil", "expectedSourceScope", "adminTitle", "staffTargetIds" }) o[key] = r[key]!.DeepClone();
                o["public"] = Public((JObject)r["public"]!); o["childTargets"] = targets; return o;
            }
            // A page holds at most 25 items. seen collects each item's identity so that duplicates
            // within one page fail.
            Check(r["items"] is JArray i && i.Count <= 25 && r["hasMore"] is { Type: JTokenType.Boolean });
            var items = new JArray(); long role = q.Value<long>("expectedActorRole"); HashSet<(long Id, long Child)> seen = [];
            foreach (JToken it in (JArray)r["items"]!) {
                Check(it is JObject); var z = (JObject)it; JObject x;
                if (action == "center_notice_options") {
                    Check(Kind(z) == Kind(q)); N(z, "sourceId"); S(z, "adminTitle", 500, true); string c = S(z, "changeKind", 16); Check(c is "cancel" or "reschedule" or "makeup");
                    N(z, "originalCount", 0, 250); N(z, "childCount", 0, 250); N(z, "staffCount", 0, 2); long noticeId = N(z, "noticeId", 0); N(z, "noticeRevision", noticeId == 0 ? 0 : 1, int.MaxValue); string noticeState = S(z, "noticeState", 16); Check(noticeState is "unpublished" or "published" or "scheduled" or "expired" or "withdrawn");
                    x = Keep(z, "sourceKind", "sourceId", "adminTitle", "changeKind", "originalCount", "childCount", "staffCount", "noticeId", "noticeRevision", "noticeState");
                    // Options items are unique by sourceId.
                    Check(seen.Add((z.Value<long>("sourceId"), 0)));
                } else if (action == "center_notice_read") {
                    // Only published notices appear in the read list. A teacher's items carry
                    // childId 0 and an empty childName, and when the request named a child, every
                    // item must belong to that child.
                    long id = N(z, "id"); N(z, "revision", 1, int.MaxValue); Kind(z); N(z, "sourceId"); Check(S(z, "state", 16) == "published"); Day(z, "validFrom"); Day(z, "validUntil"); Utc(z, "publishedAtUtc"); long child = N(z, "childId", role != (int)User_Role.Teacher ? 1 : 0); Check((role != (int)User_Role.Teacher || child == 0) && (q.Value<long>("childId") == 0 || child == q.Value<long>("childId"))); S(z, "childName", 500, true);
                    // Each item's canAcknowledge must match the header value. Items are unique per
                    // notice and child, so one notice may appear once for each child.
                    Check(role != (int)User_Role.Teacher || z.Value<string>("childName") == ""); Utc(z, "seenAtUtc", true); Check(B(z, "canAcknowledge") == r.Value<bool>("canAcknowledge") && z["public"] is JObject && seen.Add((id, child)));
                    x = Keep(z, "id", "revision", "sourceKind", "sourceId", "state", "validFrom", "validUntil", "publishedAtUtc", "childId", "childName", "seenAtUtc", "canAcknowledge");
                    x["public"] = Public((JObject)z["public"]!);
                } else if (action == "center_notice_history") {
                    // Publish and withdraw events come from admins, so actorRole stays within
                    // Owner to Manager; event ids are unique within the page.
                    N(z, "eventId"); N(z, "revision", 1, int.MaxValue); N(z, "actorUserId", 1, int.MaxValue); N(z, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager); string c = S(z, "command", 16); Check(c is "publish" or "withdraw"); S(z, "reason", 1000, false); Utc(z, "atUtc");
                    x = Keep(z, "eventId", "revision", "actorUserId", "actorRole", "command", "reason", "atUtc");
                    Check(seen.Add((z.Value<long>("eventId"), 0)));
                } else {
                    // Recipients hold non-admin roles; teachers carry childId 0, and other roles a
                    // child id of at least 1.
                    N(z, "userId", 1, int.MaxValue); long itemRole = N(z, "role", (int)User_Role.Teacher, (int)User_Role.Parent); long child = N(z, "childId", itemRole != (int)User_Role.Teacher ? 1 : 0); Check(itemRole != (int)User_Role.Teacher || child == 0);
                    S(z, "childName", 500, true); B(z, "inboxAvailable"); B(z, "canAcknowledge"); Utc(z, "seenAtUtc", true); string s = S(z, "state", 30); Check(s is "unavailable" or "seen" or "read_only" or "assistance_required" or "not_seen");
                    x = Keep(z, "userId", "role", "childId", "childName", "inboxAvailable", "canAcknowledge", "seenAtUtc", "state");
                }
                items.Add(x);
            }
            o["items"] = items; o["hasMore"] = r["hasMore"]!.DeepClone();
            // History is paged by event id, and the reply must be for the requested notice;
            // nextBeforeId is only range-checked (0 or more) and passed through.
            if (action == "center_notice_history") { Check(N(r, "id") == q.Value<long>("id")); N(r, "nextBeforeId", 0); o["id"] = r["id"]!.DeepClone(); o["nextBeforeId"] = r["nextBeforeId"]!.DeepClone(); }
            else {
                // The other lists are paged by number, and the reply must echo the requested page.
                Check(N(r, "page", 0, 100000) == q.Value<long>("page")); o["page"] = r["page"]!.DeepClone();
                // For options, the reply's sourceKind must match the request. For read, the reply
                // must echo the requested childId, and scannedCount may exceed the number of
                // returned items but never be below it or above 25.
                if (action == "center_notice_options") { Check(Kind(r) == Kind(q)); o["sourceKind"] = r["sourceKind"]!.DeepClone(); }
                else if (action == "center_notice_read") { Check(N(r, "childId", 0) == q.Value<long>("childId")); N(r, "scannedCount", items.Count, 25); o["childId"] = r["childId"]!.DeepClone(); o["scannedCount"] = r["scannedCount"]!.DeepClone(); }
                else {
                    // The recipient list must be for the exact revision the caller asked about,
                    // and at most 5000 eligible accounts pass.
                    Check(N(r, "id") == q.Value<long>("id") && N(r, "revision", 1, int.MaxValue) == q.Value<long>("expectedRevision")); N(r, "totalEligibleAccounts", 0, 5000);
                    // At most 500 entries in targetsWithoutActiveAccount pass, each with kind
                    // child or staff and a positive personId.
                    Check(r["targetsWithoutActiveAccount"] is JArray && ((JArray)r["targetsWithoutActiveAccount"]!).Count <= 500);
                    var targets = new JArray();
                    foreach (JToken t in (JArray)r["targetsWithoutActiveAccount"]!) { Check(t is JObject); var y = (JObject)t; string k = S(y, "kind", 16); Check(k is "child" or "staff"); N(y, "personId"); targets.Add(Keep(y, "kind", "personId")); }
                    foreach (string key in new[] { "id", "revision", "totalEligibleAccounts" }) o[key] = r[key]!.DeepClone(); o["targetsWithoutActiveAccount"] = targets;
                }
            }
            return o;
        } catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
    }
}
