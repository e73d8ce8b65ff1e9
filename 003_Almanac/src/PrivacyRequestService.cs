/*
 * Reads, searches and changes privacy request cases and per-category retention policies for one
 * institution through the "almanac.privacy-requests" endpoint of AlmanacApiClient. ReadAsync
 * caches a copy of the case and policy listing, and OptionsAsync caches a copy of one page of
 * candidate subjects. ChangeAsync builds each write only from those two caches, so only rows the
 * server last returned can be edited or named as a subject. ChangeAsync checks its payload with
 * ValidateInput. The static Validate compares a server reply with its request and returns a pruned
 * copy. A write clears both caches, so ReadAsync must run again before the next ChangeAsync.
 */
using System.Collections;
using System.Net.Http.Headers;
using System.Security;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using root;
using TranslateX;

namespace Almanac;

internal sealed class PrivacyRequestService
{
    private readonly User _user;
    private readonly User_Connection _school;
    /// <summary>
    /// Company and role are captured once at construction. Require compares the live connection
    /// against them, so the service stops working if the connection later moves to another
    /// institution or role.
    /// </summary>
    private readonly string _company;
    private readonly int _role;
    /// <summary>
    /// Deep copy of the last successful read. It is the only basis ChangeAsync accepts for write
    /// targets, revisions and institution type.
    /// </summary>
    private JObject? _snapshot;
    /// <summary>
    /// Deep copy of the last options page. A new case may only name a subject listed here.
    /// </summary>
    private JObject? _choices;
    /// <summary>
    /// Nine retention categories. Validation rejects a category outside this list, and a read reply
    /// may hold at most this many policies.
    /// </summary>
    internal static readonly string[] Categories =
    [
        "student_records", "assessment_results", "attendance", "communications",
        "audit_security", "health", "social", "financial", "guardianship"
    ];
    public PrivacyRequestService(User user, User_Connection school)
    {
        _user = user;
        _school = school;
        _company = _school.Company_ID;
        _role = (int)_school.Role;
    }
    /// <summary>
    /// Clearing both caches forces a fresh ReadAsync, and for a new case a fresh OptionsAsync,
    /// before ChangeAsync will run again.
    /// </summary>
    internal void Invalidate() => (_snapshot, _choices) = (null, null);
    /// <summary>
    /// Runs the governance and sensitive-data policy checks, where write selects the Write
    /// operation. It then throws DesktopAccessException if the connection's role no longer matches
    /// the captured one.
    /// </summary>
    private void Require(bool write = false)
    {
        DesktopAccessPolicy.Require(_school.Role, "governance");
        SensitiveDataAccess.RequireAll(
            _school.Role,
            write ? SensitiveDataAccess.Operation.Write : SensitiveDataAccess.Operation.Read);
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
        if ((int)_school.Role != _role)
            throw new DesktopAccessException();
    }
    /// <summary>
    /// Base payload shared by every action. The page number is 0 unless a listing action supplies
    /// one.
    /// </summary>
    private JObject Request(string action, int page = 0) => new()
    {
        ["companyGuid"] = InstitutionId.Read(_company).WireValue,
        ["action"] = action,
        ["page"] = page
    };
    /// <summary>
    /// Require runs both before and after the await, so a change of role or institution during the
    /// call is caught. The reply must also name this user and the captured role as the actor.
    /// </summary>
    private async Task<JObject> SendAsync(JObject request, bool write = false)
    {
        Require(write);
        var result = await AlmanacApiClient.SendAsync(_user, "almanac.privacy-requests", request, null, true, null, null);
        Require(write);
        if (result.Value<int>("actorUserId") != _user.ID || result.Value<int>("actorRole") != _role)
            throw new DesktopAccessException();
        return result;
    }
    internal async Task<JObject> ReadAsync(int page)
    {
        // The cache is cleared first, so a failed read leaves no stale snapshot behind.
        Invalidate();
        var result = await SendAsync(Request("read", page));
        _snapshot = (JObject)result.DeepClone();
        return result;
    }
    internal async Task<JObject> OptionsAsync(string kind, string search, int page)
    {
        // Old choices are dropped before the call, so a failed search cannot leave an earlier page
        // usable for ChangeAsync.
        _choices = null;
        var request = Request("options", page);
        request["subjectKind"] = kind;
        request["search"] = search.Trim();
        var result = await SendAsync(request);
        _choices = (JObject)result.DeepClone();
        return result;
    }
    internal Task<JObject> HistoryAsync(JObject row, int page, bool policy)
    {
        // The history of a policy row and of a case row come from different actions. The caller
        // chooses which one through policy. The result is not cached.
        var request = Request(policy ? "policy_history" : "history", page);
        request["id"] = row["id"]!.DeepClone();
        return SendAsync(request);
    }
    internal async Task<JObject> ChangeAsync(string action, JObject? selected, JObject fields)
    {
        Require(true);
        // No snapshot means no read since construction or since the last write. In that case the
        // caller must refresh first.
        if (_snapshot is null) throw new AlmanacEditConflictException("client-school-refresh-required");
        if (!_snapshot.Value<bool>("canWrite")) throw new DesktopAccessException();
        var next = Request(action);
        next["institutionType"] = _snapshot["institutionType"]!.DeepClone();
        next["expectedActorUserId"] = _user.ID;
        next["expectedActorRole"] = _role;
        // A caller can pass its own _requestId so that a retried write keeps the same id.
        // Otherwise a fresh GUID is used. Validate requires the reply to echo this id.
        next["requestId"] = fields.Value<string>("_requestId") ?? Guid.NewGuid().ToString("D");
        // Only the fields listed for this action are copied. An action with no list makes
        // InputFields throw before anything is sent.
        foreach (var key in InputFields(action)) next[key] = fields[key]?.DeepClone();
        if (action == "create")
        {
            // AXPRIVARANGE001: current persons only; no out-of-page fallback
            // may become the durable case subject.
            var subject = _choices?["items"] is not JArray choices ? null : choices.OfType<JObject>().SingleOrDefault(r =>
                r.Value<long>("id") == selected?.Value<long>("id") && r.Value<string>("kind") == selected?.Value<string>("kind"));
            // The options page must come from the same institution type as the snapshot. This
            // stops a subject found under one type from being filed under another.
            if (subject is null || _choices?.Value<string>("institutionType") != _snapshot.Value<string>("institutionType"))
                throw new DesktopAccessException();
            next["subjectId"] = subject["id"]!.DeepClone();
            next["subjectKind"] = subject["kind"]!.DeepClone();
            // A new case always starts at revision 0, and the server is expected to answer with
            // revision 1.
            next["revision"] = 0;
        }
        else
        {
            // Policy saves look up their target among the cached policies; decide and complete
            // look among the cached cases.
            var list = (JArray)_snapshot[action == "policy_save" ? "policies" : "items"]!;
            // The ?: binds looser than ??. A null selection gives null, while a selection whose id
            // and revision are absent from the snapshot throws an edit conflict. Example:
            // selecting id 5 at revision 2 when the snapshot holds revision 3 throws.
            JObject? current = selected is null ? null : list.OfType<JObject>().SingleOrDefault(r =>
                r.Value<long>("id") == selected.Value<long>("id") && r.Value<int>("revision") == selected.Value<int>("revision"))
                ?? throw new AlmanacEditConflictException("client-school-edit-conflict");
            // Only policy_save may run without a target. In that case id and revision become 0,
            // which creates a new policy.
            if (action != "policy_save" && current is null) throw new DesktopAccessException();
            next["id"] = current?.Value<long>("id") ?? 0;
            next["revision"] = current?.Value<int>("revision") ?? 0;
            // The revision of the cached policy for the case's category is sent along. It is 0
            // when the snapshot has no policy for that category.
            if (action is "decide" or "complete")
                next["policyRevision"] = ((JArray)_snapshot["policies"]!).OfType<JObject>()
                    .SingleOrDefault(p => p.Value<string>("category") == current!.Value<string>("category"))?.Value<int>("revision") ?? 0;
        }
        ValidateInput(next);
        // Caches are cleared before sending. So even a failed or uncertain write needs a new read
        // before the next change.
        Invalidate();
        return await SendAsync(next, true);
    }
    /// <summary>
    /// Lists the fields that each write action takes from the caller's input. Any other action
    /// throws AlmanacValueException.
    /// </summary>
    private static IEnumerable<string> InputFields(string action) => action switch
    {
        "create" => ["kind", "category", "scope", "requesterReference", "identityEvidence",
            "identityConfirmed", "receivedOn", "respondBy", "eventOn", "eventEvidence"],
        "policy_save" => ["category", "months", "startEvent", "basis", "hold",
            "holdEvidence", "expiryAction"],
        "decide" => ["decision", "review", "reviewConfirmed", "deliveryReference"],
        "complete" => ["resultReference", "resultSha256", "deliveryReference", "executionConfirmed"],
        _ => throw new AlmanacValueException(false)
    };
    /// <summary>
    /// Checks an outgoing payload and throws AlmanacValueException on the first violation. The
    /// checks grow stricter from read to options, then history, then the four write actions.
    /// </summary>
    internal static void ValidateInput(JObject d)
    {
        _ = InstitutionId.Read(d.Value<string>("companyGuid"));
        var action = d.Value<string>("action");
        // The page must be a JSON integer from 0 to 100000. For example, 100001 or the string "1"
        // are rejected.
        if (action is not ("read" or "options" or "history" or "policy_history"
            or "create" or "decide" or "complete" or "policy_save")
            || d["page"] is not JValue { Type: JTokenType.Integer } page ||
            d.Value<int>("page") is <0 or >100_000)
            throw new AlmanacValueException(false);
        if (action == "read") return;
        if (action == "options")
        {
            // The search text is counted after OptionsAsync trimmed it and must be at most 160
            // characters. An empty search passes.
            if (d.Value<string>("subjectKind") is not ("child" or "guardian" or "staff") ||
                d["search"] is not JValue { Type: JTokenType.String } ||
                d.Value<string>("search")!.Length > 160)
                throw new AlmanacValueException(false);
            return;
        }
        if (action is "history" or "policy_history" or "decide" or "complete")
            _ = IdentifierNumber.Read(d["id"], false, long.MaxValue);
        if (action is "history" or "policy_history") return;
        // Write checks. The request id must be a non-empty GUID. The revision must be an integer
        // from 0 up to int.MaxValue minus 1, so that revision plus 1 still fits. The expected role
        // must lie numerically between Owner and Manager.
        if (!Guid.TryParse(d.Value<string>("requestId"), out var rid) || rid == Guid.Empty
            || d.Value<string>("institutionType") is not ("school" or "kindergarten" or "education_center")
            || d["revision"] is not JValue { Type: JTokenType.Integer } || d.Value<long>("revision") is < 0 or >= int.MaxValue
            || d.Value<int>("expectedActorRole") is <(int)User_Role.Owner or >(int)User_Role.Manager)
            throw new AlmanacValueException(false);
        _ = IdentifierNumber.Read(d["expectedActorUserId"], false, int.MaxValue);
        if (action is "create" or "policy_save" && !Categories.Contains(d.Value<string>("category")))
            throw new AlmanacValueException(false);
        if (action == "create")
        {
            _ = IdentifierNumber.Read(d["subjectId"], false, long.MaxValue);
            // A create must carry revision 0 and a known subject kind and request kind.
            if (d.Value<int>("revision") != 0 || d.Value<string>("subjectKind") is not ("child" or "guardian" or "staff")
                || d.Value<string>("kind") is not ("access" or "export" or "rectify" or "erase" or "restrict"))
                throw new AlmanacValueException(false);
            Text(d, "scope", 2000); Text(d, "requesterReference", 1000);
            Text(d, "identityEvidence", 2000); Text(d, "eventEvidence", 2000);
            Confirmed(d, "identityConfirmed");
            // Each date must parse as a wire date, and the reply deadline may equal the received
            // date but may not be earlier.
            if (!AlmanacValues.TryWireDate(d.Value<string>("receivedOn"), out var received) ||
                !AlmanacValues.TryWireDate(d.Value<string>("respondBy"), out var deadline) ||
                deadline < received || !AlmanacValues.TryWireDate(d.Value<string>("eventOn"), out _))
                throw new AlmanacValueException(false);
        }
        else if (action == "policy_save")
        {
            // Policy id 0 means a new policy. Months must be 0 to 1200, and hold must be a real
            // JSON boolean.
            if (d["id"] is not JValue { Type: JTokenType.Integer } || d.Value<long>("id") < 0
                || d["months"] is not JValue { Type: JTokenType.Integer } ||
                d.Value<int>("months") is <0 or >1200 ||
                d.Value<string>("expiryAction") is not ("review" or "archive" or "restrict" or "erase")
                || d["hold"] is not JValue { Type: JTokenType.Boolean }) throw new AlmanacValueException(false);
            Text(d, "startEvent", 1000); Text(d, "basis", 2000); Text(d, "holdEvidence", 2000);
        }
        else
        {
            // Decide and complete act on an existing case, so the revision is at least 1.
            if (d.Value<int>("revision") < 1
                || d["policyRevision"] is not JValue { Type: JTokenType.Integer } || d.Value<int>("policyRevision") < 0)
                throw new AlmanacValueException(false);
            if (action == "decide")
            {
                if (d.Value<string>("decision") is not ("approve" or "refuse")) throw new AlmanacValueException(false);
                Text(d, "review", 2000); Confirmed(d, "reviewConfirmed");
                // A delivery reference is needed only when the request is refused.
                if (d.Value<string>("decision") == "refuse") Text(d, "deliveryReference", 1000);
            }
            else
            {
                Text(d, "resultReference", 1000); Text(d, "deliveryReference", 1000);
                Confirmed(d, "executionConfirmed");
                // The hash must be exactly 64 hex digits, and either letter case is accepted here.
                if (!System.Text.RegularExpressions.Regex.IsMatch(d.Value<string>("resultSha256") ?? "", @"\A[0-9a-fA-F]{64}\z"))
                    throw new AlmanacValueException(false);
            }
        }
    }
    /// <summary>
    /// The value must be a JSON string that is not blank after trimming, and its untrimmed length
    /// must not exceed max. For example, "   " fails, and so do 2001 characters when max is 2000.
    /// </summary>
    private static void Text(JObject d, string key, int max = 2000)
    {
        if (d[key] is not { Type: JTokenType.String } ||
            !(d.Value<string>(key)?.Trim().Length > 0) ||
            d.Value<string>(key)!.Length > max)
            throw new AlmanacValueException(false);
    }
    /// <summary>
    /// Only a JSON boolean true passes. The string "true" and the value false both fail.
    /// </summary>
    private static void Confirmed(JObject d, string key)
    {
        if (d[key] is not { Type: JTokenType.Boolean } || !d.Value<bool>(key))
            throw new AlmanacValueException(false);
    }
    /// <summary>
    /// Checks a server reply against the request that produced it. It returns a new object holding
    /// only the expected keys, each deep-copied. Any failure becomes an AlmanacContractException
    /// that carries the uncertain flag.
    /// </summary>
    internal static JObject Validate(JObject request, JObject result, bool uncertain)
    {
        try
        {
            var action = request.Value<string>("action")!;
            var top = new[] { "privacyVersion", "companyGuid", "institutionType", "actorUserId", "actorRole", "action" };
            // The reply must support privacyVersion, echo the action, and name one of the three
            // institution types.
            Same(AlmanacContract.Supports(result, "privacyVersion") && RequiredString(result, "action", uncertain) == action &&
                RequiredString(result, "institutionType", uncertain) is "school" or "kindergarten" or "education_center", uncertain);
            _ = InstitutionId.Read(RequiredString(result, "companyGuid", uncertain));
            AlmanacIdentityContract.RequireSameInstitution(
                result.Value<string>("companyGuid"), request.Value<string>("companyGuid"));
            Same(RequiredInteger(result["actorUserId"], uncertain) <= int.MaxValue &&
                result["actorRole"] is JValue { Type: JTokenType.Integer } &&
                result.Value<int>("actorRole") is >=(int)User_Role.Owner and <=(int)User_Role.Manager, uncertain);
            if (action is "create" or "decide" or "complete" or "policy_save")
            {
                // A write reply must confirm it was saved, echo the request id, actor and
                // institution type, and advance the revision by exactly one. For example, deciding
                // on revision 3 expects 4, and a create expects 1.
                Same(result["saved"] is JValue { Type: JTokenType.Boolean } &&
                    result.Value<bool>("saved") && RequiredString(result, "requestId", uncertain) == request.Value<string>("requestId") &&
                    result.Value<int>("actorUserId") == request.Value<int>("expectedActorUserId") &&
                    result.Value<int>("actorRole") == request.Value<int>("expectedActorRole") &&
                    result.Value<string>("institutionType") == request.Value<string>("institutionType") &&
                    RequiredInteger(result["revision"], uncertain) == request.Value<int>("revision") + 1, uncertain);
                Same(RequiredInteger(result["id"], uncertain) > 0, uncertain);
                // A create or a new policy sends id 0, so only updates require the server id to
                // match.
                if (request.Value<long>("id") > 0)
                    Same(result.Value<long>("id") == request.Value<long>("id"), uncertain);
                return Pick(result, top.Concat(["saved", "requestId", "id", "revision"]));
            }
            // A listing reply must echo the page, hold at most 25 items, and carry a valid date.
            Same(result["page"] is JValue { Type: JTokenType.Integer } &&
                result.Value<int>("page") == request.Value<int>("page") &&
                result["hasMore"] is JValue { Type: JTokenType.Boolean } &&
                AlmanacValues.TryWireDate(RequiredString(result, "date", uncertain), out _) &&
                result["items"] is JArray items && items.Count <= 25, uncertain);
            var itemsOut = new JArray(); var ids = new HashSet<long>();
            foreach (var item in (JArray)result["items"]!)
            {
                // Each item must be an object, and ids within one page must be unique. The HashSet
                // rejects a repeated id.
                Same(item is JObject row && ids.Add(RequiredInteger(row["id"], uncertain)), uncertain);
                var o = (JObject)item;
                if (action == "options")
                {
                    // Subject options must all be of the kind asked for, and only id, name and
                    // kind are kept.
                    Same(RequiredString(o, "kind", uncertain) == request.Value<string>("subjectKind"), uncertain);
                    RequiredString(o, "name", uncertain);
                    itemsOut.Add(Pick(o, ["id", "name", "kind"]));
                }
                else if (action == "read") itemsOut.Add(Row(o, false, uncertain));
                else
                {
                    // History entries need integer revision and actor, a valid instant and a
                    // nested record.
                    Same(RequiredInteger(o["revision"], uncertain) <= int.MaxValue && RequiredInteger(o["actorId"], uncertain) <= int.MaxValue &&
                        AlmanacValues.TryInstant(RequiredString(o, "at", uncertain), out _) &&
                        o["record"] is JObject, uncertain);
                    // && binds tighter than ||. So policy history accepts only policy_save
                    // entries, and case history accepts only create, decide and complete.
                    Same(RequiredString(o, "action", uncertain) == "policy_save" &&
                        action == "policy_history" || action == "history" &&
                        o.Value<string>("action") is "create" or "decide" or "complete", uncertain);
                    var policy = Row((JObject)o["record"]!, action == "policy_history", uncertain);
                    // The nested record must be the requested row, and its revision must match the
                    // entry's revision.
                    Same(policy.Value<long>("id") == request.Value<long>("id") &&
                        policy.Value<int>("revision") == o.Value<int>("revision"), uncertain);
                    var e = Pick(o, ["id", "revision", "action", "actorId", "at"]);
                    e["record"] = policy;
                    itemsOut.Add(e);
                }
            }
            // Extra top-level keys depend on the action: canWrite for read, the echoed subjectKind
            // and search for options, and id for history.
            var resultOut = Pick(result, top.Concat(["page", "hasMore", "date"])
                .Concat(action == "read" ? ["canWrite"] : action == "options" ? ["subjectKind", "search"] : ["id"]));
            resultOut["items"] = itemsOut;
            if (action == "read")
            {
                Same(result["canWrite"] is JValue { Type: JTokenType.Boolean } &&
                    result["policies"] is JArray p && p.Count <= Categories.Length, uncertain);
                var policies = new JArray(); var cats = new HashSet<string>();
                foreach (var item in (JArray)result["policies"]!)
                {
                    Same(item is JObject, uncertain);
                    var n = Row((JObject)item, true, uncertain);
                    Same(cats.Add(n.Value<string>("category")!), uncertain);
                    policies.Add(n);
                }
                resultOut["policies"] = policies;
            }
            if (action == "options")
                Same(RequiredString(result, "subjectKind", uncertain) == request.Value<string>("subjectKind") &&
                    RequiredString(result, "search", uncertain) == request.Value<string>("search"), uncertain);
            if (action is "history" or "policy_history")
                Same(RequiredInteger(result["id"], uncertain) == request.Value<long>("id"), uncertain);
            return resultOut;
        }
        catch (AlmanacContractException)
        {
            // Contract failures pass through unchanged. Any other exception, such as a failed
            // cast, is turned into the same contract exception below.
            throw;
        }
        catch
        {
            throw new AlmanacContractException(
                "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                uncertain);
        }
    }
    /// <summary>
    /// Output key list for a policy row. Pick copies only these keys.
    /// </summary>
    private static readonly string[] PolicyFields = ["id", "revision", "category", "months",
        "startEvent", "basis", "hold", "holdEvidence", "expiryAction", "createdBy", "createdAt", "updatedBy", "updatedAt"];
    /// <summary>
    /// Output key list for a case row. Every entry that is not a number or boolean must also be a
    /// string.
    /// </summary>
    private static readonly string[] CaseFields = ["id", "revision", "kind", "category",
        "subjectKind", "subjectId", "subjectName", "scope", "requesterReference", "identityEvidence",
        "identityConfirmed", "receivedOn", "respondBy", "eventOn", "eventEvidence", "status",
        "review", "decision", "policyRevision", "resultReference", "resultSha256", "deliveryReference",
        "executionConfirmed", "createdBy", "createdAt", "updatedBy", "updatedAt"];
    private static void Same(bool ok, bool uncertain)
    {
        if (!ok)
            throw new AlmanacContractException(
                "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                uncertain);
    }
    /// <summary>
    /// The token must be a JSON integer, and its range check is left to IdentifierNumber.Read.
    /// </summary>
    private static long RequiredInteger(JToken? value, bool uncertain)
    {
        Same(value is not null && value.Type == JTokenType.Integer, uncertain);
        return IdentifierNumber.Read(value, false, long.MaxValue).Value;
    }
    private static string RequiredString(JObject value, string key, bool uncertain)
    {
        // An empty string passes here. Callers that need content check the length themselves.
        Same(value[key] is { Type: JTokenType.String } && value.Value<string>(key)!.Length <= 2000, uncertain);
        return value.Value<string>(key)!;
    }
    /// <summary>
    /// Keys missing from the source are left out instead of being added as null. The copies are
    /// deep, so the result does not share tokens with the reply.
    /// </summary>
    private static JObject Pick(JObject o, IEnumerable<string> keys) => new(keys
        .Where(k => o[k] is not null).Select(k => new JProperty(k, o[k]!.DeepClone())));
    private static JObject Row(JObject row, bool policy, bool uncertain)
    {
        // Checks shared by cases and policies: a positive id, integer audit fields, a known
        // category and valid audit instants.
        Same(RequiredInteger(row["id"], uncertain) > 0 && RequiredInteger(row["revision"], uncertain) <= int.MaxValue &&
            RequiredInteger(row["createdBy"], uncertain) <= int.MaxValue && RequiredInteger(row["updatedBy"], uncertain) <= int.MaxValue &&
            Categories.Contains(RequiredString(row, "category", uncertain)) &&
            AlmanacValues.TryInstant(RequiredString(row, "createdAt", uncertain), out _) &&
            AlmanacValues.TryInstant(RequiredString(row, "updatedAt", uncertain), out _), uncertain);
        // Every listed field except the numeric and boolean ones must be a string of at most 2000
        // characters, and this includes subjectName.
        foreach (var k in (policy ? PolicyFields : CaseFields).Where(k => k is not
            ("id" or "revision" or "months" or "hold" or "subjectId" or "createdBy" or "updatedBy" or
            "identityConfirmed" or "policyRevision" or "executionConfirmed")))
            _ = RequiredString(row, k, uncertain);
        if (policy)
        {
            Same(row["months"] is JValue { Type: JTokenType.Integer } && row.Value<int>("months") is >=0 and <=1200 &&
                row["hold"] is JValue { Type: JTokenType.Boolean } &&
                row.Value<string>("expiryAction") is "review" or "archive" or "restrict" or "erase", uncertain);
            // These three policy texts may not be empty, even though the generic string check
            // allows empty strings.
            Same(new[] { "startEvent", "basis", "holdEvidence" }.All(k => row.Value<string>(k)!.Length > 0), uncertain);
        }
        else
        {
            Same(RequiredInteger(row["subjectId"], uncertain) > 0 && row.Value<string>("subjectKind") is "child" or "guardian" or "staff"
                && row.Value<string>("kind") is "access" or "export" or "rectify" or "erase" or "restrict"
                && row.Value<string>("status") is "submitted" or "approved" or "refused" or "completed", uncertain);
            // A stored case must always have identity confirmed, while executionConfirmed only has
            // to be a boolean.
            Same(row["identityConfirmed"] is JValue { Type: JTokenType.Boolean } && row.Value<bool>("identityConfirmed") &&
                row["executionConfirmed"] is JValue { Type: JTokenType.Boolean } &&
                row["policyRevision"] is JValue { Type: JTokenType.Integer } &&
                row.Value<int>("policyRevision") >= 0, uncertain);
            Same(new[] { "scope", "requesterReference", "identityEvidence", "eventEvidence" }.All(k => row.Value<string>(k)!.Length > 0), uncertain);
            Same(AlmanacValues.TryWireDate(row.Value<string>("receivedOn"), out var received) &&
                AlmanacValues.TryWireDate(row.Value<string>("respondBy"), out var deadline) && deadline >= received &&
                AlmanacValues.TryWireDate(row.Value<string>("eventOn"), out _), uncertain);
            var status = row.Value<string>("status")!;
            // A completed case needs confirmed execution, an uppercase 64-digit hash and both
            // references. Any other status must have no result reference, no hash and no
            // confirmation.
            Same(status == "completed" ? row.Value<bool>("executionConfirmed") &&
                System.Text.RegularExpressions.Regex.IsMatch(row.Value<string>("resultSha256")!, @"\A[0-9A-F]{64}\z") &&
                row.Value<string>("resultReference")!.Length > 0 && row.Value<string>("deliveryReference")!.Length > 0
                : !row.Value<bool>("executionConfirmed") && row.Value<string>("resultReference") == "" &&
                row.Value<string>("resultSha256") == "", uncertain);
            // A submitted case has no decision yet. Otherwise the review must be present, refused
            // maps to refuse, and approved or completed maps to approve.
            Same(status == "submitted" ? row.Value<string>("decision") == "" :
                row.Value<string>("review")!.Length > 0 && row.Value<string>("decision") == (status == "refused" ? "refuse" : "approve"),
                uncertain);
            if (status == "refused") Same(row.Value<string>("deliveryReference")!.Length > 0, uncertain);
        }
        return Pick(row, policy ? PolicyFields : CaseFields);
    }
}
