/*
 * Sends read and client-action requests to the server's "almanac.audit" operation and checks what
 * comes back. SecurityAuditService.ReadAsync checks local access before and after the call and
 * confirms that the response names the same user and role. Its static ValidateInput and Validate
 * check a request's shape, then check a server result against that request and return a trimmed
 * copy. RequireReceipt checks and strips the "_audit" receipt on operations that Scoped selects.
 * ClientAuditAction opens a client action with a start report and sends at most one end report;
 * SensitiveDataAccess maps modules to sensitive domains and checks role permissions for each
 * domain.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac {
    // Reads the server audit log and checks server-supplied audit receipts.
    // A missing or invalid receipt is reported as a contract failure.
    internal sealed class SecurityAuditService {
        private root.User _user;
        private root.User_Connection _connection;
        /// <summary>
        /// Company and role are captured once; RequireAccess compares the live connection against
        /// them, so a role change on the connection after construction makes every later call fail.
        /// </summary>
        private readonly string _company;
        private readonly int _role;

        public SecurityAuditService(
            root.User user,
            root.User_Connection school
        ) {
            _user = user;
            _connection = school;
            _company = _connection.Company_ID;
            _role = (int)_connection.Role;
        }

        /// <summary>
        /// Access is checked both before the request and again after the await, so a role lost
        /// while the request was in flight stops the response from being returned.
        /// </summary>
        internal async Task<JObject> ReadAsync(string from, string to,
            string category, long actor, string correlation, long before,
            long anchor) {
            RequireAccess();
            JObject response = await AlmanacApiClient.SendAsync(_user, "almanac.audit",
                new {
                    companyGuid = InstitutionId.Read(_company).WireValue,
                    action = "read",
                    from, to, category, actorId = actor,
                    correlationFilter = correlation.Trim(),
                    beforeId = before, anchorId = anchor
                });
            RequireAccess();
            // The server must report the same user ID and the role captured at construction; any
            // mismatch is treated as an access failure rather than a contract failure.
            if (response.Value<int>("actorUserId") != _user.ID ||
                response.Value<int>("actorRole") != _role)
                throw new DesktopAccessException();
            return response;
        }

        /// <summary>
        /// True means the operation's result must carry an audit receipt. Invitations need one
        /// unless the action is "accept" or "inbox"; a missing action also counts as scoped,
        /// because null is neither of those. Any operation not named here returns false, including
        /// "almanac.audit" itself.
        /// </summary>
        internal static bool Scoped(string operation, JObject request) =>
            operation switch {
        "almanac.backups" or "almanac.kindergarten" or
        "almanac.school.data" or "almanac.portal.save" or
        "almanac.portal" or "almanac.access" or
        "almanac.portal.workspace" or "almanac.privacy-requests" or
        "almanac.identity.link" or "almanac.lifecycle" or "almanac.guardian-rights" or "almanac.consents" => true,
        "almanac.invitations" =>
                request.Value<string>("action") is not ("accept" or "inbox"),
                _ => false
            };

        /// <summary>
        /// Unscoped operations return at once. A scoped result must hold an "_audit" object with a
        /// supported version, a positive integer eventId, a messageId equal to the message being
        /// sent, a non-empty correlation GUID, source "server" and phase "completed". Any gap
        /// throws, carrying the caller's uncertain flag.
        /// </summary>
        internal static void RequireReceipt(string operation, JObject request,
            JObject result, Guid message, bool uncertain) {
            const string old =
                "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";
            if (!Scoped(operation, request)) return;
            if (result["_audit"] is JObject audit &&
                AlmanacContract.Supports(audit, "version") &&
                audit["eventId"]?.Type == JTokenType.Integer &&
                audit.Value<long>("eventId") > 0 &&
                audit["messageId"]?.Type == JTokenType.String &&
                Guid.TryParse(audit.Value<string>("messageId"),
                    out System.Guid messageGuid) &&
                messageGuid == message &&
                Guid.TryParse(audit.Value<string>("correlation"),
                    out System.Guid correlationGuid) && correlationGuid != Guid.Empty &&
                audit.Value<string>("source") == "server" &&
                audit.Value<string>("phase") == "completed") {
            } else
                throw new AlmanacContractException(old, uncertain);
            // The receipt is removed from the caller's object in place, so later code sees only
            // the payload.
            result.Remove("_audit");
        }

        /// <summary>
        /// "all" is a request-side wildcard only; Validate rejects it as an item's category.
        /// </summary>
        internal static readonly string[] Categories = {
            "all", "rights", "finance", "certification", "documents",
            "sensitive", "security"
        };
        /// <summary>
        /// Checks an outgoing audit request before it is sent; each rejection throws
        /// AlmanacValueException(false).
        /// </summary>
        internal static void ValidateInput(JObject d) {
            InstitutionId.Read(d.Value<string>("companyGuid"));
            switch (d.Value<string>("action")) {
                case "read":
                    // Both dates must parse, "to" must not precede "from", and the span may be at
                    // most 366 days, so a difference of 366 passes and 367 fails. The maximum
                    // DateOnly is also refused as "to".
                    if (!AlmanacValues.TryWireDate(d.Value<string>("from"),
                        out System.DateOnly fromDate) ||
                        !AlmanacValues.TryWireDate(d.Value<string>("to"),
                            out System.DateOnly toDate) ||
                        toDate < fromDate || toDate.DayNumber - fromDate.DayNumber > 366 ||
                        toDate == System.DateOnly.MaxValue ||
                        !Categories.Contains(d.Value<string>("category")))
                        throw new AlmanacValueException(false);
                    // All three IDs must be JSON integers of zero or more, and actorId must also
                    // fit in an int; a missing key fails the type check.
                    foreach (string k in new[] { "actorId", "beforeId", "anchorId" })
                        if (d[k]?.Type != JTokenType.Integer ||
                            d.Value<long>(k) < 0 ||
                            (k == "actorId" && d.Value<long>(k) > int.MaxValue))
                            throw new AlmanacValueException(false);
                    // An empty string means no correlation filter; anything else must parse as a
                    // non-empty GUID.
                    if (d["correlationFilter"]?.Type != JTokenType.String ||
                        (d.Value<string>("correlationFilter") != "" &&
                            (!Guid.TryParse(d.Value<string>("correlationFilter"),
                                 out System.Guid filter) || filter == Guid.Empty)))
                        throw new AlmanacValueException(false);
                    break;
                // The four named modules skip the domain lookup. Any other name goes through
                // Domains only for its throw on unknown modules; the returned list is discarded. A
                // null module becomes "", which Domains rejects.
                case "client_start":
                    if (d.Value<string>("module") is "school" or
                        "school_analytics" or "backup" or "rooty") { } else
                        SensitiveDataAccess.Domains(d.Value<string>("module") ??
                            "");
                    if (d.Value<string>("kind") is not ("export" or "print" or
                        "backup" or "rooty"))
                        throw new AlmanacValueException(false);
                    break;
                case "client_end":
                    // An end report needs the non-empty correlation GUID from the start report and
                    // one of four outcomes.
                    if (!Guid.TryParse(d.Value<string>("correlation"),
                        out System.Guid correlationGuid) || correlationGuid == Guid.Empty ||
                        d.Value<string>("outcome") is not ("completed" or
                            "failed" or "cancelled" or "uncertain"))
                        throw new AlmanacValueException(false);
                    break;
                default:
                    throw new AlmanacValueException(false);
            }
        }

        /// <summary>
        /// Checks a server result against the request that produced it and returns a new object
        /// holding only the listed fields, deep-cloned. Any exception other than
        /// AlmanacContractException, such as a failed cast or overflow, is turned into one by the
        /// final catch.
        /// </summary>
        internal static JObject Validate(JObject request, JObject result) {
            void GuidField(JObject v, string y) => Ensure(Guid.TryParse(ReadString(v, y),
                out System.Guid parsed) && parsed != Guid.Empty);
            // If a key is absent, the null-forgiving access throws; the catch below reports that
            // as a contract failure.
            JObject Keep(JObject id, IEnumerable<string> keys) => new JObject(
                keys.Select(key => new JProperty(key, id[key]!.DeepClone())));
            try {
                string[] common = {
                    "auditVersion", "companyGuid", "actorUserId", "actorRole",
                    "action"
                };
                // The result must use a supported auditVersion and echo the request's action.
                Ensure(AlmanacContract.Supports(result, "auditVersion") &&
                    ReadString(result, "action") == request.Value<string>("action"));
                InstitutionId.Read(ReadString(result, "companyGuid"));
                AlmanacIdentityContract.RequireSameInstitution(
                    result.Value<string>("companyGuid")!,
                    request.Value<string>("companyGuid")!);
                // actorUserId must be a positive int-sized value, and actorRole must fall in one
                // of two enum ranges: Owner to Manager, or Teacher to Parent.
                Ensure(ReadLong(result, "actorUserId", true) <= int.MaxValue &&
                    result["actorRole"]?.Type == JTokenType.Integer &&
                    result.Value<int>("actorRole") is >= (int)root.User_Role.Owner and <= (int)root.User_Role.Manager or >= (int)root.User_Role.Teacher and <= (int)root.User_Role.Parent);
                // Start and end reports need only a positive eventId and a non-empty correlation.
                // For "client_end" the correlation string must equal the one sent, character for
                // character.
                if (request.Value<string>("action") is not "read") {
                    ReadLong(result, "eventId", true);
                    GuidField(result, "correlation");
                    if (request.Value<string>("action") == "client_end")
                        Ensure(result.Value<string>("correlation") ==
                            request.Value<string>("correlation"));
                    return Keep(result, common.Concat(
                        new[] { "eventId", "correlation" }));
                }
                // Reading the log is narrower: only roles from Owner to Manager are accepted.
                Ensure(result.Value<int>("actorRole") is >= (int)root.User_Role.Owner and <= (int)root.User_Role.Manager);
                foreach (string k in new[] { "from", "to", "category",
                    "correlationFilter" })
                    Ensure(ReadString(result, k) == request.Value<string>(k));
                // A request anchorId of 0 accepts whatever anchor the server picked; otherwise the
                // anchor must be echoed exactly.
                Ensure(ReadLong(result, "actorId") == request.Value<long>("actorId") &&
                    ReadLong(result, "beforeId") ==
                        request.Value<long>("beforeId") &&
                    (request.Value<long>("anchorId") == 0 ||
                        ReadLong(result, "anchorId") ==
                            request.Value<long>("anchorId")));
                // The anchor is the upper bound for every item ID on this page.
                long anchor = ReadLong(result, "anchorId");
                long nextBefore = ReadLong(result, "nextBeforeId");
                Ensure(result["hasMore"]?.Type == JTokenType.Boolean &&
                    result["items"] is JArray items &&
                    items.Count <= 25);
                var rows = new JArray();
                // Starting at long.MaxValue lets the first item pass the descending-order check.
                long lastId = long.MaxValue;
                foreach (JToken item in (JArray)result["items"]!) {
                    Ensure(item is JObject);
                    JObject o = (JObject)item;
                    long id = ReadLong(o, "id", true);
                    // IDs must strictly decrease, must not exceed the anchor, and must stay below
                    // beforeId when it is non-zero. With beforeId 100 and anchor 120, IDs 99, 97,
                    // 90 pass, while 100 or a repeated 97 fails.
                    Ensure(id < lastId && id <= anchor &&
                        (request.Value<long>("beforeId") == 0 ||
                            id < request.Value<long>("beforeId")));
                    lastId = id;
                    Ensure(ReadLong(o, "actorId", true) <= int.MaxValue &&
                        o["roleAtStart"]?.Type == JTokenType.Integer &&
                        o.Value<int>("roleAtStart") is >= (int)root.User_Role.Owner and <= (int)root.User_Role.Manager or >= (int)root.User_Role.Teacher and <= (int)root.User_Role.Parent);
                    Ensure(ReadLong(o, "requestedId") >= 0 &&
                        ReadLong(o, "resolvedId") >= 0);
                    GuidField(o, "correlation");
                    GuidField(o, "messageId");
                    // Each text field is length-capped by ReadString and restricted to known
                    // values or a lowercase pattern; category must be a real category, not "all".
                    Ensure(ReadString(o, "institutionType") is "school" or "kindergarten" or
                        "education_center" &&
                        DiagnosticPrivacy.KnownOperation(ReadString(o, "operation")) &&
                        System.Text.RegularExpressions.Regex.IsMatch(
                            ReadString(o, "action"), "\\A[a-z][a-z0-9._-]*\\z") &&
                        System.Text.RegularExpressions.Regex.IsMatch(
                            ReadString(o, "module"), "\\A[a-z][a-z0-9_]*\\z") &&
                        Categories.Contains(ReadString(o, "category")) &&
                        o.Value<string>("category") != "all" &&
                        ReadString(o, "source") is "server" or "client" &&
                        ReadString(o, "phase") is "started" or "completed" or
                            "denied" or "uncertain" or "failed" or "cancelled");
                    Ensure(AlmanacValues.TryInstant(ReadString(o, "at"),
                        out DateTimeOffset at));
                    // The item's calendar day is taken from its UTC instant and must lie within
                    // the echoed from/to range, inclusive.
                    System.DateOnly day = System.DateOnly.FromDateTime(
                        at.UtcDateTime);
                    Ensure(AlmanacValues.TryWireDate(
                            result.Value<string>("from"), out System.DateOnly fromDate) &&
                        AlmanacValues.TryWireDate(result.Value<string>("to"),
                            out System.DateOnly toDate) &&
                        day >= fromDate && day <= toDate);
                    // Each request filter is re-applied to every item: actorId 0 and category
                    // "all" match anything, as does an empty correlation filter.
                    Ensure(request.Value<long>("actorId") == 0 ||
                        o.Value<long>("actorId") ==
                        request.Value<long>("actorId"));
                    Ensure(request.Value<string>("category") == "all" ||
                        o.Value<string>("category") ==
                        request.Value<string>("category"));
                    // Both sides are parsed as GUIDs, so a difference only in letter case still
                    // matches.
                    Ensure(request.Value<string>("correlationFilter") == "" ||
                        Guid.Parse(o.Value<string>("correlation")!) ==
                        Guid.Parse(request.Value<string>(
                            "correlationFilter")!));
                    rows.Add(Keep(o, new[] {
                        "id", "institutionType", "actorId", "roleAtStart",
                        "correlation", "messageId", "operation", "action",
                        "module", "category", "requestedId", "resolvedId",
                        "source", "phase", "at"
                    }));
                }
                // hasMore needs a full page of 25 and nextBeforeId equal to the last item's ID.
                // For example, 25 rows ending at ID 40 need nextBeforeId 40. Without more pages,
                // nextBeforeId must be 0.
                Ensure(result.Value<bool>("hasMore")
                    ? rows.Count == 25 && nextBefore == lastId
                    : nextBefore == 0);
                JObject value = Keep(result, common.Concat(new[] {
                    "from", "to", "category", "correlationFilter", "actorId",
                    "beforeId", "anchorId", "nextBeforeId", "hasMore"
                }));
                // The server's item array is replaced by the rebuilt rows, so unlisted item fields
                // are dropped.
                value["items"] = rows;
                return value;
            } catch (AlmanacContractException) {
                throw;
            } catch {
                throw new AlmanacContractException(
                    "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                    false);
            }
        }
        /// <summary>
        /// Requires the "governance" permission, read access on every sensitive domain, the
        /// original institution and the original role; any failure throws.
        /// </summary>
        private void RequireAccess() {
            DesktopAccessPolicy.Require(_connection.Role, "governance");
            SensitiveDataAccess.RequireAll(_connection.Role,
                SensitiveDataAccess.Operation.Read);
            AlmanacIdentityContract.RequireSameInstitution(_connection.Company_ID,
                _company);
            if ((int)_connection.Role != _role)
                throw new DesktopAccessException();
        }
        internal static void Ensure(bool ok) {
            if (!ok)
                throw new AlmanacContractException(
                    "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                    false);
        }
        /// <summary>
        /// Accepts only an integer token that is at least 1 when positive is set and at least 0
        /// otherwise; a missing key fails the type check.
        /// </summary>
        internal static long ReadLong(JObject o, string k, bool positive = false) {
            Ensure(o[k]?.Type == JTokenType.Integer &&
                !(o.Value<long>(k) < (positive ? 1 : 0)));
            return o.Value<long>(k);
        }
        /// <summary>
        /// Accepts only a string token of at most max characters, 80 by default.
        /// </summary>
        internal static string ReadString(JObject o, string k, int max = 80) {
            Ensure(o[k]?.Type == JTokenType.String &&
                !(o.Value<string>(k)!.Length > max));
            return o.Value<string>(k)!;
        }
    }

    // Reports the start and end of a client-side export, print or backup to
    // the server audit log. A failed completion report is surfaced as
    // unconfirmed; cancellation and disposal reports are best effort.
    internal sealed class ClientAuditAction : IAsyncDisposable {
        /// <summary>
        /// Raised by CompleteAsync when the completion report cannot be confirmed.
        /// </summary>
        internal const string Unconfirmed =
            "Дејството заврши, но ревизискиот исход не е потврден. Не повторувајте автоматски.";
        private readonly root.User _user; private readonly string _company;
        private readonly int _role; private readonly string _correlation;
        /// <summary>
        /// Set before any report is sent, so only the first of CompleteAsync, CancelAsync or
        /// DisposeAsync reports, even if that report fails.
        /// </summary>
        private bool _closed;
        private ClientAuditAction(root.User user, string company, int role,
            string correlation) {
            _user = user; _company = company; _role = role;
            _correlation = correlation;
        }

        /// <summary>
        /// Sends "client_start" and keeps the server-issued correlation, which every end report
        /// must repeat. The company is stored in its wire form.
        /// </summary>
        internal static async Task<ClientAuditAction> BeginAsync(root.User user,
            string company, root.User_Role role, string module, string kind) {
            string guid = InstitutionId.Read(company).WireValue;
            var response = await AlmanacApiClient.SendAsync(user, "almanac.audit",
                new { companyGuid = guid, action = "client_start", module, kind });
            if (response.Value<int>("actorUserId") != user.ID ||
                response.Value<int>("actorRole") != (int)role)
                throw new DesktopAccessException();
            return new(user, guid, (int)role, response.Value<string>("correlation")!);
        }
        /// <summary>
        /// Any failure of the report, including an actor mismatch, becomes
        /// InvalidOperationException with the Unconfirmed message; because _closed is already set,
        /// a second call sends nothing.
        /// </summary>
        internal async Task CompleteAsync() {
            if (_closed) return; _closed = true;
            try { await ReportAsync("completed"); }
            catch { throw new InvalidOperationException(Unconfirmed); }
        }
        internal async Task CancelAsync() {
            if (_closed) return; _closed = true;
            // Failures of a cancellation report are swallowed.
            try { await ReportAsync("cancelled"); } catch { }
        }
        private async Task ReportAsync(string outcome) {
            var response = await AlmanacApiClient.SendAsync(_user, "almanac.audit",
                new {
                    companyGuid = _company, action = "client_end",
                    correlation = _correlation, outcome
                });
            // The end report must come back for the same user and role captured by BeginAsync.
            if (response.Value<int>("actorUserId") != _user.ID ||
                response.Value<int>("actorRole") != _role)
                throw new DesktopAccessException();
        }
        /// <summary>
        /// Disposal without an earlier outcome reports "uncertain"; errors are swallowed.
        /// </summary>
        public async ValueTask DisposeAsync() {
            if (_closed) return; _closed = true;
            try { await ReportAsync("uncertain"); } catch { }
        }
    }

    // Each sensitive domain requires both the domain read permission and the
    // permission for the specific operation.
    internal static class SensitiveDataAccess {
        internal enum Operation { Read, Write, Export }
        private static readonly string[] All =
            { "health", "social", "financial", "guardianship" };
        /// <summary>
        /// An unknown domain or an undefined enum value gives false. Otherwise both
        /// "&lt;domain&gt;_read" and "&lt;domain&gt;_&lt;operation&gt;" must be allowed; health
        /// with Export checks "health_read" and "health_export", while Read checks the same name
        /// twice.
        /// </summary>
        internal static bool Allows(root.User_Role role, string domain,
            Operation operation) {
            if (!All.Contains(domain, StringComparer.Ordinal) ||
                !Enum.IsDefined(operation)) return false;
            string specific = domain + "_" + operation.ToString().ToLowerInvariant();
            return DesktopAccessPolicy.Allows(role, domain + "_read") &&
                DesktopAccessPolicy.Allows(role, specific);
        }
        internal static void Require(root.User_Role role, string domain,
            Operation operation) {
            if (!Allows(role, domain, operation))
                throw new DesktopAccessException();
        }
        /// <summary>
        /// Every domain must pass, and the first denied domain throws.
        /// </summary>
        internal static void RequireAll(root.User_Role role,
            Operation operation) {
            foreach (string domain in All) Require(role, domain, operation);
        }
        /// <summary>
        /// Lists the sensitive domains a module touches; an empty array needs no domain permission,
        /// and an unknown module throws DesktopAccessException.
        /// </summary>
        internal static IReadOnlyList<string> Domains(string module) =>
            module switch {
        "health" => new[] { "health", "social" },
        "children" => new[] { "health", "social", "guardianship" },
        "guardians" or "ec_guardians" or "ec_children" or
        "enrollments" or "ec_enrollments" => new[] { "guardianship" },
        "payments" or "charges" or "reports" or "institution_diary" =>
                new[] { "financial" },
            "ec_progress" or "portfolios" or "development_assessments" or
        "development_observations" => new[] { "social" },
            "nutrition" => new[] { "health" },
            "staff" => new[] { "health", "social" },
            "consents" or "archives" or "statutory_returns" => All,
        "groups" or "ec_staff" or "ec_terms" or "ec_groups" or
        "ec_topics" or "ec_materials" or "ec_programs" or "ec_subjects" or
        "ec_bookings" or "attendance" or "facilities" or "ec_lessons" or
        "plans" or "group_diary_under2" or "ec_program_lessons" or
        "group_diary_2to6" or "ec_group_catalog" or "ec_lesson_topics" or
                "ec_term_lessons" or "ec_attendance" => Array.Empty<string>(),
            _ => throw new DesktopAccessException()
        };
        internal static void RequireModule(root.User_Role role, string module,
            Operation operation) {
            foreach (string domain in Domains(module))
                Require(role, domain, operation);
        }
        /// <summary>
        /// Any access failure, including an unknown module name, gives false instead of throwing.
        /// </summary>
        internal static bool CanOpenModule(root.User_Role role, string module) {
            try {
                RequireModule(role, module, Operation.Read);
                return true;
            } catch (DesktopAccessException) {
                return false;
            }
        }
        internal static void RequireKindergarten(root.User_Role role,
            JObject request) {
            // Listed read actions need Read and "document" needs Export; any other action,
            // including a missing one, is treated as Write.
            var operation = request.Value<string>("action") switch {
                "read" or "history" or "references" or "child_history" or
                "summary" => Operation.Read,
                "document" => Operation.Export,
                _ => Operation.Write,
            };
            string? module = request.Value<string>("module");
            if (!string.IsNullOrEmpty(module))
                RequireModule(role, module, operation);
            // "references" needs a non-empty array of string module names, each checked for Read;
            // anything else throws.
            if (request.Value<string>("action") == "references") {
                if (request["modules"] is not JArray modules ||
                    modules.Count == 0)
                    throw new DesktopAccessException();
                foreach (JToken item in modules) {
                    if (item.Type != JTokenType.String)
                        throw new DesktopAccessException();
                    RequireModule(role, item.ToString(), Operation.Read);
                }
            }
            if (request.Value<string>("action") is "child_history" or
                "summary") RequireAll(role, Operation.Read);
        }
        /// <summary>
        /// Every action needs Read on all domains, and actions not starting with "read" also need
        /// Write. "create_backup_manifest" thus needs Read, Write and Export.
        /// </summary>
        internal static void RequireSchool(root.User_Role role, string action) {
            RequireAll(role, Operation.Read);
            if (!action.StartsWith("read", StringComparison.Ordinal))
                RequireAll(role, Operation.Write);
            if (action == "create_backup_manifest") RequireAll(role, Operation.Export);
        }
    }
}
