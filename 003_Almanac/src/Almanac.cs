/*
 * Checks that identifiers crossing the Almanac boundary belong to the connected institution, and
 * guards a governance lifecycle workflow built on the same checks. AlmanacIdentityContract
 * inspects request and result JSON: any company GUID property must name the selected institution,
 * and id-like fields are mapped by name to a resource and read through EntityId.Read within an
 * IdentityScope for that institution. Identity failures surface as AlmanacIdentityException, and
 * ValidateResult replaces its flag with the caller's uncertain value. AlmanacLifecycleService
 * reads a staff or enrollment page, keeps a copy, and builds transfer, withdraw or end-employment
 * requests only from a row in that copy, so a ReadAsync must succeed before each ChangeAsync.
 */
namespace Almanac;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Net.Http.Headers;
using System.Security.Authentication;

#region Stable identity contract

internal static class AlmanacIdentityContract
{
    /// <summary>
    /// Maps field names, after Key strips underscores and with case ignored, to the resource an
    /// identifier in that field refers to. Several names share one resource: teacherId, educatorId
    /// and primary_staff_id all resolve to "staff". Numbers skips any field not listed here.
    /// </summary>
    static readonly Dictionary<string, string> Fields = new(StringComparer.OrdinalIgnoreCase)
    {
        ["id"] = "records", ["academicyearid"] = "academic_years", ["classid"] = "classes",
        ["classsubjectid"] = "class_subjects", ["studentid"] = "students", ["childid"] = "children",
        ["groupid"] = "groups", ["staffid"] = "staff", ["teacherid"] = "staff",
        ["facilityid"] = "facilities", ["primarystaffid"] = "staff", ["additionalstaffid"] = "staff",
        ["guardianid"] = "guardians", ["subjectid"] = "subjects", ["roomid"] = "rooms",
        ["questionid"] = "curriculum_questions", ["curriculumnodeid"] = "curriculum_nodes",
        ["quizid"] = "teacher_quizzes", ["parentid"] = "parents", ["userid"] = "xnet_users", ["recordid"] = "records", ["entityid"] = "records", ["periodid"] = "periods",
        ["enrollmentid"] = "enrollments", ["programid"] = "programs", ["catalogid"] = "group_catalog", ["templateid"] = "contract_templates",
        ["targetid"] = "targets", ["sourcegroupid"] = "groups", ["educatorid"] = "staff", ["caregiverid"] = "staff",
        ["languageid"] = "languages"
    };

    /// <summary>
    /// Only underscores are removed, so "class_subject_id" becomes "classsubjectid", which the
    /// case-insensitive Fields lookup matches to "class_subjects".
    /// </summary>
    static string Key(string value) => value.Replace("_", "", StringComparison.Ordinal);

    /// <summary>
    /// Returns null for a missing key and for any non-string token, so a number or object given
    /// where text is expected reads as absent rather than being converted.
    /// </summary>
    static string? String(JObject value, string key) => value[key] is { Type: JTokenType.String } ? value.Value<string>(key) : null;

    /// <summary>
    /// Matches every top-level property whose name is a spelling of companyGuid, such as
    /// Company_GUID or company_guid. A missing or JSON null value passes; a non-string value throws
    /// at once; a string must read as an InstitutionId that SameInstitution accepts against the
    /// expected institution.
    /// </summary>
    static void Company(JObject value, InstitutionId institution)
    {
        foreach (var property in value.Properties().Where(static p => Key(p.Name).Equals("companyguid", StringComparison.OrdinalIgnoreCase)))
        {
            var company = property.Value;
            if (company != null && company.Type != JTokenType.Null &&
                (company.Type != JTokenType.String || !institution.SameInstitution(InstitutionId.Read(company.Value<string>()!))))
                throw new AlmanacIdentityException(false);
        }
    }

    /// <summary>
    /// A null or blank supplied value passes; otherwise both values are read as institution ids and
    /// must match.
    /// </summary>
    internal static void RequireSameInstitution(string? supplied, string selected)
    {
        var connected = InstitutionId.Read(selected);
        if (!string.IsNullOrWhiteSpace(supplied) && !connected.SameInstitution(InstitutionId.Read(supplied!)))
            throw new AlmanacIdentityException(false);
    }

    internal static void ValidateInstitutionHint(JObject value, string selected) => Company(value, InstitutionId.Read(selected));

    /// <summary>
    /// For each field listed in Fields whose value IdentifierNumber.Read yields as a number,
    /// adjusts the resource to the scope and reads the id as an EntityId. maximum bounds the
    /// number, except that user ids are always capped at int.MaxValue.
    /// </summary>
    static void Numbers(JObject fields, IdentityScope scope, long maximum = long.MaxValue)
    {
        foreach (var item in fields.Properties())
        {
            if (!Fields.TryGetValue(Key(item.Name), out var resource)) continue;
            if (IdentifierNumber.Read(item.Value, true, resource == "xnet_users" ? int.MaxValue : maximum) is { } id)
            {
                // In a school scope the same field names point at other resources: a groupId is
                // read as a student_groups id and a parentId as a curriculum_nodes id.
                if (scope.Kind == InstitutionKind.School && resource == "groups") resource = "student_groups";
                if (scope.Kind == InstitutionKind.School && resource == "parents") resource = "curriculum_nodes";
                // Period ids resolve per scope through PeriodReference rather than to a fixed
                // resource.
                if (resource == "periods") resource = PeriodReference.Resource(scope);
                EntityId.Read(scope, resource, id);
            }
        }
    }

    /// <summary>
    /// Checks identifiers in an outgoing request; userId is used only to recognise a user's
    /// personal feedback scope. Operations outside the listed set return without checks.
    /// </summary>
    internal static void ValidateRequest(string operation, JObject request, int? userId = null)
    {
        if (operation == "almanac.access")
        {
            InstitutionId.Read(String(request, "companyGuid"));
            return;
        }
        // For root.data the company GUID sits inside one of three nested payloads under "request",
        // as either Company_GUID or CompanyGuid.
        if (operation == "root.data")
        {
            if (request["request"] is JObject root)
            {
                foreach (var name in new[] { "Update_Company_Data", "Feedback_Ticket", "Feedback_Filter" })
                    if (root[name] is JObject d && (String(d, "Company_GUID") ?? String(d, "CompanyGuid")) is { } g && !string.IsNullOrWhiteSpace(g))
                    {
                        var type = root["Operation_Type"];
                        // The exemption needs all of: an integer Operation_Type matching ticket
                        // create for Feedback_Ticket or ticket list for Feedback_Filter, a
                        // positive userId, ContextKey "almanac:main-user", and a GUID equal to
                        // PersonalScope for that user. Any other non-blank GUID must read as an
                        // InstitutionId.
                        var personalScope = type is { Type: JTokenType.Integer } && (name, root.Value<int>("Operation_Type")) is ("Feedback_Ticket", (int)global::root.Operation_Type.Feedback_Ticket_Create) or ("Feedback_Filter", (int)global::root.Operation_Type.Feedback_Ticket_List);
                        if (!personalScope || userId is not > 0 || String(d, "ContextKey") != "almanac:main-user" || g != AlmanacFeedbackService.PersonalScope(userId.Value))
                            InstitutionId.Read(g);
                    }
            }
            return;
        }
        if (operation is not ("almanac.school.data" or "almanac.portal.save" or "almanac.portal" or "almanac.identity.link" or "almanac.kindergarten" or "almanac.school.connection.request" or "almanac.feedback.unread")) return;
        // Kindergarten requests pass no institution type to IdentityScope.For and may use the full
        // long range for ids; the other operations are school scopes capped at int.MaxValue.
        var scope = IdentityScope.For(String(request, "companyGuid"), operation == "almanac.kindergarten" ? null : "school");
        Company(request, scope.Institution);
        Numbers(request, scope, operation == "almanac.kindergarten" ? long.MaxValue : int.MaxValue);
        // Nested fields get the same company check, but their numbers are checked here only for
        // school operations; ValidateKindergarten reads kindergarten fields with the module
        // profile.
        if (request["fields"] is JObject fields)
        {
            Company(fields, scope.Institution);
            if (operation != "almanac.kindergarten") Numbers(fields, scope, int.MaxValue);
        }
        if (operation == "almanac.identity.link")
        {
            EntityId.Read(scope, "xnet_users", request["userId"]);
            // Only teacher, student and parent are accepted, each picking the resource the
            // entityId is read from; anything else throws.
            var pair = (String(request, "entityKind")) switch { "teacher" => "staff", "student" => "students", "parent" => "guardians", _ => throw new AlmanacIdentityException(false) };
            EntityId.Read(scope, pair, request["entityId"]);
        }
        if (operation == "almanac.portal.save" && request["fields"] is JObject portalFields)
        {
            // Each portal action names the fields it needs, and Fields[Key(name)] turns e.g.
            // "classId" into "classes". These are passed to EntityId.Read whether present or not,
            // whereas Numbers only reads fields that yield a number. Unknown actions require
            // nothing extra.
            var names = String(request, "action") switch
            {
                "teacher.homework" => new[] { "classId", "subjectId" }, "teacher.grade" => new[] { "studentId", "subjectId" },
                "teacher.attendance" or "parent.message" or "parent.excuse" => new[] { "studentId" }, "student.practice.answer" => new[] { "questionId" }, _ => Array.Empty<string>()
            };
            foreach (var name in names) EntityId.Read(scope, Fields[Key(name)], portalFields[name]);
        }
    }

    /// <summary>
    /// Any institutionType other than "education_center", including a missing one, yields a
    /// kindergarten scope.
    /// </summary>
    internal static IdentityScope KindergartenScope(string guid, JObject profile) =>
        IdentityScope.For(guid, profile.Value<string>("institutionType") == "education_center" ? "education_center" : "kindergarten");

    internal static void ValidateKindergarten(JObject profile, JObject request)
    {
        var scope = KindergartenScope(String(request, "companyGuid")!, profile);
        Company(request, scope.Institution);
        Numbers(request, scope);
        var module = String(request, "module");
        // The module definition is the first profile module whose key equals the request's module;
        // with no match, no reference fields are checked.
        var definition = (profile["modules"] as JArray ?? new JArray()).OfType<JObject>().FirstOrDefault(m => m.Value<string>("key") == module);
        if (request["fields"] is JObject fields)
        {
            Company(fields, scope.Institution);
            // Reference fields are read against the resource named by their "ref" entry, so fields
            // with keys unknown to Fields are still checked in scope.
            if (definition?["fields"] is JArray fieldDefinitions)
                foreach (var field in fieldDefinitions.OfType<JObject>().Where(f => f.Value<string>("type") == "reference"))
                {
                    string key = field.Value<string>("key")!;
                    if (IdentifierNumber.Read(fields[key], true, long.MaxValue) is { } reference) EntityId.Read(scope, field.Value<string>("ref")!, reference);
                }
            Numbers(fields, scope);
            // Facility, educator and caregiver may also arrive as strings; constructing
            // LegacyEntityReference is the check, and the object is discarded.
            foreach (var key in new[] { "facility", "educator", "caregiver" })
                if (fields[key] is { Type: JTokenType.String }) new LegacyEntityReference(scope, key is "facility" ? "facilities" : "staff", fields.Value<string>(key)!);
            // year may be missing, JSON null or a string; a missing key gives a null Type and
            // lands in the first case. Any other token type throws.
            switch (fields["year"]?.Type)
            {
                case null:
                case JTokenType.String:
                case JTokenType.Null:
                    break;
                default:
                    throw new AlmanacIdentityException(false);
            }
        }
        switch (String(request, "action"))
        {
            case "identity_link" or "identity_unlink":
                string pair = String(request, "kind") switch { "staff" => "staff", "guardian" => "guardians", _ => throw new AlmanacIdentityException(false) };
                EntityId.Read(scope, "xnet_users", request["userId"]);
                EntityId.Read(scope, pair, request["recordId"]);
                break;
            case "portal_save":
                EntityId.Read(scope, "children", request["childId"]);
                break;
            case "complaint_save":
                // When the profile's institutionType is "school", the period is resolved in a
                // school scope for the same institution; otherwise the kindergarten scope is kept.
                var complaintScope = profile.Value<string>("institutionType") == "school" ? IdentityScope.For(scope.Institution.WireValue, "school") : scope;
                EntityId.Read(complaintScope, PeriodReference.Resource(complaintScope), request["periodId"]);
                break;
        }
    }

    /// <summary>
    /// Every row must be an object with no foreign company GUID. A string "module" must equal the
    /// expected module, while a missing or non-string one is accepted. Each row id is read as an
    /// entity of that module.
    /// </summary>
    internal static void ValidateRows(IdentityScope scope, string module, IEnumerable<JToken> rows)
    {
        foreach (var row in rows)
        {
            if (row is not JObject o) throw new AlmanacIdentityException(false);
            Company(o, scope.Institution);
            if (o["module"] is { Type: JTokenType.String } && (string?)o["module"] != module) throw new AlmanacIdentityException(false);
            EntityId.Read(scope, module, o["id"]);
        }
    }

    /// <summary>
    /// Checks identifiers in a server response. Any AlmanacIdentityException raised inside is
    /// replaced by one carrying the caller's uncertain flag; other exceptions pass unchanged.
    /// </summary>
    internal static void ValidateResult(string operation, JObject request, JObject result, bool uncertain)
    {
        try
        {
            // School lists are checked whether or not the request carries a companyGuid; each item
            // must be an object with a readable guid.
            if (operation == "almanac.schools")
                foreach (var row in result["items"] as JArray ?? new JArray())
                    InstitutionId.Read(String(row as JObject ?? throw new AlmanacIdentityException(false), "guid")!);
            if (String(request, "companyGuid") is not { } guid) return;
            // For kindergarten results the scope type comes from the result's own institutionType;
            // every other operation is checked as a school.
            var scope = IdentityScope.For(guid, operation == "almanac.kindergarten" ? String(result, "institutionType") : "school");
            Company(result, scope.Institution);
            // Only these eight module arrays are checked; other arrays in the result are left
            // alone.
            if (operation is "almanac.school.data" or "almanac.portal" or "almanac.portal.save")
                foreach (var module in new[] { "academic_years", "classes", "subjects", "students", "staff", "guardians", "student_groups", "rooms" })
                    if (result[module] is JArray moduleRows) ValidateRows(scope, module, moduleRows);
            if (operation == "almanac.kindergarten")
            {
                var action = String(request, "action");
                if (action == "read" && String(request, "module") is { } module && result["items"] is JArray rows) ValidateRows(scope, module, rows);
                // Each property names a module and holds its rows, so {"staff":[...]} is checked
                // as staff rows.
                if (action == "references" && result["references"] is JObject references)
                    foreach (var property in references.Properties())
                        if (property.Value is JArray referenceRows) ValidateRows(scope, property.Name, referenceRows);
                if (action is "years" or "periods" && result["items"] is JArray periods)
                {
                    // Every period item must be an object before PeriodReference.List checks the
                    // set together.
                    if (periods.Any(p => p is not JObject)) throw new AlmanacIdentityException(false);
                    PeriodReference.List(scope, periods.OfType<JObject>());
                }
            }
        }
        catch (AlmanacIdentityException) { throw new AlmanacIdentityException(uncertain); }
    }
}

/// <summary>
/// Runs governance actions on staff and enrollments for one user and connection. Company and role
/// are captured at construction, and each call checks the live connection still matches them.
/// _snapshot holds a copy of the last successful read.
/// </summary>
internal sealed class AlmanacLifecycleService
{
    root.User user;
    root.User_Connection school;
    readonly string _company;
    readonly int _role;
    JObject? _snapshot;

    public AlmanacLifecycleService(root.User user, root.User_Connection school)
    {
        this.user = user; this.school = school; _company = this.school.Company_ID; _role = (int)this.school.Role;
    }

    internal void Invalidate() => _snapshot = null;

    /// <summary>
    /// Throws unless the role still grants governance access, the connection's Company_ID is the
    /// same institution as at construction, and the role number is unchanged.
    /// </summary>
    void Require()
    {
        DesktopAccessPolicy.Require(school.Role, "governance");
        AlmanacIdentityContract.RequireSameInstitution(school.Company_ID, _company);
        if ((int)school.Role != _role) throw new DesktopAccessException();
    }

    internal async Task<JObject> ReadAsync(string kind, int page)
    {
        Require();
        // Cleared before sending so a failed read leaves no earlier page usable for changes.
        Invalidate();
        var result = await AlmanacApiClient.SendAsync(user, "almanac.lifecycle", new { companyGuid = InstitutionId.Read(_company).WireValue, action = "read", kind, page });
        // Repeated after the await because the connection may change while the request is pending;
        // the response must also name the same role and user as actor.
        Require();
        if (result.Value<int>("actorRole") != _role || result.Value<int>("actorUserId") != user.ID) throw new DesktopAccessException();
        // A deep copy is stored so edits the caller makes to the returned object do not alter the
        // rows ChangeAsync relies on.
        _snapshot = (JObject)result.DeepClone();
        return result;
    }

    /// <summary>
    /// Same checks as ReadAsync, but the snapshot is left in place, so viewing history does not
    /// force a re-read before a change.
    /// </summary>
    internal async Task<JObject> HistoryAsync(string kind, long id, int page)
    {
        Require();
        var result = await AlmanacApiClient.SendAsync(user, "almanac.lifecycle", new { companyGuid = InstitutionId.Read(_company).WireValue, action = "history", kind, id, page });
        Require();
        if (result.Value<int>("actorRole") != _role || result.Value<int>("actorUserId") != user.ID) throw new DesktopAccessException();
        return result;
    }

    internal async Task<JObject> ChangeAsync(string action, JObject selected, JObject values)
    {
        Require();
        // The selected row must match a snapshot item by both id and version, so a row whose
        // version changed since the read fails as a conflict. SingleOrDefault throws if two items
        // match.
        var read = _snapshot ?? throw new AlmanacEditConflictException("client-school-refresh-required");
        var row = ((JArray)read["items"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("id") == selected.Value<long>("id") && r.Value<string>("version") == selected.Value<string>("version")) ?? throw new AlmanacEditConflictException("client-school-edit-conflict");
        // The row's own permission flag decides: "withdraw" needs canWithdraw true, and a missing
        // flag reads as false and denies.
        var required = action switch { "transfer" => "canTransfer", "withdraw" => "canWithdraw", "end_employment" => "canEnd", _ => throw new AlmanacValueException(false) };
        if (!row.Value<bool>(required)) throw new DesktopAccessException();
        // Kind, date and expected actor user id come from the snapshot, not the caller. Absent
        // decision, reason or signedOriginal become empty strings, which ValidateInput rejects for
        // decision and reason.
        var data = new JObject
        {
            ["companyGuid"] = InstitutionId.Read(_company).WireValue,
            ["action"] = action,
            ["kind"] = read["kind"]!.DeepClone(),
            ["page"] = 0,
            ["id"] = row["id"]!.DeepClone(),
            ["version"] = row["version"]!.DeepClone(),
            ["date"] = read["date"]!.DeepClone(),
            ["expectedActorRole"] = _role,
            ["expectedActorUserId"] = read["actorUserId"]!.DeepClone(),
            ["decision"] = values["decision"]?.ToString() ?? "",
            ["reason"] = values["reason"]?.ToString() ?? "",
            ["signedOriginal"] = values["signedOriginal"]?.ToString() ?? ""
        };
        if (action == "transfer")
        {
            // The target group must appear in the snapshot's groups, share the row's year and
            // differ from its current groupId; moving a row in group 5 to group 5 throws.
            var group = IdentifierNumber.Read(values["groupId"], false)!.Value;
            if (!((JArray)read["groups"]!).OfType<JObject>().Any(g => g.Value<long>("id") == group && g.Value<string>("year") == row.Value<string>("year") && group != row.Value<long>("groupId"))) throw new AlmanacValueException(false);
            data["groupId"] = group;
        }
        ValidateInput(data);
        // Cleared before sending, so every change, successful or not, needs a fresh ReadAsync
        // before the next one.
        Invalidate();
        return await AlmanacApiClient.SendAsync(user, "almanac.lifecycle", data);
    }

    /// <summary>
    /// Checks a lifecycle payload in stages: every action needs a valid company, action, kind and
    /// page from 0 to 100000; read stops there, history also needs an id, and changes need the
    /// rest.
    /// </summary>
    internal static void ValidateInput(JObject d)
    {
        InstitutionId.Read(d.Value<string>("companyGuid")!);
        switch (d.Value<string>("action"))
        {
            case "read" or "history" or "transfer" or "withdraw" or "end_employment": break;
            default: throw new AlmanacValueException(false);
        }
        string[] kinds = { "staff", "enrollments" };
        if (!kinds.Contains(d.Value<string>("kind"))) throw new AlmanacValueException(false);
        if (d["page"] is not { Type: JTokenType.Integer } || d.Value<int>("page") is < 0 or > 100000) throw new AlmanacValueException(false);
        if (d.Value<string>("action") == "read") return;
        IdentifierNumber.Read(d["id"], false);
        if (d.Value<string>("action") == "history") return;
        string version = d.Value<string>("version")!;
        // version must be exactly 64 hexadecimal characters, in either case.
        if (version is not { Length: 64 } || !version.All(Uri.IsHexDigit)) throw new AlmanacValueException(false);
        if (!AlmanacValues.TryCalendarDate(d.Value<string>("date"), out _)) throw new AlmanacValueException(false);
        // Only owner, director and manager roles may be named as the expected actor.
        if (d.Value<int>("expectedActorRole") is not ((int)root.User_Role.Owner or (int)root.User_Role.Direktor or (int)root.User_Role.Manager)) throw new AlmanacValueException(false);
        IdentifierNumber.Read(d["expectedActorUserId"], false, int.MaxValue);
        // decision and reason are measured after trimming and must be 1–160 and 1–4000 characters;
        // null fails. signedOriginal may be null or empty but at most 12000 characters, untrimmed.
        if (d.Value<string>("decision")?.Trim().Length is not (> 0 and <= 160) || d.Value<string>("reason")?.Trim().Length is not (> 0 and <= 4000) || d.Value<string>("signedOriginal")?.Length > 12000) throw new AlmanacValueException(false);
        if (d.Value<string>("action") == "transfer") IdentifierNumber.Read(d["groupId"], false);
    }

    /// <summary>
    /// Requires a JSON integer token first, so a numeric string is rejected with a contract error
    /// before being read as an identifier.
    /// </summary>
    static long Lifecycle(JToken? t, ref ResponseCheck a) { Require(t?.Type == JTokenType.Integer, ref a); return IdentifierNumber.Read(t, false)!.Value; }
    /// <summary>
    /// Throws AlmanacContractException with a fixed Macedonian message saying the server response
    /// does not match this application version, carrying the check's uncertain flag.
    /// </summary>
    static void Require(bool ok, ref ResponseCheck a) { if (!ok) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", a.uncertain); }
    struct ResponseCheck { public bool uncertain; }
}
#endregion
