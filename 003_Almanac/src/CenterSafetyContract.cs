/*
 * Checks center safety requests before they are sent and checks the server's replies against them,
 * throwing as soon as any rule fails. ValidateInput fixes the allowed shape of each action's
 * request. Validate runs ValidateInput again, then walks the result through Header, Child, Record,
 * Fields or Receipt. Each of these cross-checks echoed values against the request and builds new
 * objects holding only the whitelisted, deep-cloned properties. Any failure inside Validate,
 * whether from Check or from a missing property, is turned into an AlmanacContractException that
 * carries the caller's uncertain flag.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using root;

namespace Almanac
{
    internal static class CenterSafetyContract
    {
        /// <summary>
        /// The five read-only actions; "center_safety_save" is the only writing action that Handles
        /// also accepts.
        /// </summary>
        internal static readonly string[] Reads =
        {
            "center_safety_children", "center_safety_read", "center_safety_staff",
            "center_safety_history", "center_safety_status"
        };
        internal static bool Handles(JObject d) => Reads.Contains(d.Value<string>("action")) || d.Value<string>("action") == "center_safety_save";
        /// <summary>
        /// Every rule in this class goes through here, so each failed check surfaces as the same
        /// AlmanacValueException.
        /// </summary>
        private static void Check(bool condition) { if (!condition) throw new AlmanacValueException(false); }
        /// <summary>
        /// Requires a JSON string token, so a number or null never passes as text. It allows up to
        /// max characters and rejects blank or whitespace-only values unless empty is true.
        /// </summary>
        private static string S(JObject o, string key, int max, bool empty = false)
        { Check(o[key] is not null && o[key]!.Type == JTokenType.String); var value = o.Value<string>(key)!; Check(value.Length <= max && (empty || !string.IsNullOrWhiteSpace(value))); return value; }
        /// <summary>
        /// Requires an integer token in [min, max]. A missing key, a float or a numeric string all
        /// fail, so calling N also makes the key required.
        /// </summary>
        private static long N(JObject o, string key, long min = 1, long max = long.MaxValue)
        { Check(o[key] is not null && o[key]!.Type == JTokenType.Integer && long.TryParse(o[key]!.ToString(), out _)); var value = o.Value<long>(key); Check(value >= min && value <= max); return value; }
        private static bool B(JObject o, string key) { Check(o[key] is not null && o[key]!.Type == JTokenType.Boolean); return o.Value<bool>(key); }
        /// <summary>
        /// Accepts only exact yyyy-MM-dd, or "" when empty is allowed. Because the format is
        /// fixed-width, later code can compare these dates with string.CompareOrdinal.
        /// </summary>
        private static string Date(JObject o, string key, bool empty = false)
        { var value = S(o, key, 10, empty); Check((empty && value.Length == 0) || DateOnly.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _)); return value; }
        /// <summary>
        /// The timestamp must carry a zero offset; for example "...+02:00" fails even when it names
        /// the same instant as a UTC time.
        /// </summary>
        private static void Instant(JObject o, string key) { Check(DateTimeOffset.TryParse(S(o, key, 50), CultureInfo.InvariantCulture, DateTimeStyles.None, out var value) && value.Offset == TimeSpan.Zero); }
        /// <summary>
        /// Both hex cases pass here; exact-case matching, where it matters, is left to the caller's
        /// comparison.
        /// </summary>
        private static string Hash(JObject o, string key) { var value = S(o, key, 64); Check(value.Length == 64 && value.All(Uri.IsHexDigit)); return value; }
        private static string Uuid(JObject o)
        {
            var value = S(o, "requestId", 36);
            // The round-trip equality rejects uppercase, braced or unhyphenated forms, because
            // ToString("D") yields lowercase hyphenated text. The all-zero GUID is also refused.
            Check(Guid.TryParseExact(value, "D", out var guid) && guid != Guid.Empty && value == guid.ToString("D"));
            return value;
        }
        /// <summary>
        /// Builds a new object that holds only the listed keys, deep-cloned, so unlisted properties
        /// from the source are silently dropped.
        /// </summary>
        private static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k]!.DeepClone())));
        /// <summary>
        /// A zero value, which is only possible when min is 0 (as for a record being created),
        /// skips the EntityId lookup. Positive values are read within the "education_center" scope
        /// of the object's own companyGuid.
        /// </summary>
        private static long Id(JObject o, string key, string module, long min = 1) { var value = N(o, key, min); if (value > 0) EntityId.Read(IdentityScope.For(o.Value<string>("companyGuid")!, "education_center"), module, value); return value; }
        /// <summary>
        /// The staff view is limited to exactly the Teacher role. Every other action requires a
        /// role in the numeric range Owner through Manager.
        /// </summary>
        private static bool Role(string action, int role) => action == "center_safety_staff" ? role == (int)User_Role.Teacher : role is >= (int)User_Role.Owner and <= (int)User_Role.Manager;

        internal static void ValidateInput(JObject d)
        {
            Check(Handles(d));
            InstitutionId.Read(S(d, "companyGuid", 36));
            N(d, "expectedActorUserId", 1, int.MaxValue);
            var action = S(d, "action", 32);
            // The range Owner..Parent only checks that the value is a known role; Role then
            // narrows it per action.
            Check(Role(action, (int)N(d, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Parent)));
            // Only these common keys plus the per-action additions below may appear. The final
            // check rejects any other property.
            var keys = new HashSet<string> { "companyGuid", "action", "expectedActorUserId", "expectedActorRole" };
            switch (action)
            {
                case "center_safety_children":
                    keys.UnionWith(["page", "search", "state"]);
                    N(d, "page", 0, 100000); S(d, "search", 100, true);
                    var state = S(d, "state", 8); Check(state is "active" or "all");
                    break;
                case "center_safety_status":
                    keys.Add("requestId"); Uuid(d); break;
                case "center_safety_staff":
                    keys.UnionWith(["childId", "date", "termId", "expectedStaffScope", "purpose"]);
                    Id(d, "childId", "ec_children"); Date(d, "date"); Id(d, "termId", "ec_terms"); Hash(d, "expectedStaffScope"); S(d, "purpose", 200);
                    break;
                // Handles read, history and save, which all address one child at a known revision.
                default:
                    keys.UnionWith(["childId", "expectedChildRevision"]);
                    Id(d, "childId", "ec_children"); N(d, "expectedChildRevision", 1, int.MaxValue);
                    if (action == "center_safety_read") { keys.Add("page"); N(d, "page", 0, 100000); }
                    else if (action == "center_safety_history")
                    {
                        keys.UnionWith(["id", "expectedRevision", "beforeId"]);
                        Id(d, "id", "center_safety_records"); N(d, "expectedRevision", 1, int.MaxValue); N(d, "beforeId", 0);
                    }
                    else
                    {
                        Check(action == "center_safety_save");
                        keys.UnionWith(["requestId", "expectedCenterSafetyVersion", "id", "expectedRevision", "command", "reason"]);
                        Uuid(d); Check(AlmanacContract.Supports(d, "expectedCenterSafetyVersion"));
                        var command = S(d, "command", 16); Check(command is "create" or "update" or "archive");
                        // For example, command "create" must send id 0 and expectedRevision 0,
                        // while "update" needs id ≥ 1 and revision ≥ 1. The cap of int.MaxValue -
                        // 1 leaves room for the receipt's expected revision + 1.
                        var id = Id(d, "id", "center_safety_records", command == "create" ? 0 : 1);
                        var revision = N(d, "expectedRevision", command == "create" ? 0 : 1, int.MaxValue - 1);
                        if (command == "create") Check(id == 0 && revision == 0);
                        S(d, "reason", 1000);
                        // Archive carries no fields. Create and update validate them in the
                        // non-staff shape and reject any extra field key.
                        if (command != "archive") { keys.Add("fields"); Check(d["fields"] is JObject); Fields((JObject)d["fields"]!, false, true); }
                    }
                    break;
            }
            // This rejects unknown keys only; required keys were already enforced by the helper
            // calls above.
            Check(d.Properties().All(p => keys.Contains(p.Name)));
        }

        /// <summary>
        /// Validates one record's fields and returns a trimmed copy. The staff flag selects the
        /// reduced shape without private keys. The input flag rejects extra keys, which only
        /// request data does; response fields are instead trimmed by Keep. businessDay is null only
        /// for request input.
        /// </summary>
        private static JObject Fields(JObject fields, bool staff, bool input, string? businessDay = null)
        {
            var kind = S(fields, "kind", 16); Check(kind is "contact" or "notice");
            var start = Date(fields, "validFrom"); var finish = Date(fields, "validTo", true);
            // An empty validTo means open-ended. Otherwise it may equal validFrom, which gives a
            // one-day window, but it may not precede it.
            Check(finish.Length == 0 || string.CompareOrdinal(finish, start) >= 0);
            var keys = new List<string> { "kind", "validFrom", "validTo" };
            if (staff)
            {
                // Staff rows must be in force on the business day. For example, with validFrom 2
                // and validTo 5 of the same month, business day 6 fails.
                Check(businessDay is not null && string.CompareOrdinal(start, businessDay) <= 0 &&
                      (finish.Length == 0 || string.CompareOrdinal(finish, businessDay) >= 0));
            }
            else
            {
                keys.AddRange(["sourceRef", "privateNote", "shareWithStaff", "reviewedOn"]);
                S(fields, "sourceRef", 200); S(fields, "privateNote", 1000, true);
                var share = B(fields, "shareWithStaff");
                var reviewed = Date(fields, "reviewedOn", true);
                // A record shared with staff must have a review date.
                Check(!share || reviewed.Length > 0);
                if (businessDay is not null && reviewed.Length > 0) Check(string.CompareOrdinal(reviewed, businessDay) <= 0);
            }
            if (kind == "contact")
            {
                keys.AddRange(["name", "relation", "phone", "backupPhone", "priority"]);
                S(fields, "name", 150); S(fields, "relation", 100); N(fields, "priority", 1, 9);
                // The pattern allows 5–40 characters of digits, spaces and + ( ) . -, and at least
                // three ASCII digits are required, so a value like "(-.-)" fails.
                static bool Phone(string value) => Regex.IsMatch(value, "^[+0-9() .-]{5,40}$") && value.Count(char.IsAsciiDigit) >= 3;
                Check(Phone(S(fields, "phone", 40)));
                var backup = S(fields, "backupPhone", 40, true); Check(backup.Length == 0 || Phone(backup));
            }
            else
            {
                keys.AddRange(["category", "title", "staffText"]);
                var category = S(fields, "category", 16); Check(category is "allergy" or "safety" or "mobility" or "other");
                S(fields, "title", 150); S(fields, "staffText", 1000);
            }
            if (input) Check(fields.Properties().All(p => keys.Contains(p.Name)));
            return Keep(fields, keys.ToArray());
        }

        /// <summary>
        /// For saves, the result is a receipt. For the other actions it is a read payload. The
        /// returned object holds only the validated and echoed parts.
        /// </summary>
        internal static JObject Validate(JObject request, JObject result, bool uncertain)
        {
            try { ValidateInput(request); var action = request.Value<string>("action")!; if (action == "center_safety_save") return Receipt(request, result, false);
                var q = Header(request, result, action); var day = q.Value<string>("businessDate")!;
                if (action == "center_safety_status")
                {
                    // The status reply must echo the same requestId the request asked about.
                    Uuid(result); Check(result.Value<string>("requestId") == request.Value<string>("requestId"));
                    var status = S(result, "status", 16); Check(status is "unknown" or "completed");
                    q["requestId"] = result["requestId"]!.DeepClone(); q["status"] = status;
                    // "completed" requires a receipt object, validated without the request-side
                    // comparisons because a status request has no command or revisions. "unknown"
                    // requires receipt to be present as an explicit JSON null.
                    if (status == "completed")
                    {
                        Check(result["receipt"] is JObject); q["receipt"] = Receipt(request, (JObject)result["receipt"]!, true);
                    }
                    else { Check(result["receipt"]?.Type == JTokenType.Null); q["receipt"] = null; }
                    return q;
                }
                Check(result["items"] is JArray); var items = (JArray)result["items"]!; var rows = new JArray(); var ids = new HashSet<long>();
                if (action == "center_safety_children")
                {
                    Check(items.Count <= 25 && N(result, "page", 0) == N(request, "page", 0) && S(result, "search", 100, true) == request.Value<string>("search") && S(result, "state", 8) == request.Value<string>("state"));
                    // hasMore is valid only on a full page of 25 items.
                    Check(!B(result, "hasMore") || items.Count == 25); long previousId = long.MaxValue;
                    foreach (JToken raw in items)
                    {
                        Check(raw is JObject); var row = Child(request, (JObject)raw); var id = row.Value<long>("id");
                        // Child ids must be unique and strictly descending, for example 90, 75,
                        // 12.
                        Check(id < previousId && ids.Add(id)); previousId = id;
                        // The "active" filter must not return archived children.
                        if (request.Value<string>("state") == "active") Check(!row.Value<bool>("archived"));
                        rows.Add(row);
                    }
                    foreach (var key in new[] { "page", "search", "state", "hasMore" }) q[key] = result[key]!.DeepClone(); q["items"] = rows; return q;
                }
                Check(result["child"] is JObject); var child = Child(request, (JObject)result["child"]!);
                Check(child.Value<long>("id") == request.Value<long>("childId")); q["child"] = child;
                N(result, "readEventId", 1); q["readEventId"] = result["readEventId"]!.DeepClone();
                // The staff view does not send an expected child revision, so it is not compared
                // there.
                if (action != "center_safety_staff") Check(child.Value<long>("revision") == request.Value<long>("expectedChildRevision"));

                if (action == "center_safety_history")
                {
                    // History pages hold at most 20 events, for the record id and revision the
                    // request named.
                    Check(N(result, "id") == request.Value<long>("id") && N(result, "revision", 1, int.MaxValue) == request.Value<long>("expectedRevision") && items.Count <= 20);
                    var hasMore = B(result, "hasMore"); var next = N(result, "nextBeforeId", 0);
                    long previousEvent = long.MaxValue;
                    foreach (JToken raw in items)
                    {
                        Check(raw is JObject); var row = (JObject)raw; var eventId = N(row, "id");
                        // Event ids strictly descend and stay below a nonzero beforeId cursor.
                        Check(eventId < previousEvent && (request.Value<long>("beforeId") == 0 || eventId < request.Value<long>("beforeId")));
                        // The range check admits Owner..Manager, and the pattern then accepts only
                        // Owner, Direktor or Manager as the actor.
                        previousEvent = eventId; N(row, "actorId", 1, int.MaxValue); Check(N(row, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager) is (int)User_Role.Owner or (int)User_Role.Direktor or (int)User_Role.Manager);
                        // Past events cannot exceed the record's current revision or the child's
                        // current revision.
                        var recordRevision = N(row, "revision", 1, request.Value<long>("expectedRevision"));
                        var personRevision = N(row, "personRevision", 1, child.Value<long>("revision"));
                        var command = S(row, "command", 16); Check(command is "create" or "update" or "archive"); S(row, "reason", 1000); Instant(row, "at");
                        Check(row["snapshot"] is JObject);
                        // Snapshots skip the effectiveForStaff rule because they describe past
                        // states.
                        var snapshot = Record(request, (JObject)row["snapshot"]!, child, day, false, true);
                        Check(snapshot.Value<long>("id") == request.Value<long>("id") && snapshot.Value<long>("revision") == recordRevision && snapshot.Value<long>("personRevision") == personRevision);
                        var copy = Keep(row, "id", "actorId", "actorRole", "revision", "personRevision", "command", "reason", "at"); copy["snapshot"] = snapshot; rows.Add(copy);
                    }
                    // For example, a full page of events 120 down to 101 with hasMore must report
                    // nextBeforeId 101. A page without more must report 0.
                    Check(hasMore ? items.Count == 20 && next == previousEvent : next == 0);
                    foreach (var key in new[] { "id", "revision", "hasMore", "nextBeforeId" }) q[key] = result[key]!.DeepClone();
                }
                else
                {
                    var staff = action == "center_safety_staff"; Check(staff || action == "center_safety_read");
                    // Staff lists allow up to 50 rows in ascending id order. Read pages allow 25
                    // rows in descending order; the starting bound is chosen to match.
                    Check(items.Count <= (staff ? 50 : 25)); long previousId = staff ? 0 : long.MaxValue;
                    if (staff)
                    {
                        // The staff view requires an unarchived child. The result's date must
                        // equal both the requested date and the server's businessDate, and termId
                        // and staffScope must echo the request.
                        Check(!child.Value<bool>("archived") && Date(result, "date") == request.Value<string>("date") && result.Value<string>("date") == day &&
                              N(result, "termId") == request.Value<long>("termId") && Hash(result, "staffScope") == request.Value<string>("expectedStaffScope"));
                        foreach (var key in new[] { "date", "termId", "staffScope" }) q[key] = result[key]!.DeepClone();
                    }
                    else { Check(N(result, "page", 0) == N(request, "page", 0)); var more = B(result, "hasMore"); Check(!more || items.Count == 25); q["page"] = result["page"]!.DeepClone(); q["hasMore"] = more; }
                    foreach (JToken raw in items)
                    {
                        Check(raw is JObject); var row = Record(request, (JObject)raw, child, day, staff); var id = row.Value<long>("id");
                        // ids.Add rejects duplicates, and the comparison enforces the direction
                        // chosen above.
                        Check(ids.Add(id) && (staff ? id > previousId : id < previousId)); previousId = id; rows.Add(row);
                    }
                }
                q["items"] = rows; return q;
            }
            catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
        }
        /// <summary>
        /// Common response header: the version must be supported, the institution must match, and
        /// the actor id, role and action must echo the request. The actor role must also be allowed
        /// for the action.
        /// </summary>
        private static JObject Header(JObject q, JObject r, string action)
        {
            Check(AlmanacContract.Supports(r, "centerSafetyVersion"));
            AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid")!);
            Check(N(r, "actorUserId", 1, int.MaxValue) == N(q, "expectedActorUserId", 1, long.MaxValue) &&
                  N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Parent) == N(q, "expectedActorRole", 1, long.MaxValue) && S(r, "action", 32) == action);
            // A staff response must never grant write access.
            Check(Role(action, r.Value<int>("actorRole"))); var writer = B(r, "canWrite"); if (action == "center_safety_staff") Check(!writer); Date(r, "businessDate");
            return Keep(r, "centerSafetyVersion", "companyGuid", "actorUserId", "actorRole", "action", "canWrite", "businessDate");
        }
        private static JObject Child(JObject q, JObject row) { EntityId.Read(IdentityScope.For(q.Value<string>("companyGuid")!, "education_center"), "ec_children", N(row, "id")); N(row, "revision", 1, int.MaxValue); S(row, "name", 500); B(row, "archived"); return Keep(row, "id", "revision", "name", "archived"); }
        /// <summary>
        /// Validates one record row against its already validated child and the business day. Staff
        /// rows keep only id, revision, updatedAt and reduced fields.
        /// </summary>
        private static JObject Record(JObject q, JObject row, JObject child, string day, bool staff, bool history = false)
        {
            EntityId.Read(IdentityScope.For(q.Value<string>("companyGuid")!, "education_center"), "center_safety_records", N(row, "id"));
            N(row, "revision", 1, int.MaxValue); Instant(row, "updatedAt"); Check(row["fields"] is JObject);
            var fields = Fields((JObject)row["fields"]!, staff, false, day);
            var record = Keep(row, "id", "revision", "updatedAt"); record["fields"] = fields;
            if (!staff)
            {
                var personRevision = N(row, "personRevision", 1, int.MaxValue);
                // A record cannot reference a child revision newer than the child shown.
                Check(personRevision <= child.Value<long>("revision"));
                var state = S(row, "state", 16); Check(state is "active" or "archived"); var effective = B(row, "effectiveForStaff");
                if (!history)
                {
                    // effectiveForStaff must be the exact conjunction of these conditions. For
                    // example, child revision 7 with personRevision 6 forces false even for a
                    // shared, reviewed and in-window record.
                    var shouldStaff = !child.Value<bool>("archived") && personRevision == child.Value<long>("revision") && state == "active" &&
                        fields.Value<bool>("shareWithStaff") && string.CompareOrdinal(fields.Value<string>("validFrom")!, day) <= 0 &&
                        (fields.Value<string>("validTo")! == "" || string.CompareOrdinal(fields.Value<string>("validTo")!, day) >= 0) &&
                        !string.IsNullOrEmpty(fields.Value<string>("reviewedOn")) && string.CompareOrdinal(fields.Value<string>("reviewedOn")!, day) <= 0;
                    Check(effective == shouldStaff);
                }
                foreach (var key in new[] { "personRevision", "state", "effectiveForStaff" }) record[key] = row[key]!.DeepClone();
            }
            return record;
        }
        private static JObject Receipt(JObject q, JObject r, bool status)
        {
            // The receipt carries its own header, checked against the request as action
            // "center_safety_save".
            var outer = Header(q, r, "center_safety_save"); Uuid(r);
            Check(r.Value<string>("requestId") == q.Value<string>("requestId") && S(r, "operation", 40) == "almanac.kindergarten");
            Hash(r, "requestHash"); Id(r, "id", "center_safety_records"); Id(r, "childId", "ec_children");
            N(r, "revision", 1, int.MaxValue); N(r, "childRevision", 1, int.MaxValue); N(r, "eventId", 1);
            var command = S(r, "command", 16); Check(command is "create" or "update" or "archive");
            if (!status)
            {
                // For a direct save, the receipt must match the request. For example,
                // expectedRevision 4 must yield revision 5, and any id other than a create's 0
                // must be kept.
                Check(command == q.Value<string>("command") && r.Value<long>("childId") == q.Value<long>("childId") &&
                      r.Value<long>("childRevision") == q.Value<long>("expectedChildRevision") &&
                      r.Value<long>("revision") == q.Value<long>("expectedRevision") + 1 &&
                      (q.Value<long>("id") == 0 || q.Value<long>("id") == r.Value<long>("id")));
                // The hash covers the compact JSON of the request exactly as held, so property
                // order affects it.
                var canonical = q.ToString(Formatting.None);
                var expected = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes("almanac.kindergarten\n" + canonical)));
                // Convert.ToHexString yields uppercase, and this ordinal comparison therefore
                // needs the server's hash in uppercase, even though Hash accepted either case.
                Check(r.Value<string>("requestHash") == expected);
            }
            // The header fields are followed by the receipt's identifying fields, each
            // deep-cloned.
            foreach (var key in new[] { "requestId", "requestHash", "operation", "id", "revision", "childId", "childRevision", "eventId", "command" }) outer[key] = r[key]!.DeepClone();
            return outer;
        }
    }
}
