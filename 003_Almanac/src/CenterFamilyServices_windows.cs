/*
 * Checks requests and server replies for the education center's family progress reads and its
 * publication actions, and runs family reads for the signed-in student or parent. ValidateInput
 * rejects bad requests before they are sent. Validate rechecks the request, then checks the reply
 * field by field against it and rebuilds it from only the checked keys. Any failed check becomes
 * an AlmanacContractException. CenterFamilyService fixes the caller's identity when it is built,
 * and rejects a read whose identity changed or that a newer read or invalidation overtook.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

/// <summary>
/// Every check throws AlmanacValueException on failure, and Validate turns all of them into one
/// contract error, so a caller never sees which field failed.
/// </summary>
internal static class CenterFamilyContracts
{
    /// <summary>
    /// Lists the six actions this contract covers; ValidateInput requires one of them.
    /// </summary>
    internal static bool Handles(JObject d) { string action = d.Value<string>("action"); return action == "center_family_read" || action == "center_publication_options" || action == "center_publication_save" || action == "center_publication_revoke" || action == "center_publication_status" || action == "center_publication_history"; }
    static void Check(bool ok) { if (!ok) throw new AlmanacValueException(false); }
    /// <summary>
    /// Requires a JSON integer token, so a numeric string such as "5" fails. With the default min
    /// of 1, zero and negatives are rejected unless a caller lowers min.
    /// </summary>
    static long N(JObject o, string key, long min = 1, long max = long.MaxValue) { Check(o[key] is { Type: JTokenType.Integer } && long.TryParse(o[key].ToString(), out _)); long v = o.Value<long>(key); Check(v >= min && v <= max); return v; }
    /// <summary>
    /// Strings must be non-empty unless empty is true, and at most max characters long.
    /// </summary>
    static string S(JObject o, string key, int max = 12000, bool empty = false) { Check(o[key] is { Type: JTokenType.String }); string v = o.Value<string>(key); Check(v.Length <= max && (empty || v.Length > 0)); return v; }
    static void Flag(JObject o, string key) => Check(o[key] is { Type: JTokenType.Boolean });
    /// <summary>
    /// Exactly 64 hex digits, in either case.
    /// </summary>
    static void Hash(JObject o, string key) { string v = S(o, key, 64); Check(v.Length == 64 && v.All(Uri.IsHexDigit)); }
    /// <summary>
    /// Only the exact yyyy-MM-dd form passes, such as 2024-03-09; a time part or a single-digit
    /// month fails.
    /// </summary>
    static void Date(JObject o, string key) => Check(DateOnly.TryParseExact(S(o, key, 10), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out _));
    /// <summary>
    /// The timestamp must parse and carry a zero offset, as with a trailing Z or +00:00.
    /// </summary>
    static void Instant(JObject o, string key) => Check(DateTimeOffset.TryParse(S(o, key, 50), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out DateTimeOffset at) && at.Offset == TimeSpan.Zero);
    /// <summary>
    /// The 36-character limit allows the hyphenated and plain forms but not braced ones; an
    /// all-zero GUID is rejected.
    /// </summary>
    static void RequestId(JObject o) => Check(Guid.TryParse(S(o, "requestId", 36), out Guid id) && id != Guid.Empty);
    /// <summary>
    /// Builds a new object from only the named keys, deep-cloned, so unchecked fields in the reply
    /// never reach the caller.
    /// </summary>
    static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k].DeepClone())));
    static IdentityScope Scope(JObject o) => IdentityScope.For(o.Value<string>("companyGuid"), "education_center");
    /// <summary>
    /// A value of 0 is allowed only when min is 0, and then it skips the id scope check; childId
    /// uses this to mean all children.
    /// </summary>
    static void Entity(JObject o, string key, string module, long min = 1) { long v = N(o, key, min, long.MaxValue); if (v > 0) EntityId.Read(Scope(o), module, v); }

    /// <summary>
    /// Rejects a request unless it names a covered action, has the right role for that action and
    /// holds only the fields that action permits.
    /// </summary>
    internal static void ValidateInput(JObject d)
    {
        Check(Handles(d));
        // Actor ids are capped at int.MaxValue, matching the int actor id that CenterFamilyService
        // sends.
        InstitutionId.Read(S(d, "companyGuid", 36)); N(d, "expectedActorUserId", max: int.MaxValue);
        string action = S(d, "action", 40);
        long role = N(d, "expectedActorRole");
        // Starts a whitelist of field names that each branch extends; the final check rejects any
        // other field.
        var allowed = new HashSet<string>(["companyGuid", "action", "expectedActorUserId", "expectedActorRole"]);
        if (action == "center_family_read")
        {
            // Only Student or Parent callers may read family data.
            Check(role is (int)User_Role.Student or (int)User_Role.Parent);
            allowed.UnionWith(["childId", "page"]); Entity(d, "childId", "ec_children", 0); N(d, "page", 0, 100000);
        }
        else
        {
            // Publication actions need a role whose enum value lies from Owner to Manager
            // inclusive.
            Check(role is >= (int)User_Role.Owner and <= (int)User_Role.Manager);
            if (action == "center_publication_options") { allowed.Add("page"); N(d, "page", 0, 100000); }
            if (action == "center_publication_history") { allowed.UnionWith(["sourceId", "beforeId"]); Entity(d, "sourceId", "ec_progress"); N(d, "beforeId", 0); }
            if (action == "center_publication_status") { allowed.Add("requestId"); RequestId(d); }
            if (action is "center_publication_save" or "center_publication_revoke")
            {
                // expectedRevision stops at int.MaxValue - 1 so that the receipt's revision, which
                // must be one higher, still fits an int.
                allowed.UnionWith(["sourceId", "expectedRevision", "expectedCenterPublicationVersion", "requestId", "reason"]); Entity(d, "sourceId", "ec_progress"); N(d, "expectedRevision", 0, int.MaxValue - 1);
                // Only publication contract version 1 is accepted, and reason must contain more
                // than whitespace.
                Check(N(d, "expectedCenterPublicationVersion") == 1); RequestId(d); Check(!string.IsNullOrWhiteSpace(S(d, "reason", 1000)));
                if (action == "center_publication_save")
                {
                    allowed.UnionWith(["expectedSourceScope", "audience"]); Hash(d, "expectedSourceScope"); string audience = S(d, "audience", 10); Check(audience is "family" or "child" or "both");
                }
                else Check(N(d, "expectedRevision", 1) > 0);
            }
        }
        // Runs last, so a field added by the wrong action, such as audience on a revoke, fails
        // here.
        Check(d.Properties().All(p => allowed.Contains(p.Name)));
    }

    /// <summary>
    /// Checks the reply's common header against the request and keeps only those header keys.
    /// Publication replies must also repeat the action.
    /// </summary>
    static JObject Header(JObject request, JObject result, bool family)
    {
        Check(AlmanacContract.Supports(result, family ? "centerFamilyReadVersion" : "centerPublicationVersion"));
        AlmanacIdentityContract.RequireSameInstitution(S(result, "companyGuid", 36), request.Value<string>("companyGuid"));
        // The reply must name the same user and role the request expected.
        Check(N(result, "actorUserId") == N(request, "expectedActorUserId") && N(result, "actorRole") == N(request, "expectedActorRole")); Flag(result, "canWrite");
        if (!family) Check(S(result, "action", 40) == request.Value<string>("action"));
        return family ? Keep(result, "centerFamilyReadVersion", "companyGuid", "actorUserId", "actorRole", "canWrite") : Keep(result, "centerPublicationVersion", "companyGuid", "actorUserId", "actorRole", "canWrite", "action");
    }

    /// <summary>
    /// Checks a save or revoke receipt. A save must come back with active true and a revoke with
    /// active false.
    /// </summary>
    static JObject Receipt(JObject request, JObject r)
    {
        Check(AlmanacContract.Supports(r, "centerPublicationVersion")); AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), request.Value<string>("companyGuid"));
        Check(N(r, "actorUserId") == N(request, "expectedActorUserId") && N(r, "actorRole") == N(request, "expectedActorRole")); Flag(r, "canWrite"); RequestId(r);
        // The receipt must repeat the request's requestId and carry the fixed operation name.
        Check(S(r, "requestId", 36) == request.Value<string>("requestId") && S(r, "operation", 40) == "almanac.kindergarten"); string action = S(r, "action", 40); Check(action is "center_publication_save" or "center_publication_revoke"); Hash(r, "requestHash"); Entity(r, "sourceId", "ec_progress");
        N(r, "sourceRevision", 1, int.MaxValue); N(r, "revision", 1, int.MaxValue); N(r, "eventId"); Flag(r, "active"); Check(r.Value<bool>("active") == (action == "center_publication_save")); string audience = S(r, "audience", 10); Check(audience is "family" or "child" or "both");
        // Status requests hold no source, revision or audience, so only direct save and revoke
        // replies are compared with them.
        if (request.Value<string>("action") != "center_publication_status")
        {
            // The revision must be one past the expected one: expectedRevision 3 must come back as
            // revision 4.
            Check(action == request.Value<string>("action") && N(r, "sourceId", 1, long.MaxValue) == N(request, "sourceId", 1, long.MaxValue) && N(r, "revision", 1, long.MaxValue) == N(request, "expectedRevision", 0, long.MaxValue) + 1);
            // The hash covers the fixed prefix and a newline followed by the compact request JSON.
            // Convert.ToHexString produces uppercase hex and the comparison is exact, so only an
            // uppercase hash matches.
            Check(S(r, "requestHash", 64) == Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes("almanac.kindergarten\n" + request.ToString(Formatting.None)))));
            if (action == "center_publication_save") Check(audience == request.Value<string>("audience"));
        }
        return Keep(r, "centerPublicationVersion", "companyGuid", "actorUserId", "actorRole", "canWrite", "action", "operation", "requestId", "requestHash", "sourceId", "sourceRevision", "revision", "active", "audience", "eventId");
    }

    /// <summary>
    /// The uncertain flag is passed into the thrown contract exception unchanged. The request is
    /// checked again too, so a bad request also ends as a contract error.
    /// </summary>
    internal static JObject Validate(JObject request, JObject result, bool uncertain)
    {
        try
        {
            // Save and revoke replies are receipts with no separate header, so they return right
            // after the receipt check.
            ValidateInput(request); string action = request.Value<string>("action"); if (action is "center_publication_save" or "center_publication_revoke") return Receipt(request, result);
            bool family = action == "center_family_read"; JObject o = Header(request, result, family);
            if (action == "center_publication_status")
            {
                // An unknown status must come with a null receipt; a completed status must come
                // with a receipt that passes the full receipt check.
                RequestId(result); Check(result.Value<string>("requestId") == request.Value<string>("requestId")); string status = S(result, "status", 20); Check(status is "unknown" or "completed"); o["requestId"] = result["requestId"].DeepClone(); o["status"] = status;
                if (status == "completed")
                {
                    Check(result["receipt"] is JObject); o["receipt"] = Receipt(request, (JObject)result["receipt"]);
                }
                else
                {
                    Check(result["receipt"] is { Type: JTokenType.Null });
                    o["receipt"] = JValue.CreateNull();
                }
                return o;
            }
            if (action == "center_publication_history")
            {
                // History pages hold at most 50 entries, and the reply must repeat the requested
                // sourceId.
                Check(N(result, "sourceId", max: long.MaxValue) == N(request, "sourceId", max: long.MaxValue)); Flag(result, "hasMore"); N(result, "nextBeforeId", 0, long.MaxValue); Check(result["items"] is JArray history && history.Count <= 50);
                var list = new JArray();
                HashSet<long> seen = []; long previous = long.MaxValue;
                foreach (JToken item in (JArray)result["items"])
                {
                    // Ids must be unique, strictly falling and below beforeId when it is non-zero;
                    // for example beforeId 200 allows 150, 120, 90 but not 120 then 150.
                    Check(item is JObject); var h = (JObject)item; long id = N(h, "id", max: long.MaxValue); Check(seen.Add(id) && id < previous && (request.Value<long>("beforeId") == 0 || id < request.Value<long>("beforeId"))); previous = id; N(h, "revision", max: int.MaxValue); N(h, "sourceRevision", max: int.MaxValue); N(h, "actorId", max: int.MaxValue); Flag(h, "active"); string audience = S(h, "audience", 10); Check(audience is "family" or "child" or "both"); S(h, "reason", 1000); Instant(h, "at");
                    list.Add(Keep(h, "id", "sourceRevision", "revision", "active", "audience", "actorId", "reason", "at"));
                }
                // When hasMore is true the page must be full and nextBeforeId must equal its
                // lowest id: 50 items ending at id 71 need nextBeforeId 71. Otherwise nextBeforeId
                // must be 0.
                Check(result.Value<bool>("hasMore") ? list.Count == 50 && result.Value<long>("nextBeforeId") == previous : result.Value<long>("nextBeforeId") == 0);
                o["sourceId"] = result["sourceId"].DeepClone(); o["items"] = list; o["hasMore"] = result["hasMore"].DeepClone(); o["nextBeforeId"] = result["nextBeforeId"].DeepClone(); return o;
            }
            // The options and family paths share this page check. Family pages hold up to 50
            // items, publication option pages up to 25.
            Check(N(result, "page", 0, long.MaxValue) == N(request, "page", 0, long.MaxValue)); Flag(result, "hasMore"); o["page"] = result["page"].DeepClone(); o["hasMore"] = result["hasMore"].DeepClone(); int max = family ? 50 : 25;
            Check(result["items"] is JArray items && items.Count <= max); var rows = new JArray(); HashSet<long> sources = [], children = [];
            if (family)
            {
                // Family readers can never write; the kind must be "family" for Parent
                // and "child" otherwise, and the echoed childId must match the request.
                Check(!result.Value<bool>("canWrite")); Flag(result, "licenseReadOnly"); Check(S(result, "kind", 10) == (request.Value<int>("expectedActorRole") == (int)User_Role.Parent ? "family" : "child")); Check(N(result, "childId", 0) == N(request, "childId", 0));
                // Up to 10000 children; ids must be unique and inside the institution's scope.
                Check(result["children"] is JArray scope && scope.Count <= 10000);
                var idsOut = new JArray();
                foreach (JToken child in (JArray)result["children"]) { Check(child is JObject); var h = (JObject)child; Check(children.Add(N(h, "id"))); EntityId.Read(Scope(request), "ec_children", h["id"]); S(h, "name"); idsOut.Add(Keep(h, "id", "name")); }
                // A student must see exactly one child, and a non-zero requested childId must be
                // among the children returned.
                Check(request.Value<int>("expectedActorRole") != (int)User_Role.Student || idsOut.Count == 1); Check(request.Value<long>("childId") == 0 || children.Contains(request.Value<long>("childId"))); o["children"] = idsOut; foreach (string key in new[] { "kind", "licenseReadOnly", "childId" }) o[key] = result[key].DeepClone();
            }
            foreach (JToken item in (JArray)result["items"])
            {
                // sourceIds must be unique within a page, and every child, program and source id
                // must belong to the caller's institution.
                Check(item is JObject); var p = (JObject)item; Check(sources.Add(N(p, "sourceId"))); EntityId.Read(Scope(request), "ec_progress", p["sourceId"]); EntityId.Read(Scope(request), "ec_children", N(p, "childId")); EntityId.Read(Scope(request), "ec_programs", N(p, "programId")); N(p, "sourceRevision", 1, int.MaxValue); S(p, "programName"); Date(p, "date"); Check(!string.IsNullOrWhiteSpace(S(p, "achievements")));
                if (family)
                {
                    // A family row must belong to a listed child, and to the requested one when
                    // childId is non-zero.
                    Check(children.Contains(N(p, "childId")) && (request.Value<long>("childId") == 0 || request.Value<long>("childId") == p.Value<long>("childId"))); N(p, "publicationRevision", 1, int.MaxValue); Instant(p, "publishedAt"); var row = Keep(p, "sourceId", "sourceRevision", "publicationRevision", "childId", "programId", "programName", "date", "achievements", "publishedAt");
                    // Only the Parent role receives the family note; other family
                    // readers get rows without it.
                    if (request.Value<int>("expectedActorRole") == (int)User_Role.Parent) { S(p, "familyNote", empty: true); row["familyNote"] = p["familyNote"].DeepClone(); }
                    rows.Add(row);
                }
                else
                {
                    // canPublish requires canWrite. active requires both publication and approved
                    // revisions above zero. effective requires active plus an approved revision
                    // equal to the current one, so sourceRevision 3 with approved 2 must not be
                    // effective.
                    S(p, "childName"); S(p, "familyNote", empty: true); Hash(p, "sourceScope"); N(p, "publicationRevision", 0, int.MaxValue); N(p, "approvedSourceRevision", 0, int.MaxValue); foreach (string key in new[] { "active", "effective", "canPublish" }) Flag(p, key); string audience = S(p, "audience", 10); Check(audience is "family" or "child" or "both"); Check(!p.Value<bool>("canPublish") || result.Value<bool>("canWrite")); Check(!p.Value<bool>("active") || p.Value<long>("publicationRevision") > 0 && p.Value<long>("approvedSourceRevision") > 0); Check(!p.Value<bool>("effective") || (p.Value<bool>("active") && p.Value<long>("approvedSourceRevision") == p.Value<long>("sourceRevision"))); rows.Add(Keep(p, "sourceId", "sourceRevision", "childId", "childName", "programId", "programName", "date", "achievements", "familyNote", "sourceScope", "canPublish", "publicationRevision", "active", "effective", "audience", "approvedSourceRevision"));
                }
            }
            // A family reply may claim more pages only when this page is full.
            if (family) Check(!result.Value<bool>("hasMore") || rows.Count == 50);
            o["items"] = rows; return o;
        }
        catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
    }
}

/// <summary>
/// Runs family reads for one student or parent whose identity is fixed when the service is built.
/// </summary>
internal sealed class CenterFamilyService
{
    User _user; User_Connection _school;
    /// <summary>
    /// _epoch counts started reads and invalidations; a read returns only if the count has not
    /// moved since it began.
    /// </summary>
    readonly string _company, _username; readonly int _actor; readonly User_Role _role; readonly KindergartenService _api; int _epoch;
    public CenterFamilyService(User user, User_Connection school) { _user = user; _school = school; _company = _school.Company_ID; _username = _user.Username; _actor = _user.ID; _role = _school.Role; _api = new KindergartenService(_user, _school); }
    /// <summary>
    /// Bumping the epoch makes any read now in flight throw instead of returning.
    /// </summary>
    internal void Invalidate() => Interlocked.Increment(ref _epoch);
    /// <summary>
    /// The identity is checked before and after the await. The read's epoch must still be the
    /// latest, so when two reads overlap, only the newer one returns.
    /// </summary>
    internal async Task<JObject> ReadAsync(long child, int page) { Current(); int epoch = Interlocked.Increment(ref _epoch); var result = await _api.PortalAsync("center_family_read", new JObject { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)_role, ["childId"] = child, ["page"] = page }); Current(); if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException(); return result; }
    /// <summary>
    /// Throws if the live user or school role no longer matches the captured values, if the role is
    /// not Student or Parent, if portal policy refuses the role, or if the school's institution
    /// changed.
    /// </summary>
    void Current() { if (_school.Role != _role || _role is not (User_Role.Student or User_Role.Parent) || _user.ID != _actor || !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase)) throw new DesktopAccessException(); DesktopAccessPolicy.RequirePortal(_role, null); AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company); }
}
