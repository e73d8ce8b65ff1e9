/*
 * Keeps a per-account journal of write requests that have been reserved but not yet confirmed
 * finished, so that an interrupted write can be reported or confirmed later instead of being
 * repeated blindly. IsWrite decides whether a request needs a journal row. Scope builds the row
 * key from a hash of the account, a school GUID and a resource name. EnsureAsync loads the server
 * journal into Cache and imports rows left in the local file. ReserveAsync runs before dispatch
 * and returns a Ticket; afterwards CompleteAsync, AbandonAsync, FinishAsync or ReadCompletedAsync
 * clears the row. Every remote call holds RemoteGate, and UpdateCache replaces the caller's whole
 * cache slice with the server's entries map under Gate.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using System.Globalization;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;

namespace Almanac;

/// <summary>
/// Durable completed-request anchor and confirmed replay.
///
/// A record exists before dispatch; process death leaves it pending.
/// </summary>
internal static class WriteRecovery
{
    /// <summary>
    /// One journal row. Hash is the SHA-256 of the operation and the compact payload. Lease is a
    /// fresh GUID for each reservation, so two reservations with the same RequestId can still be
    /// told apart. ReplaySafe comes from SupportsReplay. ReserveAsync sets OwnerPid and OwnerStart
    /// to 0 and Uncertain to false; Load sets Uncertain to true for legacy rows.
    /// </summary>
    internal sealed record Entry(string RequestId, string Hash, string Operation, string Action,
        string CreatedAtUtc, bool ReplaySafe, string Lease, int OwnerPid, long OwnerStart, bool Uncertain);

    /// <summary>
    /// User-facing text for the case where the write's result cannot be established. It is thrown
    /// when a server response fails validation, when a reservation echo does not match, and when a
    /// completed row is still pending.
    /// </summary>
    internal const string Unknown = "Исходот од запишувањето е неизвесен. Отворете „Незавршени барања“. Освежување само по себе не докажува дали запишувањето завршило.";
    /// <summary>
    /// Shown when the server answers a reservation with write-recovery-busy.
    /// </summary>
    internal const string Busy = "Барањето веќе се испраќа. Почекајте го одговорот.";
    /// <summary>
    /// Shown when the server answers a reservation with write-recovery-conflict, meaning another
    /// row already holds the scope.
    /// </summary>
    internal const string Changed = "Има незавршено барање за овој опфат. Нов ID или изменета содржина не може да го замени.";
    /// <summary>
    /// Endpoint name that RefreshAsync and the public CompleteAuditedAsync overload use to reach
    /// the journal.
    /// </summary>
    internal const string Operation = "almanac.write-recovery";

    /// <summary>
    /// Scope is the full local key, including the account prefix. Entry is the row as the server
    /// echoed it, and Replay is the server's replay flag from the reserve response.
    /// </summary>
    internal sealed record Ticket(string Scope, Entry Entry, bool Replay);
    /// <summary>
    /// Guards Cache and Loaded. It is taken only for short synchronous sections, never across an
    /// await.
    /// </summary>
    private static readonly object Gate = new();
    /// <summary>
    /// Keys have the form "account-hash:school:resource". UpdateCache replaces all keys of one
    /// account at once, and leaves other accounts' rows alone.
    /// </summary>
    private static readonly Dictionary<string, Entry> Cache = [];
    /// <summary>
    /// Holds the accounts whose server list and local-file import have both succeeded. An account
    /// is absent here until that whole sequence finishes.
    /// </summary>
    private static readonly HashSet<string> Loaded = new(StringComparer.Ordinal);
    /// <summary>
    /// Lets only one journal call run at a time across all accounts. SemaphoreSlim is not
    /// reentrant, so code that already holds it must call the delegate directly rather than through
    /// ChangeAsync.
    /// </summary>
    private static readonly SemaphoreSlim RemoteGate = new(1, 1);
    /// <summary>
    /// Local file that Load reads. No method in this class writes to it.
    /// </summary>
    private static readonly string PathName = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Almanac", "write-recovery.json");

    /// <summary>
    /// Unknown operations are not writes. Some branches list the write actions, so an unlisted
    /// action counts as a read. Other branches list the read actions, so any new action counts as a
    /// write. Example: an invitations request with no action gives null, which is not "list" or
    /// "inbox", so it returns true. A backups request with no action returns false.
    /// </summary>
    internal static bool IsWrite(string operation, JObject data) => operation switch
    {
        "almanac.backups" => data.Value<string>("action") is "create" or "restore",
        "almanac.privacy-requests" => data.Value<string>("action") is "create" or "decide" or "complete" or "policy_save",
        "almanac.consents" => data.Value<string>("action") is "create" or "withdraw",
        "almanac.invitations" => data.Value<string>("action") is not ("list" or "inbox"),
        "almanac.lifecycle" => data.Value<string>("action") is not ("read" or "history"),
        "almanac.guardian-rights" => data.Value<string>("action") is not ("read" or "history" or "pickup_options"),
        "almanac.access" => data.Value<string>("action") != "list",
        "almanac.kindergarten" => !Reads.Contains(data.Value<string>("action") ?? ""),
        "almanac.portal.workspace" => !(data.Value<string>("action") ?? "").StartsWith("read", StringComparison.Ordinal),
        "almanac.school.data" => !(data.Value<string>("action") ?? "").StartsWith("read", StringComparison.Ordinal),
        "root.data" => data["request"]?.Value<int>("Operation_Type") is not ((int)Operation_Type.Feedback_Ticket_List or (int)Operation_Type.Feedback_Ticket_Get),
        "almanac.portal.save" or "almanac.identity.link" or "almanac.school.connection.request" or "user.update" or "user.profile-picture.update" => true,
        _ => false,
    };

    /// <summary>
    /// Lowercasing makes "Ana" and "ana" share one prefix. ToHexString yields 64 uppercase hex
    /// characters, which is the format SafeScope requires for the first segment.
    /// </summary>
    private static string Account(string username) => Convert.ToHexString(
        SHA256.HashData(Encoding.UTF8.GetBytes(username.ToLowerInvariant())));

    /// <summary>
    /// Builds "account:school:resource". Read and write actions that map to the same resource share
    /// one scope, and ReadCompletedAsync relies on that to find the row for a status query.
    /// </summary>
    internal static string Scope(string username, string operation, JObject data)
    {
        // Takes companyGuid first, then the Company_GUID of an update request. An empty string
        // means the scope is not tied to a school.
        var school = data.Value<string>("companyGuid") ?? data["request"]?["Update_Company_Data"]?.Value<string>("Company_GUID") ?? "";
        if (school != "")
        {
            // A malformed GUID or an all-zero GUID stops here with an identity exception, before a
            // key is built that SafeScope would reject.
            if (!Guid.TryParse(school, out var parsed) || parsed == Guid.Empty) throw new AlmanacIdentityException(false);
        }
        // Module syntax cannot widen a pending write to another protected area.
        if (operation == "almanac.kindergarten")
        {
            // The result of Domains is discarded; the call only checks the module. SafeScope
            // treats a DesktopAccessException from the same call as a rejection, but here that
            // exception leaves Scope unhandled.
            var module = data.Value<string>("module");
            if (!string.IsNullOrEmpty(module))
                SensitiveDataAccess.Domains(module);
        }
        var action = data.Value<string>("action") ?? "";
        // Maps each operation, and for kindergarten each action prefix, to a resource name. Every
        // name produced must also pass SafeScope, or ReserveAsync and UpdateCache will refuse the
        // key.
        var resource = operation switch
        {
            "almanac.backups" => "backups",
            "almanac.privacy-requests" => "privacy_requests",
            "almanac.consents" => "consents",
            "almanac.invitations" => "invitations",
            "almanac.lifecycle" => "lifecycle",
            "almanac.guardian-rights" => "guardian_rights",
            "almanac.access" => "institution_access",
            "root.data" => data["request"]?.Value<int>("Operation_Type") switch
            {
                140 => "creation",
                (int)Operation_Type.Update_Company => "settings",
                (int)Operation_Type.Feedback_Ticket_Message_List_Read => "receipt:" + IdentifierNumber.Read(data["request"]?["Feedback_Ticket"]?["TicketId"], false),
                _ => "feedback",
            },
            "almanac.kindergarten" => "kg:" + (action switch
            {
                { } a when a.StartsWith("center_attendance_", StringComparison.Ordinal) => "bulk_attendance",
                { } a when a.StartsWith("center_visit_", StringComparison.Ordinal) => "visits",
                { } a when a.StartsWith("center_finance_location_", StringComparison.Ordinal) => "finance_locations",
                { } a when a.StartsWith("center_finance_", StringComparison.Ordinal) => "finance",
                { } a when a.StartsWith("center_payer_", StringComparison.Ordinal) => "payers",
                { } a when a.StartsWith("center_price_", StringComparison.Ordinal) => "pricing",
                { } a when a.StartsWith("center_session_", StringComparison.Ordinal) =>
                    "sessions/" + data.Value<long>("termId").ToString(CultureInfo.InvariantCulture) + "/" + data.Value<string>("date"),
                { } a when a.StartsWith("center_notice_", StringComparison.Ordinal) => "notices",
                { } a when a.StartsWith("center_makeup_", StringComparison.Ordinal) => "makeups",
                { } a when a.StartsWith("center_schedule_", StringComparison.Ordinal) => "schedule",
                { } a when a.StartsWith("center_resource_", StringComparison.Ordinal) => "resources",
                { } a when a.StartsWith("center_safety_", StringComparison.Ordinal) => "safety",
                { } a when a.StartsWith("center_activity_", StringComparison.Ordinal) => "activities",
                { } a when a.StartsWith("center_publication_", StringComparison.Ordinal) => "publications",
                "center_family_read" => "family",
                { } a when a.StartsWith("center_staff_", StringComparison.Ordinal) => "staff",
                _ => data.Value<string>("module")
                ?? (action.StartsWith("year") ? "years" : action.StartsWith("period") ? "periods"
                    : action.StartsWith("admission") ? "admissions" : action.StartsWith("complaint") ? "complaints"
                    : action.StartsWith("identity") || action.StartsWith("center_identity_") ? "identities"
                    : action.StartsWith("center_staff_", StringComparison.Ordinal) ? "staff" : action.StartsWith("portal") ? "portal" : "settings"),
            }),
            _ when operation.StartsWith("user.") => "profile",
            _ => "school",
        };
        // The school segment is lowercased so that differently cased GUIDs share one scope. With
        // no school the key looks like "HEX::school", and SafeScope accepts the empty middle
        // segment.
        return Account(username) + ":" + school.ToLowerInvariant() + ":" + resource;
    }

    /// <summary>Only versioned kindergarten writes with a request ID may be replayed.</summary>
    internal static bool SupportsReplay(string operation, JObject data)
    {
        // Only kindergarten requests can be replayed, and they need a parseable requestId. A
        // missing requestId gives null, which Guid.TryParse rejects.
        if (operation != "almanac.kindergarten" || !Guid.TryParse(data.Value<string>("requestId"), out _))
            return false;
        var action = data.Value<string>("action");
        // && binds tighter than ||, and each "is ... or ..." pattern applies only to action. Each
        // line therefore reads as one contract-version check combined with one action check. Three
        // contracts require the literal version 1; the rest go through AlmanacContract.Supports.
        return action is "portal_save" or "admission_save" or "admission_sign" or "admission_submit"
                or "admission_reject" or "admission_return" or "admission_approve" or "admission_template_save"
            || data.Value<int?>("expectedCenterIdentityVersion") == 1 && action is "center_identity_link" or "center_identity_unlink"
            || data.Value<int?>("expectedCenterStaffWriteVersion") == 1 && action == "center_staff_save"
            || data.Value<int?>("expectedCenterPublicationVersion") == 1 && action is "center_publication_save" or "center_publication_revoke"
            || AlmanacContract.Supports(data, "expectedCenterActivityVersion") && CenterActivityContract.Writes.Contains(action)
            || AlmanacContract.Supports(data, "expectedCenterResourceVersion") && action == "center_resource_save"
            || AlmanacContract.Supports(data, "expectedCenterScheduleChangeVersion") && action == "center_schedule_save"
            || AlmanacContract.Supports(data, "expectedCenterFinanceVersion") && action == "center_finance_save"
            || AlmanacContract.Supports(data, "expectedCenterBulkAttendanceVersion") && action == "center_attendance_save"
            || AlmanacContract.Supports(data, "expectedCenterVisitVersion") && action == "center_visit_save"
            || AlmanacContract.Supports(data, "expectedCenterFinanceLocationVersion") && action == "center_finance_location_save"
            || AlmanacContract.Supports(data, "expectedCenterPayerVersion") && action == "center_payer_save"
            || AlmanacContract.Supports(data, "expectedCenterPricingVersion") && action == "center_price_save"
            || AlmanacContract.Supports(data, "expectedCenterSessionReportVersion") && action == "center_session_save"
            || AlmanacContract.Supports(data, "expectedCenterNoticeVersion") && CenterNoticeContract.Writes.Contains(action)
            || AlmanacContract.Supports(data, "expectedCenterMakeupVersion") && action == "center_makeup_save"
            || AlmanacContract.Supports(data, "expectedCenterSafetyVersion") && action == "center_safety_save";
    }

    /// <summary>
    /// The newline separates operation from JSON, and the JSON is compact. Any change in a value or
    /// in property order gives a different hash. ReserveAsync compares this hash with the server's
    /// echo, and ReadCompletedAsync compares the stored hash with a receipt's requestHash.
    /// </summary>
    private static string Hash(string operation, JObject data) => Convert.ToHexString(
        SHA256.HashData(Encoding.UTF8.GetBytes(operation + "\n" + data.ToString(Formatting.None))));

    /// <summary>Loads the server journal once per account and imports rows left in the local file.</summary>
    internal static async Task EnsureAsync(string username, Func<JObject, Task<JObject>> call, bool refresh = false)
    {
        var account = Account(username);
        // Holds the gate for the whole load, so a concurrent reserve or complete waits until the
        // cache is filled. The delegate and UpdateCache are called directly here, because
        // ChangeAsync would wait on this same gate forever.
        await RemoteGate.WaitAsync();
        try
        {
            bool loaded;
            // Loaded is read under Gate. It is written only after a full load succeeds.
            lock (Gate) loaded = Loaded.Contains(account);
            // Once an account is loaded, a call without refresh makes no request.
            if (loaded && !refresh) return;
            // The list response replaces this account's cache slice. On a forced refresh of a
            // loaded account the method stops after this step, so the local file is imported only
            // once.
            UpdateCache(account, await call(new JObject { ["action"] = "list" }));
            if (loaded) return;
            // Only this account's local rows are taken. Load throws on a malformed file; the
            // exception propagates and the account stays unloaded, so the next call tries again.
            var local = Load().Where(pair => pair.Key.StartsWith(account + ":", StringComparison.Ordinal)).ToArray();
            if (local.Length != 0)
            {
                // Keys drop the account prefix, as the server expects. Legacy rows are sent too,
                // with Uncertain set to true and a null Hash.
                var entries = new JObject(local.Select(pair => new JProperty(ServerScope(pair.Key), JObject.FromObject(pair.Value))));
                UpdateCache(account, await call(new JObject { ["action"] = "import", ["entries"] = entries }));
            }
            // Reached only when the list and the optional import both succeeded.
            lock (Gate) Loaded.Add(account);
        }
        finally
        {
            // Released in finally, so a failed call or an invalid response does not leave every
            // later journal call waiting.
            RemoteGate.Release();
        }
    }

    /// <summary>
    /// Forces a list call for this user through the journal endpoint, so the cache shows rows
    /// changed elsewhere.
    /// </summary>
    internal static Task RefreshAsync(User user) =>
        EnsureAsync(user.Username, request => AlmanacApiClient.SendAsync(user, Operation, request, null, false, null, null), true);

    /// <summary>
    /// Reserves a scope on the server. A busy or conflicting reservation refreshes
    /// the cache and blocks reuse.
    /// </summary>
    internal static async Task<Ticket> ReserveAsync(string username, string scope,
        string requestId, string operation, JObject payload,
        Func<JObject, Task<JObject>> call)
    {
        // Checked before any network call: the request ID must be a non-empty GUID, the operation
        // must be known, and the scope must pass SafeScope.
        if (!Guid.TryParse(requestId, out var parsed) || parsed == Guid.Empty ||
            !DiagnosticPrivacy.KnownOperation(operation) || !SafeScope(scope))
            throw new AlmanacValueException(false);
        // For root.data the journal action is the numeric Operation_Type as text; for other
        // operations it is the action field.
        var action = operation == "root.data"
            ? payload["request"]?["Operation_Type"]?.ToString()
            : payload.Value<string>("action");
        // CreatedAtUtc uses the round-trip "O" format, which Load later checks through
        // AlmanacValues.TryInstant.
        var entry = new Entry(requestId, Hash(operation, payload), operation, DiagnosticPrivacy.JournalAction(operation, action),
            DateTimeOffset.UtcNow.ToString("O"), SupportsReplay(operation, payload), Guid.NewGuid().ToString("N"), 0, 0, false);
        JObject response;
        try
        {
            // ChangeAsync refreshes the cache from the response before returning, so PendingId
            // shows the new row right away.
            response = await ChangeAsync(username, new JObject
            {
                ["action"] = "reserve",
                ["scope"] = ServerScope(scope),
                ["entry"] = JObject.FromObject(entry),
            }, call);
        }
        catch (AlmanacApiException ex) when (ex.Code is "write-recovery-busy" or "write-recovery-conflict")
        {
            // This refresh runs after ChangeAsync has released RemoteGate, so EnsureAsync can take
            // the gate. It brings in the row that blocked the reservation.
            await EnsureAsync(username, call, true);
            // A busy row and a conflicting row get different messages. The original API exception
            // is kept as the inner exception.
            throw new AlmanacUncertainWriteException(ex.Code == "write-recovery-busy" ? Busy : Changed, ex);
        }
        catch (Exception ex) when (ex is HttpRequestException or OperationCanceledException)
        {
            // Transport failure or cancellation leaves unknown whether the server stored the
            // reservation. Abandoning the same lease clears it if it exists. A failure here is
            // ignored, so the caller sees the first exception.
            try
            {
                await ChangeAsync(username, Mutation("abandon", scope, entry), call);
            }
            catch (Exception abandon) when (abandon is HttpRequestException or OperationCanceledException or AlmanacApiException)
            {
            }
            // A bare throw rethrows the original exception with its stack trace.
            throw;
        }
        var reserved = response["reserved"]?.ToObject<Entry>();
        // The server must echo this lease, request ID and hash. A row with another lease means the
        // reservation does not belong to this call, so the outcome is reported as unknown.
        if (reserved is null || reserved.Lease != entry.Lease || reserved.RequestId != entry.RequestId || reserved.Hash != entry.Hash)
            throw new AlmanacUncertainWriteException(Unknown, null);
        // The Ticket holds the server's copy of the entry, which PendingMatches later compares by
        // Lease and RequestId.
        return new Ticket(scope, reserved, response.Value<bool>("replay"));
    }

    /// <summary>
    /// Clears the live anchor; an anchor that is still pending afterwards leaves the outcome unknown.
    /// </summary>
    internal static async Task CompleteAsync(string username, Ticket ticket,
        Func<JObject, Task<JObject>> call)
    {
        // ChangeAsync has just replaced the cache with the server's answer. If this lease and
        // request ID are still listed, the server did not clear the row.
        await ChangeAsync(username, Mutation("complete", ticket.Scope, ticket.Entry), call);
        if (PendingMatches(ticket.Scope, ticket.Entry))
            throw new AlmanacUncertainWriteException(Unknown, null);
    }

    /// <summary>
    /// Unlike FinishAsync, no cache check is made and failures reach the caller.
    /// </summary>
    internal static async Task AbandonAsync(string username, Ticket ticket,
        Func<JObject, Task<JObject>> call) =>
        await ChangeAsync(username, Mutation("abandon", ticket.Scope, ticket.Entry), call);

    /// <summary>Releases a still-pending anchor; transport and API failures leave it in place.</summary>
    internal static async Task FinishAsync(string username, Ticket ticket,
        Func<JObject, Task<JObject>> call)
    {
        // Skips the call when the cache no longer holds this lease, for example after
        // CompleteAsync already cleared it.
        if (!PendingMatches(ticket.Scope, ticket.Entry)) return;
        try
        {
            // Transport and API failures are ignored. The row stays pending and can later be
            // confirmed through ReadCompletedAsync.
            await ChangeAsync(username, Mutation("finish", ticket.Scope, ticket.Entry), call);
        }
        catch (HttpRequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }
        catch (AlmanacApiException)
        {
        }
    }

    /// <summary>
    /// Expects the full local key. Returns null when no row is pending for that scope.
    /// </summary>
    internal static string? PendingId(string scope)
    {
        lock (Gate) return Cache.GetValueOrDefault(scope)?.RequestId;
    }

    /// <summary>
    /// Copies the dictionary under the lock so callers can enumerate it without holding Gate. Entry
    /// records cannot be changed after creation.
    /// </summary>
    internal static IReadOnlyDictionary<string, Entry> Snapshot() { lock (Gate) return new Dictionary<string, Entry>(Cache); }

    /// <summary>
    /// Returns this user's rows keyed by their full local scope, in the same form as Scope and
    /// PendingMatches use.
    /// </summary>
    internal static IReadOnlyDictionary<string, Entry> ForUser(string username)
    {
        lock (Gate)
            return Cache.Where(pair => pair.Key.StartsWith(Account(username) + ":", StringComparison.Ordinal))
                .ToDictionary();
    }

    /// <summary>
    /// Compares only Lease and RequestId, not Hash. A newer reservation on the same scope has a
    /// different lease and does not match.
    /// </summary>
    internal static bool PendingMatches(string scope, Entry entry)
    {
        lock (Gate)
            return Cache.TryGetValue(scope, out var current) && current.Lease == entry.Lease && current.RequestId == entry.RequestId;
    }

    internal static Task<bool> CompleteAuditedAsync(User user, string scope, Entry expected) =>
        CompleteAuditedAsync(user.Username, scope, expected,
            request => AlmanacApiClient.SendAsync(user, Operation, request, null, false, null, null));

    /// <summary>Confirms completion only while the same lease is still pending.</summary>
    private static async Task<bool> CompleteAuditedAsync(string username, string scope,
        Entry expected, Func<JObject, Task<JObject>> call)
    {
        // Checking locally first avoids a server call when the row is already gone or was
        // replaced. True only when the server reports completed.
        if (!PendingMatches(scope, expected)) return false;
        return (await ChangeAsync(username, Mutation("confirm", scope, expected), call)).Value<bool>("completed");
    }

    /// <summary>
    /// Request body shared by complete, abandon, finish and confirm. It identifies a row by its
    /// server scope, lease and request ID.
    /// </summary>
    private static JObject Mutation(string action, string scope, Entry entry) => new()
    {
        ["action"] = action,
        ["scope"] = ServerScope(scope),
        ["lease"] = entry.Lease,
        ["requestId"] = entry.RequestId,
    };

    /// <summary>
    /// Removes everything up to the first colon. The account hash contains no colon, so
    /// "HEX:guid:kg:years" becomes "guid:kg:years".
    /// </summary>
    private static string ServerScope(string scope) => scope.Substring(scope.IndexOf(':') + 1);

    private static async Task<JObject> ChangeAsync(string username, JObject request,
        Func<JObject, Task<JObject>> call)
    {
        // Serializes this call with EnsureAsync and with other changes, so cache replacements
        // happen in the order the responses arrive.
        await RemoteGate.WaitAsync();
        try
        {
            var response = await call(request);
            // The cache is updated before the response is returned, so checks after the call see
            // the server's new state. If validation throws, the caller gets Unknown even though
            // the server call succeeded.
            UpdateCache(Account(username), response);
            return response;
        }
        finally
        {
            RemoteGate.Release();
        }
    }

    /// <summary>
    /// All validation runs before the lock. A bad response throws Unknown and leaves the previous
    /// cache as it was.
    /// </summary>
    private static void UpdateCache(string account, JObject response)
    {
        // Only recoveryVersion 1 with an entries object is accepted. Any other shape means the
        // journal state cannot be trusted.
        if (response.Value<int?>("recoveryVersion") != 1 || response["entries"] is not JObject entries)
            throw new AlmanacUncertainWriteException(Unknown, null);
        var map = entries.ToObject<Dictionary<string, Entry>>() ?? throw new AlmanacUncertainWriteException(Unknown, null);
        // Each server key, once the account prefix is added, must pass SafeScope. Each row must
        // have a GUID request ID and a lease.
        if (map.Any(pair => !SafeScope(account + ":" + pair.Key) || pair.Value is null ||
                            !Guid.TryParse(pair.Value.RequestId, out _) || pair.Value.Lease is null))
            throw new AlmanacUncertainWriteException(Unknown, null);
        lock (Gate)
        {
            // The keys are copied to an array first, because removing entries while enumerating
            // the dictionary would throw.
            foreach (var key in Cache.Keys.Where(key => key.StartsWith(account + ":", StringComparison.Ordinal)).ToArray())
                Cache.Remove(key);
            foreach (var (scope, entry) in map)
                Cache.Add(account + ":" + scope, entry);
        }
    }

    /// <summary>
    /// Read back exact pre-send ownership. Refreshing another row or a fresh
    /// request ID for the same scope is not confirmation.
    /// </summary>
    internal static async Task ReadCompletedAsync(string username, string operation,
        JObject data, JObject result, IReadOnlyDictionary<string, Entry> startedWith,
        Func<JObject, Task<JObject>> call)
    {
        // Verify that the specific pre-send row finished server-side before
        // dropping its durable anchor. A status payload must not rely on
        // transport-specific numeric result codes.
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_finance_status")
        {
            // The status request's data gives the scope. Example: "center_finance_status" matches
            // the "center_finance_" arm and gives "kg:finance", the same as "center_finance_save".
            var scope = Scope(username, operation, data);
            // Each check must hold: the status is completed, and the row recorded before sending
            // is replay-safe and has the matching save action. Its request ID must equal both the
            // query's ID and the receipt's ID, and its hash the receipt hash. Otherwise the row
            // stays pending.
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) &&
                started.ReplaySafe && started.Operation == operation &&
                started.Action == "center_finance_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            // A status query returns here whether or not it confirmed anything. The remaining
            // branches do not run.
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_attendance_status")
        {
            // "center_attendance_status" maps to "kg:bulk_attendance", the same scope as the
            // attendance save.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_attendance_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_visit_status")
        {
            // Visit status and visit save both map to "kg:visits".
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_visit_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_finance_location_status")
        {
            // The location prefix is tested first, so this status maps to "kg:finance_locations"
            // and not to "kg:finance".
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_finance_location_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_payer_status")
        {
            // Payer status and payer save share the "kg:payers" scope.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_payer_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_price_status")
        {
            // Price status and price save share the "kg:pricing" scope.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_price_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_session_status")
        {
            // The session scope includes termId and date, so the status query must send the same
            // values as the save.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_session_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_notice_status")
        {
            // Any action listed in CenterNoticeContract.Writes is accepted as the started action,
            // not one fixed save action.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation &&
                CenterNoticeContract.Writes.Contains(started.Action) &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_makeup_status")
        {
            // Makeup status and makeup save share the "kg:makeups" scope.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_makeup_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_schedule_status")
        {
            // Schedule status and schedule save share the "kg:schedule" scope.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_schedule_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_resource_status")
        {
            // Resource status and resource save share the "kg:resources" scope.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_resource_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_safety_status")
        {
            // Safety status and safety save share the "kg:safety" scope.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_safety_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_activity_status")
        {
            // Any action listed in CenterActivityContract.Writes is accepted as the started
            // action.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation &&
                CenterActivityContract.Writes.Contains(started.Action) &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_publication_status")
        {
            // Either of the two publication write actions can be the started row.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation &&
                started.Action is "center_publication_save" or "center_publication_revoke" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_staff_status")
        {
            // "center_staff_status" matches the "center_staff_" arm and shares "kg:staff" with the
            // save.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation && started.Action == "center_staff_save" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                receipt.Value<string>("action") == started.Action &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        if (operation == "almanac.kindergarten" &&
            data.Value<string>("action") == "center_identity_status")
        {
            // No prefix arm matches "center_identity_", so the fallback gives "kg:identities". A
            // module field in the status data would change the scope instead.
            var scope = Scope(username, operation, data);
            if (result.Value<string>("status") == "completed" &&
                result["receipt"] is JObject receipt &&
                startedWith.TryGetValue(scope, out var started) && started.ReplaySafe &&
                started.Operation == operation &&
                started.Action is "center_identity_link" or "center_identity_unlink" &&
                started.RequestId == data.Value<string>("requestId") &&
                started.RequestId == receipt.Value<string>("requestId") &&
                started.Hash == receipt.Value<string>("requestHash") &&
                started.Action == receipt.Value<string>("action") &&
                receipt.Value<string>("operation") == operation)
                await CompleteAuditedAsync(username, scope, started, call);
            return;
        }
        // A completed restore row is journaled only when its current request
        // receipt proves the exact accepted archive. A newly issued completion
        // ID does not replay the original row, and vice versa.
        if (operation == "almanac.backups" &&
            data.Value<string>("action") == "status" &&
            result["content"] is JObject backup)
        {
            // startedWith is the snapshot that was passed in. CompleteAuditedAsync still requires
            // the live cache to hold the same lease.
            var scope = Scope(username, operation, data);
            // A create is confirmed when the backup is completed and its id equals the row's
            // request ID. A restore is confirmed only at row_replay_verified with a matching
            // restoreRequestId.
            if (startedWith.TryGetValue(scope, out var job) &&
                Guid.TryParse(job.RequestId, out var expected) &&
                ((job.Action == "create" &&
                  backup.Value<string>("phase") == "completed" &&
                  Guid.TryParse(backup.Value<string>("id"), out var backupId) && backupId == expected) ||
                 (job.Action == "restore" &&
                  backup.Value<string>("restorePhase") == "row_replay_verified" &&
                  Guid.TryParse(backup.Value<string>("restoreRequestId"), out var restoreId) && restoreId == expected)))
                await CompleteAuditedAsync(username, scope, job, call);
            // A backup status that does not match leaves the row pending.
            return;
        }
        // School creation is confirmed through its own status operation, matched by a requestId
        // GUID.
        if (operation != "almanac.school.creation.status" ||
            !Guid.TryParse(data.Value<string>("requestId"), out var requestId))
            return;
        var status = result.Value<string>("status");
        // Both completed and failed are final outcomes, so either one clears the row. A completed
        // status also needs a schoolGuid that parses.
        if (status is not ("completed" or "failed") ||
            status == "completed" && !Guid.TryParse(result.Value<string>("schoolGuid"), out _))
            return;
        // Builds the creation scope with no school segment, "HEX::creation". Only a creation row
        // reserved without a companyGuid can match.
        var creation = Scope(username, "root.data", JObject.FromObject(new { request = new { Operation_Type = 140 } }));
        // Both IDs are parsed as GUIDs, so a difference in letter case does not block the match.
        if (!startedWith.TryGetValue(creation, out var pending) ||
            !Guid.TryParse(pending.RequestId, out var pendingId) || pendingId != requestId)
            return;
        // As in the other branches, the server still checks the lease before the row is cleared.
        await CompleteAuditedAsync(username, creation, pending, call);
    }

    private static Dictionary<string, Entry> Load()
    {
        // A missing file means no local rows to import.
        if (!File.Exists(PathName)) return [];
        using var reader = new JsonTextReader(new StringReader(File.ReadAllText(PathName)));
        // Keeps CreatedAtUtc as the raw string, so TryInstant checks the text that was actually
        // stored.
        reader.DateParseHandling = DateParseHandling.None;
        // Duplicate keys raise an error, so one scope cannot silently replace another's row.
        var root = JObject.Load(reader, new() { DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error });
        // A file without schemaVersion is the older format: a flat object mapping each scope to a
        // request ID string.
        if (root["schemaVersion"] is null)
        {
            var migrated = new Dictionary<string, Entry>();
            foreach (var property in root.Properties())
            {
                // One bad value rejects the whole file, not only that row.
                if (property.Value.Type != JTokenType.String ||
                    !Guid.TryParse(property.Value.Value<string>(), out var _) || !SafeScope(property.Name))
                    throw new InvalidDataException();
                // A legacy row has no hash, no timestamp and no replay flag. Its lease is
                // "legacy-" followed by the request ID, the form that schema-2 validation accepts
                // in place of a GUID lease.
                migrated[property.Name] = new(property.Value.Value<string>()!, null!, "legacy", "legacy", "", false,
                    "legacy-" + property.Value, 0, 0, true);
            }
            return migrated;
        }
        // Only schemaVersion 2 with an entries object is read. Any other version makes the file
        // invalid.
        if (root.Value<int>("schemaVersion") != 2 || root["entries"] is not JObject entries)
            throw new InvalidDataException();
        var map = entries.ToObject<Dictionary<string, Entry>>() ?? throw new InvalidDataException();
        foreach (var (scope, entry) in map)
        {
            // Rules for every row: a safe scope, a non-empty GUID request ID, and a known or
            // legacy operation. The lease is a GUID or the legacy form. A timestamp is required
            // except for legacy rows, and the numbers must not be negative. A hash is 64 hex
            // characters. A replay-safe row needs a hash and the kindergarten operation.
            if (entry is null || !SafeScope(scope)
                || !Guid.TryParse(entry.RequestId, out var requestId) || requestId == Guid.Empty
                || (entry.Operation != "legacy" && !DiagnosticPrivacy.KnownOperation(entry.Operation))
                || (entry.Lease != "legacy-" + entry.RequestId && !Guid.TryParse(entry.Lease, out _))
                || (entry.CreatedAtUtc != "" && !AlmanacValues.TryInstant(entry.CreatedAtUtc, out _))
                || (entry.CreatedAtUtc == "" && entry.Operation != "legacy")
                || entry.OwnerPid < 0 || entry.OwnerStart < 0
                || entry.Hash is not null && (entry.Hash.Length != 64 || entry.Hash.Any(c => !Uri.IsHexDigit(c)))
                || entry.ReplaySafe && (entry.Hash is null || entry.Operation != "almanac.kindergarten"))
                throw new InvalidDataException();
        }
        return map;
    }

    /// <summary>
    /// Validates keys from all three sources: reservations, server responses and the local file.
    /// </summary>
    private static bool SafeScope(string scope)
    {
        // The limit of 3 keeps colons inside the resource, so "HEX::kg:years" splits into "HEX",
        // "" and "kg:years".
        var parts = scope.Split(':', 3);
        // The account segment must be 64 hex characters. The school segment is empty or a GUID
        // other than all zeros.
        if (parts.Length != 3 || parts[0].Length != 64 || !parts[0].All(Uri.IsHexDigit) ||
            (parts[1] != "" && (!Guid.TryParse(parts[1], out var school) || school == Guid.Empty)))
            return false;
        // These are the resource names Scope produces that have no "kg:" prefix.
        var bounded = parts[2] is "backups" or "profile" or "privacy_requests"
            or "consents" or "creation" or "settings" or "feedback" or "invitations"
            or "lifecycle" or "guardian_rights" or "institution_access" or "school";
        if (bounded) return true;
        // The ticket id after "receipt:" must parse as a long greater than zero.
        if (parts[2].StartsWith("receipt:", StringComparison.Ordinal))
            return long.TryParse(parts[2].AsSpan(8), out var receiptId) && receiptId > 0;
        if (!parts[2].StartsWith("kg:", StringComparison.Ordinal)) return false;
        // Splitting on "/" must give exactly three parts. NumberStyles.None allows digits only,
        // and the round-trip comparison rejects leading zeros: "012" parses to 12, but "12"
        // differs from "012".
        if (parts[2].StartsWith("kg:sessions/", StringComparison.Ordinal))
        {
            var session = parts[2].Split('/');
            return session.Length == 3 && long.TryParse(session[1],
                    NumberStyles.None, CultureInfo.InvariantCulture, out var termId) && termId > 0
                && termId.ToString(CultureInfo.InvariantCulture) == session[1]
                && DateOnly.TryParseExact(session[2], "yyyy-MM-dd", CultureInfo.InvariantCulture,
                    DateTimeStyles.None, out _);
        }
        // The list includes an empty suffix, so "kg:" alone is accepted.
        bounded = parts[2][3..] is "years" or "periods" or "makeups" or "notices" or "pricing" or "finance"
            or "admissions" or "complaints" or "identities" or "activities" or "portal"
            or "safety" or "payers" or "visits" or "settings" or "schedule"
            or "publications" or "resources" or "finance_locations" or "bulk_attendance" or "";
        if (bounded) return true;
        // Any other suffix is handed to SensitiveDataAccess.Domains. Only a DesktopAccessException
        // counts as a rejection; other exceptions propagate.
        try { SensitiveDataAccess.Domains(parts[2][3..]); return true; }
        catch (DesktopAccessException) { return false; }
    }

    /// <summary>
    /// Kindergarten actions that IsWrite treats as reads. Any action missing from this set,
    /// including a new read, is treated as a write and reserved. The status actions are listed
    /// here, so status polls are never reserved themselves.
    /// </summary>
    private static readonly HashSet<string> Reads =
        ("read profile summary portal identity_options references document history years year_check year_history " +
         "group_options periods complaint_page complaint_options complaint_history admission_page admission_get admission_search " +
         "admission_history admission_print admission_template_page admission_template_get admission_template_history " +
         "center_lesson_page center_lesson_get center_lesson_snapshot center_child_portrait_get center_curriculum_get center_material_download center_structure_options child_history " +
         "center_identity_options center_identity_status center_identity_history " +
         "center_staff_read center_staff_workspace center_staff_status center_family_read " +
         "center_publication_options center_publication_status center_publication_history " +
         "center_staff_lessons center_staff_lesson center_staff_material " +
         "center_activity_teacher_read center_activity_child_read center_activity_reports_read center_activity_get center_activity_status center_activity_history center_activity_admin_read center_activity_admin_get " +
         "center_safety_children center_safety_read center_safety_staff center_safety_history center_safety_status " +
         "center_resource_assets center_resource_terms center_resource_reservations center_resource_get center_resource_history center_resource_status " +
         "center_schedule_plan center_schedule_status center_schedule_history " +
         "center_makeup_options center_makeup_source center_makeup_plan center_makeup_status center_makeup_history " +
         "center_notice_options center_notice_preview center_notice_read center_notice_status center_notice_history center_notice_recipients " +
         "center_session_get center_session_history center_session_status " +
         "center_price_options center_price_page center_price_get center_price_status center_price_history " +
         "center_payer_options center_payer_page center_payer_get center_payer_status center_payer_history " +
         "center_finance_options center_finance_preview center_finance_page center_finance_get center_finance_status " +
         "center_finance_history center_finance_export center_finance_report " +
         "center_finance_location_sources center_finance_location_page center_finance_location_preview " +
         "center_finance_location_get center_finance_location_history " +
         "center_finance_location_status center_finance_location_report " +
         "center_attendance_terms center_attendance_get center_attendance_preview " +
         "center_attendance_history center_attendance_status " +
         "center_visit_sources center_visit_page center_visit_get " +
         "center_visit_preview center_visit_history center_visit_status").Split(' ').ToHashSet();
}
