/*
 * Validates the JSON requests and responses of a center-wide bulk attendance feature, where every
 * failed check throws AlmanacValueException(false), so each helper either passes whole or aborts.
 * ValidateInput checks a caller's request. Header, Receipt, History and Page check a response
 * against that same request object, tying institution, actor, term, scope and rows back to what
 * was asked. The field readers N, S, B, Digest, Date and Uuid act as validators too and are often
 * called only for that effect. Row lists are capped at 200, ordered by strictly rising bookingId,
 * and compared with each other position by position.
 */
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
namespace Almanac;

internal static class CenterBulkAttendanceContract
{
    /// <summary>
    /// Read-only actions; together with "center_attendance_save" they form the whole set Handles
    /// accepts.
    /// </summary>
    internal static readonly string[] Reads = {
        "center_attendance_terms","center_attendance_get",
        "center_attendance_preview","center_attendance_history",
        "center_attendance_status"
    };
    /// <summary>
    /// Exactly the header fields Header checks and then copies into its result, so any other
    /// response field is left out of that copy.
    /// </summary>
    private static readonly string[] HeaderKeys = {
        "centerBulkAttendanceVersion","companyGuid","actorUserId",
        "actorRole","action","canWrite","licenseReadOnly",
        "businessDate","timeZone"
    };
    /// <summary>
    /// Fields every response row must carry; rows read with changed=true also carry "changed",
    /// which Copy with these keys strips again.
    /// </summary>
    private static readonly string[] RowKeys = {
        "bookingId","bookingRevision","enrollmentId","enrollmentRevision",
        "childId","childRevision","childName","attendanceId",
        "attendanceRevision","attendanceState","status"
    };

    internal static bool Handles(JObject q) =>
        Reads.Contains(q.Value<string>("action")) ||
        q.Value<string>("action") == "center_attendance_save";
    /// <summary>
    /// Accepts a role in the Owner to Manager range or exactly Teacher, since the pattern "and"
    /// binds tighter than "or"; callers first bound the value to Owner through Teacher with N.
    /// </summary>
    private static bool Role(long n) => n is >= (int)User_Role.Owner and <= (int)User_Role.Manager or (int)User_Role.Teacher;
    private static void Check(bool ok)
    {
        if (!ok) throw new AlmanacValueException(false);
    }
    /// <summary>
    /// A JObject holds no duplicate names, so for a key list without repeats an equal count plus
    /// every name being listed means exactly those keys are present, no more and no fewer.
    /// </summary>
    private static void Exact(
        JObject o, params string[] keys)
    {
        Check(o.Properties().Count() == keys.Length &&
            o.Properties().All(p => keys.Contains(p.Name)));
    }
    /// <summary>
    /// Tokens that are not JSON integers, such as 1.0 or "1", are rejected before reading; the
    /// default min of 1 rules out zero and negatives unless a caller lowers it.
    /// </summary>
    private static long N(
        JObject o, string k, long min = 1, long max = long.MaxValue)
    {
        Check(o[k]?.Type == JTokenType.Integer);
        long n = o.Value<long>(k);
        Check(n >= min && n <= max);
        return n;
    }
    /// <summary>
    /// Empty or whitespace-only strings fail unless empty is true; max is compared with the UTF-16
    /// length.
    /// </summary>
    private static string S(
        JObject o, string k, int max, bool empty = false)
    {
        Check(o[k]?.Type == JTokenType.String);
        string s = o.Value<string>(k);
        Check(s.Length <= max && (empty || !string.IsNullOrWhiteSpace(s)));
        return s;
    }
    private static bool B(JObject o, string k)
    {
        Check(o[k]?.Type == JTokenType.Boolean);
        return o.Value<bool>(k);
    }
    private static JObject O(JObject o, string k) =>
        o[k] as JObject ?? throw new AlmanacValueException(false);
    private static JArray A(JObject o, string k) =>
        o[k] as JArray ?? throw new AlmanacValueException(false);
    /// <summary>
    /// Requires 64 uppercase hex characters, the form Convert.ToHexString gives for a SHA-256 hash,
    /// so a lowercase digest fails.
    /// </summary>
    private static string Digest(JObject o, string k)
    {
        string s = S(o, k, 64);
        Check(Regex.IsMatch(s, "^[A-F0-9]{64}$", RegexOptions.CultureInvariant));
        return s;
    }
    private static string Date(JObject o, string k)
    {
        string s = S(o, k, 10);
        Check(AlmanacValues.TryWireDate(s, out _));
        return s;
    }
    /// <summary>
    /// The round-trip comparison demands the lowercase hyphenated form: an uppercase GUID parses
    /// but differs from g.ToString("D") and fails, as does Guid.Empty.
    /// </summary>
    private static string Uuid(JObject o, string k)
    {
        string s = S(o, k, 36);
        Check(Guid.TryParseExact(s, "D", out Guid g) &&
            g != Guid.Empty && g.ToString("D") == s);
        return s;
    }
    /// <summary>
    /// A missing key makes the null-forgiving DeepClone throw, so callers validate every listed key
    /// first.
    /// </summary>
    private static JObject Copy(
        JObject o, IEnumerable<string> keys) =>
        new(keys.Select(k => new JProperty(k, o[k]!.DeepClone())));

    private static bool Status(string s) =>
        s is "present" or "absent" or "announced" or "unrecorded";
    /// <summary>
    /// Checks a response header against the request and returns only the HeaderKeys copy. canWrite
    /// and licenseReadOnly must differ, so exactly one of them is true.
    /// </summary>
    private static JObject Header(JObject q, JObject r, string action)
    {
        Check(N(r, "centerBulkAttendanceVersion", 1, 1) == 1 &&
            S(r, "action", 80) == action);
        AlmanacIdentityContract.RequireSameInstitution(
            S(r, "companyGuid", 36), S(q, "companyGuid", 36));
        Check(N(r, "actorUserId", 1, int.MaxValue) ==
            N(q, "expectedActorUserId", 1, int.MaxValue));
        long role = N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher);
        Check(Role(role) && role == N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Teacher));
        Check(B(r, "canWrite") != B(r, "licenseReadOnly"));
        Date(r, "businessDate"); Check(S(r, "timeZone", 40) == "Europe/Skopje");
        return Copy(r, HeaderKeys);
    }
    /// <summary>
    /// Validates a term with exact keys and returns a clone. The end time must be strictly later
    /// than the start, so 09:00 to 09:00 and 23:00 to 01:00 both fail.
    /// </summary>
    private static JObject Term(JObject o)
    {
        Exact(o, "id", "revision", "state", "title", "date", "startTime",
            "endTime", "status");
        N(o, "id"); N(o, "revision", 1, int.MaxValue); S(o, "title", 12000);
        Check(S(o, "state", 16) is "draft" or "final" or "archived");
        Check(S(o, "status", 16) is "scheduled" or "completed" or "cancelled");
        Date(o, "date"); Check(TimeOnly.TryParseExact(S(o, "startTime", 5),
            "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out TimeOnly s) &&
            TimeOnly.TryParseExact(S(o, "endTime", 5), "HH:mm",
            CultureInfo.InvariantCulture, DateTimeStyles.None, out TimeOnly e) && e > s);
        return (JObject)o.DeepClone();
    }
    /// <summary>
    /// A row without an attendance record (id 0) needs revision 0, state "none" and status
    /// "unrecorded"; a row with one needs a positive revision, state draft or final and a recorded
    /// status. A row flagged changed must point at an existing draft record.
    /// </summary>
    private static JObject Row(JObject o, bool changed)
    {
        Exact(o, changed ? RowKeys.Concat(["changed"]).ToArray() : RowKeys);
        foreach (string k in new[] { "bookingId", "enrollmentId", "childId" })
            N(o, k);
        foreach (string k in new[] { "bookingRevision", "enrollmentRevision",
            "childRevision" })
            N(o, k, 1, int.MaxValue);
        S(o, "childName", 500);
        long id = N(o, "attendanceId", 0),
            rev = N(o, "attendanceRevision", 0, int.MaxValue);
        string state = S(o, "attendanceState", 16),
            status = S(o, "status", 12);
        Check(id == 0 ? rev == 0 && state == "none" && status == "unrecorded" :
            rev > 0 && state is "draft" or "final" &&
            status is "present" or "absent" or "announced");
        if (changed && B(o, "changed")) Check(id > 0 && state == "draft");
        return (JObject)o.DeepClone();
    }
    /// <summary>
    /// Example: bookingIds 3, 7, 12 pass, while 3, 3 or 7, 3 fail because each must exceed the one
    /// before. childIds must not repeat, nonzero attendanceIds must be unique, and any number of
    /// rows may have attendanceId 0.
    /// </summary>
    private static JArray Rows(JArray source, bool changed)
    {
        Check(source.Count <= 200);
        JArray rows = new();
        long previous = 0; var children = new HashSet<long>();
        var ids = new HashSet<long>();
        foreach (var t in source)
        {
            var item = Row((t as JObject ?? throw new AlmanacValueException(false)), changed);
            long booking = N(item, "bookingId");
            Check(booking > previous &&
                children.Add(N(item, "childId")));
            previous = booking;
            long attId = N(item, "attendanceId", 0);
            Check(attId == 0 || ids.Add(attId));
            rows.Add(item);
        }
        return rows;
    }
    /// <summary>
    /// Applies the same ordering and uniqueness rules as Rows to request rows. expectedRevision
    /// stops at int.MaxValue - 1 so BindRows can add one and still stay within the range allowed
    /// for attendanceRevision.
    /// </summary>
    private static JArray InputRows(JArray rows)
    {
        Check(rows.Count <= 200);
        JArray output = new(); var children = new HashSet<long>();
        long previous = 0;
        foreach (var t in rows)
        {
            var o = t as JObject ?? throw new AlmanacValueException(false);
            Exact(o, "bookingId", "childId", "attendanceId",
                "expectedRevision", "status");
            long booking = N(o, "bookingId");
            Check(booking > previous && children.Add(N(o, "childId")));
            previous = booking;
            long id = N(o, "attendanceId", 0),
                expected = N(o, "expectedRevision", 0, int.MaxValue - 1);
            string status = S(o, "status", 12);
            // A new record (id 0) expects revision 0 and a known id expects a positive one;
            // "unrecorded" is allowed only for rows that have no record yet.
            Check((id == 0 ? expected == 0 : expected > 0) &&
                Status(status) && (status != "unrecorded" || id == 0));
            output.Add(o.DeepClone());
        }
        return output;
    }
    /// <summary>
    /// Each branch adds the keys its action needs and validates them, and the final Exact rejects
    /// any key no branch added. Example: center_attendance_status accepts only companyGuid, action,
    /// expectedActorUserId, expectedActorRole and requestId.
    /// </summary>
    internal static void ValidateInput(JObject q)
    {
        Check(Handles(q));
        InstitutionId.Read(S(q, "companyGuid", 36));
        N(q, "expectedActorUserId", 1, int.MaxValue);
        Check(Role(N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Teacher)));
        string action = S(q, "action", 80);
        List<string> keys = new(["companyGuid", "action",
            "expectedActorUserId", "expectedActorRole"]);
        if (action == "center_attendance_terms")
            { keys.Add("date"); Date(q, "date"); }
        // beforeId is optional and may be 0; Page treats 0 the same as absent, meaning no upper
        // bound.
        if (action is "center_attendance_terms" or
            "center_attendance_history" && q.Property("beforeId") != null)
            { keys.Add("beforeId"); N(q, "beforeId", 0); }
        if (action is "center_attendance_get" or "center_attendance_preview" or
            "center_attendance_save" or "center_attendance_history")
            { keys.Add("termId"); N(q, "termId"); }
        if (action is "center_attendance_preview" or "center_attendance_save")
            { keys.AddRange(["expectedScope", "rows"]);
              Digest(q, "expectedScope"); InputRows(A(q, "rows")); }
        if (action is "center_attendance_save" or "center_attendance_status")
            { keys.Add("requestId"); Uuid(q, "requestId"); }
        if (action == "center_attendance_save")
        {
            keys.AddRange(["expectedCenterBulkAttendanceVersion", "reason",
                "confirmed"]);
            N(q, "expectedCenterBulkAttendanceVersion", 1, 1);
            S(q, "reason", 1000); Check(B(q, "confirmed"));
        }
        Exact(q, keys.ToArray());
    }
    /// <summary>
    /// atUtc must carry a zero offset, and localTime, with exactly seven fractional digits, must
    /// equal that instant converted to Europe/Skopje tick for tick.
    /// </summary>
    private static DateTimeOffset Stamp(JObject o)
    {
        Exact(o, "atUtc", "localTime", "actorUserId", "actorRole");
        N(o, "actorUserId", 1, int.MaxValue); Check(Role(N(o, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher)));
        DateTimeOffset at; DateTime local;
        Check(DateTimeOffset.TryParse(S(o, "atUtc", 40),
            CultureInfo.InvariantCulture, DateTimeStyles.None, out at) &&
            at.Offset == TimeSpan.Zero && DateTime.TryParseExact(
            S(o, "localTime", 27), "yyyy-MM-ddTHH:mm:ss.fffffff",
            CultureInfo.InvariantCulture, DateTimeStyles.None, out local) &&
            TimeZoneInfo.ConvertTimeBySystemTimeZoneId(at.UtcDateTime,
                "Europe/Skopje").Ticks == local.Ticks);
        return at;
    }
    /// <summary>
    /// Pairs request rows with result rows by position. Example: expectedRevision 3 with changed
    /// true needs attendanceRevision 4, and unchanged needs 3. An existing id must be kept, while a
    /// new row gets a positive id only if changed and otherwise stays 0.
    /// </summary>
    private static void BindRows(JArray inputs, JArray after)
    {
        Check(inputs.Count == after.Count);
        for (int i = 0; i < inputs.Count; i++)
        {
            JObject expected = (JObject)inputs[i], actual = (JObject)after[i];
            bool changed = B(actual, "changed");
            Check(
                N(expected, "bookingId") == N(actual, "bookingId") &&
                N(expected, "childId") == N(actual, "childId") &&
                S(expected, "status", 12) == S(actual, "status", 12));
            Check(N(actual, "attendanceRevision", 0, int.MaxValue) ==
                N(expected, "expectedRevision", 0, int.MaxValue - 1) +
                (changed ? 1 : 0));
            long id = N(expected, "attendanceId", 0);
            Check(id > 0 ? N(actual, "attendanceId") == id :
                changed ? N(actual, "attendanceId") > 0 :
                N(actual, "attendanceId", 0) == 0);
        }
    }
    /// <summary>
    /// When direct is true, r answers this very request, and its term, scope, rows and requestHash
    /// are bound to q. Otherwise only the header and requestId are tied to q, while rows, counts
    /// and stamp are still checked for shape and consistency.
    /// </summary>
    private static JObject Receipt(
        JObject q, JObject r, bool direct)
    {
        var output = Header(q, r, "center_attendance_save");
        Check(B(r, "canWrite") && !B(r, "licenseReadOnly"));
        Check(S(r, "operation", 80) == "almanac.kindergarten" &&
            Uuid(r, "requestId") == Uuid(q, "requestId"));
        Digest(r, "requestHash"); Digest(r, "scope"); N(r, "termId"); N(r, "eventId");
        var rows = Rows(A(r, "rows"), true);
        // Every saved row must be in state none or draft.
        Check(rows.OfType<JObject>().All(row =>
            S(row, "attendanceState", 16) is "none" or "draft"));
        // changedCount starts at 1, so a save receipt that changed nothing is rejected.
        long changed = N(r, "changedCount", 1, 200);
        Check(rows.OfType<JObject>().Count(row => B(row, "changed")) == changed);
        var stamp = O(r, "stamp"); Stamp(stamp);
        // The stamp must name the same actor and role as the header, and the first ten characters
        // of localTime, its yyyy-MM-dd date, must equal the business date.
        Check(N(stamp, "actorUserId") == N(r, "actorUserId") &&
            N(stamp, "actorRole") == N(r, "actorRole") &&
            stamp.Value<string>("localTime")[..10] == Date(r, "businessDate"));
        if (direct)
        {
            Check(N(r, "termId") == N(q, "termId") &&
                Digest(r, "scope") == Digest(q, "expectedScope"));
            // The hash covers q serialized compactly in its current property order, so the same
            // fields in a different order give a different hash.
            Check(Digest(r, "requestHash") == Convert.ToHexString(
                SHA256.HashData(Encoding.UTF8.GetBytes(
                    "almanac.kindergarten\n" + q.ToString(Formatting.None)))));
            // Request rows are read again through InputRows, so BindRows compares validated rows.
            BindRows(InputRows(A(q, "rows")), rows);
        }
        foreach (string k in new[] { "operation", "requestId", "requestHash",
            "termId", "eventId", "scope", "changedCount" })
            output[k] = r[k]!.DeepClone();
        output["rows"] = rows;
        output["stamp"] = stamp.DeepClone();
        return output;
    }
    /// <summary>
    /// Validates one history entry of the given term and returns a clone. Before rows lack
    /// "changed" and after rows have it; a row counts as changed exactly when its status moved.
    /// </summary>
    private static JObject History(JObject o, long term)
    {
        Exact(o, "id", "termId", "actorUserId", "actorRole", "reason", "stamp",
            "sourceScope", "changedCount", "beforeRows", "afterRows");
        N(o, "id"); Check(N(o, "termId") == term);
        N(o, "actorUserId", 1, int.MaxValue); Check(Role(N(o, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher)));
        S(o, "reason", 1000); Digest(o, "sourceScope");
        var stamp = O(o, "stamp"); Stamp(stamp);
        Check(N(stamp, "actorUserId") == N(o, "actorUserId") &&
            N(stamp, "actorRole") == N(o, "actorRole"));
        var before = Rows(A(o, "beforeRows"), false);
        var after = Rows(A(o, "afterRows"), true);
        Check(before.Count == after.Count && N(o, "changedCount", 1, 200) ==
            after.OfType<JObject>().Count(row => B(row, "changed")));
        for (int i = 0; i < before.Count; i++)
        {
            JObject b = (JObject)before[i], a = (JObject)after[i];
            // Booking, enrollment and child fields must match exactly; only the attendance fields
            // may differ.
            foreach (string key in RowKeys.Where(k => k is not (
                "attendanceId" or "attendanceRevision" or
                "attendanceState" or "status")))
                Check(JToken.DeepEquals(b[key], a[key]));
            bool changed = B(a, "changed");
            Check(changed == (b.Value<string>("status") !=
                a.Value<string>("status")));
            // Builds a one-row request from the before row, using its revision as the expected
            // revision and the after status, so BindRows enforces the revision step and id rules
            // on the history row.
            BindRows(new JArray { new JObject {
                ["bookingId"]=b["bookingId"]!.DeepClone(),
                ["childId"]=b["childId"]!.DeepClone(),
                ["attendanceId"]=b["attendanceId"]!.DeepClone(),
                ["expectedRevision"]=b["attendanceRevision"]!.DeepClone(),
                ["status"]=a["status"]!.DeepClone() } },
                new JArray(a.DeepClone()));
            // Copy strips "changed", so an unchanged row must equal its before row in every field.
            if (!changed) Check(
                JToken.DeepEquals(b, Copy(a, RowKeys)));
            else Check(a.Value<string>("attendanceState") == "draft");
        }
        return (JObject)o.DeepClone();
    }
    /// <summary>
    /// Items must be objects whose ids fall strictly and stay below beforeId. Example: beforeId 100
    /// with ids 90 and 75 needs nextBeforeId 75, and an empty page needs 0.
    /// </summary>
    private static void Page(
        JObject q, JObject r, JArray items, string idKey)
    {
        Check(items.Count <= 50);
        long before = q.Value<long?>("beforeId") is null or 0
            ? long.MaxValue : q.Value<long>("beforeId");
        foreach (var t in items.OfType<JObject>())
        {
            long id = N(t, idKey);
            Check(id < before);
            before = id;
        }
        Check(items.OfType<JObject>().Count() == items.Count &&
            N(r, "nextBeforeId", 0) == (items.Count == 0
            ? 0 : before));
        // hasMore may be true only on a full page of 50.
        Check(!B(r, "hasMore") || items.Count == 50);
    }
}
