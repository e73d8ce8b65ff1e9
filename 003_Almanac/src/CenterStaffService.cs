/*
 * Lets a teacher read and save the education-center staff workspace through
 * KindergartenService.PortalAsync, and checks those portal requests and replies against a fixed
 * JSON contract. CenterStaffService keeps a deep copy of the last workspace read. SaveAsync checks
 * an edit against that copy, fetches the workspace again to confirm nothing changed, and then
 * posts the save. An epoch counter and a one-slot semaphore make a newer read or Invalidate void
 * any reply still in flight. CenterStaffWriteContract checks request shape, save receipts and
 * status replies, and adds write permissions on top of the read-only workspace contract; it turns
 * any mismatch into AlmanacContractException.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using System.Data;

namespace Almanac;

internal sealed class CenterStaffService
{
    private readonly User _user;
    private readonly User_Connection _school;
    /// <summary>
    /// Identity captured in the constructor; Require compares the live user and school against
    /// these, so a changed login or institution aborts any call.
    /// </summary>
    private readonly string _company, _username;
    private readonly int _actor;
    private readonly KindergartenService _api;
    /// <summary>
    /// Lets only one ReadAsync or SaveAsync talk to the portal at a time; StatusAsync does not take
    /// it.
    /// </summary>
    private readonly SemaphoreSlim _gate = new(1, 1);
    /// <summary>
    /// Raised by Invalidate; Send rejects a reply if this value changed after the caller captured
    /// it.
    /// </summary>
    private int _epoch;
    /// <summary>
    /// Deep copy of the last workspace reply; null means no read is current, and SaveAsync then
    /// refuses with client-stale-revision.
    /// </summary>
    private JObject? _snapshot;

    public CenterStaffService(User user, User_Connection school)
    {
        _user = user; _school = school; _company = _school.Company_ID; _username = _user.Username; _actor = _user.ID;
        _api = new KindergartenService(_user, _school);
    }
    /// <summary>
    /// The epoch is raised atomically before the snapshot is dropped, so any Send already waiting
    /// fails its epoch check.
    /// </summary>
    internal void Invalidate() { Interlocked.Increment(ref _epoch); _snapshot = null; }
    private void Require()
    {
        // The role must still be Teacher, and the user's ID and username (case-insensitive) must
        // still equal the values captured in the constructor.
        if (_school.Role != User_Role.Teacher || _user.ID != _actor
            || !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase))
            throw new DesktopAccessException();
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
    }
    /// <summary>
    /// Base envelope for all three actions; it names the expected actor and role so the contract
    /// can compare them with the server's echo.
    /// </summary>
    private JObject Request(string action, string date) => new()
    {
        ["companyGuid"] = InstitutionId.Read(_company).WireValue,
        ["action"] = action, ["date"] = date,
        ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)User_Role.Teacher,
    };
    private async Task<JObject> Send(JObject request, int epoch)
    {
        // Identity is checked on both sides of the await, because the user or school may change
        // while the portal call is pending.
        Require();
        var result = await _api.PortalAsync(request.Value<string>("action")!, request);
        Require();
        // Example: read A captures epoch 5, then read B calls Invalidate and the epoch becomes 6;
        // when A's reply arrives, 5 != 6, so A throws and only B's result counts.
        if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
        return result;
    }
    internal async Task<JObject> ReadAsync(string date)
    {
        // Invalidate runs before the gate is awaited, so the newest read voids whichever read or
        // save holds the gate; the epoch captured next is the one this read must still match.
        Require(); Invalidate();
        var epoch = Volatile.Read(ref _epoch);
        await _gate.WaitAsync();
        try
        {
            var result = await Send(Request("center_staff_workspace", date), epoch);
            // Stored as a clone so the caller can change the returned object without altering what
            // SaveAsync compares against.
            _snapshot = (JObject)result.DeepClone();
            return result;
        }
        finally { _gate.Release(); }
    }
    private static (JObject Term, JObject Booking) Target(JObject snapshot, long term, long booking)
    {
        // SingleOrDefault throws if a term id or booking id matches more than once; a missing
        // term, children array or booking throws DesktopAccessException.
        var found = ((JArray)snapshot["terms"]!).OfType<JObject>().SingleOrDefault(t => t.Value<long>("id") == term);
        var booked = found?["children"] is JArray children
            ? children.OfType<JObject>().SingleOrDefault(c => c.Value<long>("bookingId") == booking)
            : null;
        return found is null || booked is null
            ? throw new DesktopAccessException()
            : (found, booked);
    }
    /// <summary>
    /// id and revision default to 0, meaning a new record; the contract requires both to be zero
    /// together.
    /// </summary>
    internal async Task<JObject> SaveAsync(long term, long booking, string module, JObject fields,
        long id = 0, int revision = 0)
    {
        Require();
        await _gate.WaitAsync();
        try
        {
            // The first round of checks runs against the snapshot from the last ReadAsync, without
            // a portal call.
            var old = _snapshot ?? throw new AlmanacEditConflictException("client-stale-revision");
            var target = Target(old, term, booking).Booking;
            // Any module other than ec_attendance is gated by canRecordProgress; the contract
            // later rejects modules other than the two known ones.
            var permission = module == "ec_attendance" ? "canRecordAttendance" : "canRecordProgress";
            if (!old.Value<bool>("canWrite") || !target.Value<bool>(permission))
                throw new DesktopAccessException();
            // For a child with no attendance yet, the snapshot holds id 0 and revision 0, so a
            // first recording passes 0/0.
            if (module == "ec_attendance" && (id != target.Value<long>("attendanceId") || revision != target.Value<int>("attendanceRevision")))
                throw new AlmanacEditConflictException("client-stale-revision");
            // For progress, id 0 adds a new card and skips this check; a nonzero id must name a
            // card in the snapshot with the same revision and canEdit true.
            if (module == "ec_progress" && id > 0 && !((JArray)target["progress"]!).OfType<JObject>().Any(
                p => p.Value<long>("id") == id && p.Value<int>("revision") == revision && p.Value<bool>("canEdit")))
                throw new DesktopAccessException();
            // Read inside the gate; a ReadAsync or Invalidate during the refetch or the save makes
            // Send throw.
            var epoch = Volatile.Read(ref _epoch);
            var date = old.Value<string>("date")!;
            // Fetches the snapshot's date again, so the checks below run against the server's
            // current state.
            var current = await Send(Request("center_staff_workspace", date), epoch);
            var targetBooking = Target(current, term, booking).Booking;
            // A different staffScope hash means the teacher's scope changed after the snapshot was
            // taken.
            if (current.Value<string>("staffScope") != old.Value<string>("staffScope"))
                throw new AlmanacEditConflictException("center-staff-scope");
            // The same revision checks, now against fresh data; a mismatch here means another save
            // happened in between, so it is reported as revision-conflict.
            if (module == "ec_attendance" && (targetBooking.Value<long>("attendanceId") != id
                || targetBooking.Value<int>("attendanceRevision") != revision))
                throw new AlmanacEditConflictException("revision-conflict");
            if (module == "ec_progress" && id > 0 && !((JArray)targetBooking["progress"]!).OfType<JObject>().Any(
                p => p.Value<long>("id") == id && p.Value<int>("revision") == revision && p.Value<bool>("canEdit")))
                throw new AlmanacEditConflictException("revision-conflict");
            var request = Request("center_staff_save", date);
            // Must be 1; ValidateInput rejects any other value.
            request["expectedCenterStaffWriteVersion"] = 1;
            // A new GUID per attempt; the receipt must echo it, and StatusAsync accepts a request
            // id to ask about a save.
            request["requestId"] = Guid.NewGuid().ToString("D");
            // Already confirmed equal to the fresh workspace's scope above.
            request["expectedStaffScope"] = old["staffScope"]!.DeepClone();
            request["termId"] = term; request["bookingId"] = booking; request["module"] = module;
            // Receipt hashes this request's compact JSON in the order built here, so adding or
            // reordering properties changes the expected hash.
            request["id"] = id; request["expectedRevision"] = revision;
            request["fields"] = fields.DeepClone();
            // Cleared before sending, so after a save, whether it succeeds or fails, a new
            // ReadAsync is needed before the next save.
            _snapshot = null;
            return await Send(request, epoch);
        }
        catch { _snapshot = null; throw; }
        finally { _gate.Release(); }
    }
    /// <summary>
    /// Neither takes the gate nor invalidates, but still fails if the epoch moves during the call.
    /// </summary>
    internal Task<JObject> StatusAsync(string request, string date)
    {
        var json = Request("center_staff_status", date);
        json["requestId"] = request;
        return Send(json, Volatile.Read(ref _epoch));
    }
}

internal static class CenterStaffWriteContract
{
    internal static bool Handles(JObject d) => d.Value<string>("action") is "center_staff_workspace" or "center_staff_save" or "center_staff_status";

    /// <summary>
    /// Each failed check throws AlmanacValueException(false); Validate converts these into
    /// AlmanacContractException.
    /// </summary>
    private static void Check(bool ok) { if (!ok) throw new AlmanacValueException(false); }
    /// <summary>
    /// Requires an integer token that fits in a long and is at least min; the default min of 1
    /// rejects 0, so optional ids and revisions pass min 0.
    /// </summary>
    private static long N(JObject o, string k, long min = 1) { Check(o[k] != null && o[k]!.Type == JTokenType.Integer && long.TryParse(o[k]!.ToString(), out _)); var value = o.Value<long>(k); Check(value >= min); return value; }
    /// <summary>
    /// Requires a string of at most max characters, non-empty unless empty is true.
    /// </summary>
    private static string S(JObject o, string k, int max = 12000, bool empty = false) { Check(o[k]?.Type == JTokenType.String); var s = o.Value<string>(k)!; Check(s.Length <= max && (empty || s.Length > 0)); return s; }
    private static void Flag(JObject o, string k) => Check(o[k]?.Type == JTokenType.Boolean);
    /// <summary>
    /// Exactly 64 hex digits of either case, the length of a hex SHA-256 digest.
    /// </summary>
    private static void Hash(JObject o, string k) { var s = S(o, k, 64); Check(s.Length == 64 && s.All(Uri.IsHexDigit)); }
    private static void RequestId(JObject d) { Check(Guid.TryParse(S(d, "requestId", 36), out var id) && id != Guid.Empty); }
    /// <summary>
    /// Copies only the listed keys and drops everything else; a listed key that is absent throws.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k]!.DeepClone())));
    internal static void ValidateInput(JObject d)
    {
        Check(Handles(d)); InstitutionId.Read(S(d, "companyGuid", 36)); Check(N(d, "expectedActorUserId") <= int.MaxValue && N(d, "expectedActorRole") == (int)User_Role.Teacher);
        Check(DateOnly.TryParseExact(S(d, "date", 10), "yyyy-MM-dd",
            System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out _));
        // Keys every action may carry; each action adds its own, and the final check rejects any
        // other property.
        var allowed = new HashSet<string>(["companyGuid", "action", "date", "expectedActorUserId", "expectedActorRole"]);
        if (d.Value<string>("action") == "center_staff_status") { allowed.Add("requestId"); RequestId(d); }
        if (d.Value<string>("action") == "center_staff_save")
        {
            allowed.UnionWith(["requestId", "expectedCenterStaffWriteVersion", "expectedStaffScope", "module", "termId", "bookingId", "id", "expectedRevision", "fields"]);
            RequestId(d); Check(N(d, "expectedCenterStaffWriteVersion") == 1);
            Hash(d, "expectedStaffScope");
            var scope = IdentityScope.For(d.Value<string>("companyGuid")!, "education_center");
            EntityId.Read(scope, "ec_terms", N(d, "termId")); EntityId.Read(scope, "ec_bookings", N(d, "bookingId"));
            var module = S(d, "module", 30);
            Check(module is "ec_attendance" or "ec_progress");
            var id = N(d, "id", 0);
            if (id > 0) EntityId.Read(scope, module, id);
            var revision = N(d, "expectedRevision", 0);
            // Revision stays below int.MaxValue so the receipt's revision + 1 still fits an int;
            // id 0 with revision 0 creates, and e.g. id 42 with revision 3 edits.
            Check(revision < int.MaxValue && (id == 0) == (revision == 0));
            Check(d["fields"] is JObject);
            var fields = (JObject)d["fields"]!;
            var keys = module == "ec_attendance" ? new[] { "status" } : new[] { "achievements", "familyNote", "internalNote" };
            // Fields must hold exactly these keys, with no extras and none missing.
            Check(fields.Properties().Count() == keys.Length && fields.Properties().All(p => keys.Contains(p.Name)));
            // status and achievements must be non-empty; familyNote and internalNote may be empty.
            foreach (var key in keys) S(fields, key, 12000, key is not ("status" or "achievements"));
            if (module == "ec_attendance") Check(fields.Value<string>("status") is "present" or "absent" or "announced");
            else Check(!string.IsNullOrWhiteSpace(fields.Value<string>("achievements")));
        }
        Check(d.Properties().All(p => allowed.Contains(p.Name)));
    }
    private static JObject Receipt(JObject request, JObject r)
    {
        // These checks apply to every receipt, whether it answers a save directly or is embedded
        // in a status reply.
        Check(AlmanacContract.Supports(r, "centerStaffWriteVersion"));
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), request.Value<string>("companyGuid")!);
        Check(N(r, "actorUserId") == N(request, "expectedActorUserId")
            && N(r, "actorRole") == (int)User_Role.Teacher && S(r, "date", 10) == request.Value<string>("date"));
        RequestId(r); Check(S(r, "requestId", 36) == request.Value<string>("requestId")
            && S(r, "operation", 40) == "almanac.kindergarten" && S(r, "action", 40) == "center_staff_save");
        Hash(r, "requestHash");
        var module = S(r, "module", 30);
        Check(module is "ec_attendance" or "ec_progress");
        var scope = IdentityScope.For(request.Value<string>("companyGuid")!, "education_center");
        EntityId.Read(scope, module, N(r, "id"));
        EntityId.Read(scope, "ec_terms", N(r, "termId")); EntityId.Read(scope, "ec_bookings", N(r, "bookingId"));
        Check(N(r, "revision") <= int.MaxValue);
        // Only a save request carries module, ids and expectedRevision, so a status request skips
        // the comparisons below.
        if (request.Value<string>("action") == "center_staff_save")
        {
            // Example: expectedRevision 0 for a new record requires receipt revision 1;
            // expectedRevision 3 requires 4.
            Check(S(r, "module", 30) == request.Value<string>("module")
                && N(r, "termId") == N(request, "termId") && N(r, "bookingId") == N(request, "bookingId")
                && N(r, "revision") == N(request, "expectedRevision", 0) + 1);
            // For a new record (request id 0), the server-assigned id is accepted as is.
            Check(N(request, "id", 0) == 0 || N(request, "id") == N(r, "id"));
            // Convert.ToHexString yields uppercase and the comparison is ordinal, so the server's
            // hash must be uppercase; the hashed text is the operation name, a newline, then the
            // request's compact JSON.
            Check(S(r, "requestHash", 64) == Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(
                System.Text.Encoding.UTF8.GetBytes("almanac.kindergarten\n" + request.ToString(Formatting.None)))));
        }
        // The caller gets only these receipt fields.
        return Keep(r, "centerStaffWriteVersion", "companyGuid", "actorUserId", "actorRole",
            "operation", "action", "requestId", "requestHash", "date", "module", "termId",
            "bookingId", "id", "revision");
    }
    internal static JObject Validate(JObject request, JObject result, bool uncertain)
    {
        try
        {
            // The request is revalidated first; the action then picks which reply shape is
            // expected.
            ValidateInput(request); var action = request.Value<string>("action")!;
            if (action == "center_staff_save") return Receipt(request, result);
            Check(AlmanacContract.Supports(result, "centerStaffWriteVersion"));
            if (action == "center_staff_status")
            {
                AlmanacIdentityContract.RequireSameInstitution(S(result, "companyGuid", 36), request.Value<string>("companyGuid")!);
                Check(N(result, "actorUserId") == N(request, "expectedActorUserId")
                    && N(result, "actorRole") == (int)User_Role.Teacher && S(result, "date", 10) == request.Value<string>("date")
                    && S(result, "requestId", 36) == request.Value<string>("requestId"));
                var status = S(result, "status", 20);
                Check(status is "unknown" or "completed");
                var r = Keep(result, "centerStaffWriteVersion", "companyGuid", "actorUserId", "actorRole", "date", "requestId", "status");
                // A completed status must carry a receipt object, checked against the status
                // request; unknown must carry an explicit JSON null.
                if (status == "completed"){ Check(result["receipt"] is JObject); r["receipt"] = Receipt(request, (JObject)result["receipt"]!); }
                else { Check(result["receipt"] != null && result["receipt"]!.Type == JTokenType.Null); r["receipt"] = JValue.CreateNull(); }
                return r;
            }
            // A workspace reply is first run through the read-only CenterStaffContract on copies,
            // with the action renamed and canWrite forced false; write fields are then taken from
            // the raw result.
            var read = (JObject)request.DeepClone(); read["action"] = "center_staff_read";
            var shared = (JObject)result.DeepClone(); Flag(result, "canWrite"); Flag(result, "licenseReadOnly");
            // A writable workspace is exactly one that is not license read-only.
            Check(result.Value<bool>("canWrite") == !result.Value<bool>("licenseReadOnly"));
            shared["canWrite"] = false;
            var response = CenterStaffContract.Validate(read, shared);
            Hash(result, "staffScope");
            response["centerStaffWriteVersion"] = 1; response["staffScope"] = result["staffScope"]!.DeepClone();
            response["canWrite"] = result["canWrite"]!.DeepClone();
            // Each optional feature version is copied as 1 only when it is present and supported.
            if (result.Property("centerBulkAttendanceVersion") is not null)
            { Check(AlmanacContract.Supports(result, "centerBulkAttendanceVersion")); response["centerBulkAttendanceVersion"] = 1; }
            if (result.Property("centerVisitVersion") is not null)
            { Check(AlmanacContract.Supports(result, "centerVisitVersion")); response["centerVisitVersion"] = 1; }
            if (result.Property("centerSessionReportVersion") is not null)
            { Check(AlmanacContract.Supports(result, "centerSessionReportVersion")); response["centerSessionReportVersion"] = 1; }
            // Indexes raw terms by id; duplicate term ids throw here and surface as a contract
            // error.
            var sharedTerms = ((JArray)result["terms"]!).OfType<JObject>().ToDictionary(t => t.Value<long>("id"));
            foreach (var term in ((JArray)response["terms"]!).OfType<JObject>()) foreach (var child in ((JArray)term["children"]!).OfType<JObject>())
            {
                // Single requires exactly one raw child with the validated child's bookingId.
                var source = ((JArray)sharedTerms[term.Value<long>("id")]["children"]!).OfType<JObject>()
                    .Single(x => x.Value<long>("bookingId") == child.Value<long>("bookingId"));
                var attendance = N(source, "attendanceId", 0); var revision = N(source, "attendanceRevision", 0);
                // Attendance id and revision are zero together, as SaveAsync's 0/0 first-recording
                // check expects.
                Check(attendance == 0 == (revision == 0) && revision <= int.MaxValue);
                if (attendance > 0) EntityId.Read(IdentityScope.For(request.Value<string>("companyGuid")!, "education_center"), "ec_attendance", attendance);
                foreach (var key in new[] { "canRecordAttendance", "canRecordProgress" })
                { Flag(source, key); Check(!source.Value<bool>(key) || result.Value<bool>("canWrite")); child[key] = source[key]!.DeepClone(); }
                child["attendanceId"] = attendance; child["attendanceRevision"] = revision;
                // A missing or non-array progress value fails, as does one with more than 10000
                // cards.
                Check(source["progress"] is JArray progress && progress.Count <= 10000);
                var cards = new JArray(); var progressIds = new HashSet<long>();
                foreach (var token in (JArray)source["progress"]!)
                {
                    Check(token is JObject); var p = (JObject)token; var pid = N(p, "id");
                    // Duplicate progress ids within one child are rejected.
                    Check(progressIds.Add(pid));
                    EntityId.Read(IdentityScope.For(request.Value<string>("companyGuid")!, "education_center"), "ec_progress", pid);
                    Check(N(p, "revision") <= int.MaxValue);
                    Flag(p, "canEdit"); Check(!p.Value<bool>("canEdit") || result.Value<bool>("canWrite"));
                    foreach (var textKey in new[] { "achievements", "familyNote", "internalNote" }) S(p, textKey, 12000, textKey != "achievements");
                    // Each card is reduced to the keys SaveAsync and the editor use.
                    cards.Add(Keep(p, "id", "revision", "canEdit", "achievements", "familyNote", "internalNote"));
                }
                child["progress"] = cards;
            }
            // Any exception above is replaced by AlmanacContractException with a fixed user-facing
            // message, carrying the caller's uncertain flag.
            return response;
        }
        catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
    }
}
