/*
 * Drives institution backup jobs through the server's almanac.backups endpoint for one
 * administrator connection. It lists, creates and checks jobs, plans and replays restores, and
 * downloads a finished package. The constructor captures the institution and role, and Require
 * re-checks the live connection against them around every server call. SendAsync stamps each
 * request with the institution, action and expected actor. The static ValidateInput and Validate
 * set the allowed shape of such a request and of the server's reply, rebuilding the reply from
 * only the keys they have verified. DownloadAsync repeats SendAsync over 1 MiB offsets into a
 * temporary file that replaces the target only after its checksums match.
 */
namespace Almanac;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using root;
using System.Collections.Concurrent;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.Formats.Asn1;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Media;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Windows.Graphics.Printing;
using Windows.UI;
using Windows.UI.ViewManagement;

/// <summary>InstitutionBackupService.cs
/// Институциски backup,replay и restore.</summary>
internal sealed class InstitutionBackupService
{
    /// <summary>
    /// Session user whose Username scopes the pending id and whose ID is sent and checked as the
    /// expected actor.
    /// </summary>
    private User _user;
    /// <summary>
    /// Live connection; its Role and Company_ID are read again on every Require call, not just at
    /// construction.
    /// </summary>
    private User_Connection _school;
    /// <summary>InstitutionBackupService(user, school)
    ///Гради InstitutionBackupService со зависности.</summary>
    public InstitutionBackupService(User user,
        User_Connection school)
    {
        _user = user;
        _school = school;
        // Captures the institution in its wire form once, so Require can later reject a connection
        // that has switched institution.
        _company = InstitutionId.Read(_school.Company_ID).WireValue;
        // Role snapshot; Require throws if the connection's role no longer equals this value, so a
        // role change mid-session blocks further calls.
        _role = (int)_school.Role;
    }
    /// <summary>
    /// Each check throws on failure, so the order only decides which refusal is raised first. The
    /// export flag switches the sensitive-data check from Read to Export.
    /// </summary>
    private void Require(bool export = false)
    {
        if ((!SchoolModuleAccess.IsAdministrator(_school.Role)) || ((int)_school.Role != _role))
        {
            throw new DesktopAccessException();
        }
        DesktopAccessPolicy.Require(_school.Role,
         "governance");
        SensitiveDataAccess.RequireAll(_school.Role,
         export ? SensitiveDataAccess.Operation.Export : SensitiveDataAccess.Operation.Read);
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID,
         _company);
    }
    /// <summary>
    /// MaxBytes is 536,870,912 bytes (512 MiB) and ChunkBytes 1,048,576 (1 MiB). The request check,
    /// the reply check and the download loop all share these bounds.
    /// </summary>
    internal const int MaxBytes = 512 * 1024 * 1024, ChunkBytes = 1024 * 1024;
    private readonly string _company;
    private readonly int _role;
    /// <summary>Pending
    ///Враќа pending.</summary>
    internal string Pending
    {
        get
        {
            // Builds the recovery scope from the username, the endpoint name and the company guid,
            // so each user and institution pair gets its own pending id.
            return WriteRecovery.PendingId(WriteRecovery.Scope(_user.Username,
             "almanac.backups",
             new JObject() { ["companyGuid"] = _company }));
        }
    }
    /// <summary>SendAsync(action, fields)</summary>
    internal async Task<JObject> SendAsync(string action,
        JObject? fields = null)
    {
        // Create, download and restore need the Export level of sensitive-data access; every other
        // action needs Read.
        this.Require(action is "create" or "download" or "restore");
        if (action == "restore")
        {
            // Restore changes data, so it also needs Write access on top of the Export check
            // above.
            SensitiveDataAccess.RequireAll(_school.Role,
             SensitiveDataAccess.Operation.Write);
        }
        // Deep-clones the caller's fields so the caller's object is left unchanged. The four keys
        // below are set afterwards, so they override any caller value of the same name.
        JObject payload = fields is null ? new JObject() : (JObject)fields.DeepClone();
        payload["companyGuid"] = _company;
        payload["action"] = action;
        payload["expectedActorUserId"] = _user.ID;
        payload["expectedActorRole"] = _role;
        JObject response = await AlmanacApiClient.SendAsync(_user,
         "almanac.backups",
         payload);
        // Repeats the access check after the await, so a role or institution change during the
        // round trip still stops the result from being used.
        this.Require(action is "create" or "download" or "restore");
        // The server must echo the same actor id and role that were sent as expected; otherwise
        // the reply is refused.
        if ((response.Value<int>("actorUserId") != _user.ID) || (response.Value<int>("actorRole") != _role))
        {
            throw new DesktopAccessException();
        }
        // Only the content object is returned; the envelope fields have already been checked
        // above.
        return (JObject)response["content"]!;
    }
    /// <summary>
    /// Static check of an outgoing request; every failure raises the same
    /// AlmanacValueException(false), whatever the cause.
    /// </summary>
    internal static void ValidateInput(JObject d)
    {
        // A field passes only if it is a string token that parses as a GUID other than the
        // all-zero one. A missing or numeric field fails.
        void GuidValue(string f)
        {
            if ((d[f] is null) || (d[f]!.Type != JTokenType.String) || (!System.Guid.TryParse(d.Value<string>(f),
             out System.Guid g)) || (g == System.Guid.Empty)) { throw new AlmanacValueException(false); }
        }
        // The returned value is discarded, so the call matters only for what Read does with the
        // companyGuid string.
        InstitutionId.Read(d.Value<string>("companyGuid"));
        string action = d.Value<string>("action")!;
        // A missing action reads as null, matches none of the seven names and is rejected here.
        if (action is not ("capabilities" or "restore_plan" or "list" or "create" or "status" or "download" or "restore")) { throw new AlmanacValueException(false); }
        // A list page must be an integer token from 0 to 200; a numeric string such as "3" fails
        // the token-type test.
        if (action == "list" && ((d["page"] is null) || (d["page"]!.Type != JTokenType.Integer) || d.Value<long>("page") is < 0 or > 200)) { throw new AlmanacValueException(false); }
        // These four actions name an existing job, so they need its id; create and restore carry
        // their own requestId.
        if (action is "status" or "download" or "restore_plan" or "restore") { GuidValue("id"); }
        if (action is "create" or "restore") { GuidValue("requestId"); }
        // The expected actor id must be an integer from 1 to int.MaxValue, and the role must be
        // Owner, Direktor or Manager.
        if ((d["expectedActorUserId"] is null) || (d["expectedActorUserId"]!.Type != JTokenType.Integer) || d.Value<long>("expectedActorUserId") is < 1 or > int.MaxValue || (d["expectedActorRole"] is null) || (d["expectedActorRole"]!.Type != JTokenType.Integer) || (d.Value<int>("expectedActorRole") is not ((int)User_Role.Owner or (int)User_Role.Direktor or (int)User_Role.Manager))) { throw new AlmanacValueException(false); }
        // The offset must be chunk-aligned and below MaxBytes. For example 2,097,152 (two chunks)
        // passes, 1,000 fails, and the largest allowed is 535,822,336 (511 chunks).
        if (action == "download" && ((d["offset"] is null) || (d["offset"]!.Type != JTokenType.Integer) || d.Value<long>("offset") is < 0 or >= MaxBytes || d.Value<long>("offset") % ChunkBytes != 0)) { throw new AlmanacValueException(false); }
        if (action == "restore")
        {
            GuidValue("targetId");
            // A restore needs a 64-hex-digit plan hash and an explicit boolean true confirmation;
            // false, a missing key or the string "true" all fail.
            if (!IsHash(d.Value<string>("planHash"))
             || (d["confirmIsolatedRestore"] is null) || (d["confirmIsolatedRestore"]!.Type != JTokenType.Boolean) || !d.Value<bool>("confirmIsolatedRestore"))
            { throw new AlmanacValueException(false); }
        }
    }
    /// <summary>
    /// Null gives a null length, which is not 64, so null returns false. Uri.IsHexDigit accepts
    /// both letter cases.
    /// </summary>
    private static bool IsHash(string? value)
     => (value?.Length == 64) && value.All(Uri.IsHexDigit);
    /// <summary>InstitutionBackupService.Validate(request, result, uncertain)</summary>
    internal static JObject Validate(JObject request,
        JObject result,
        bool uncertain)
    {
        void OneOf(bool ok)
        {
            if (!ok)
            {
                throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                 uncertain);
            }
        }
        long Integer(JObject o,
            string key,
            long min = 0,
            long max = int.MaxValue)
        {
            // The key must be an integer token within [min, max]; a string "5" or a float fails
            // even when the value is in range.
            OneOf(o[key] is { Type: JTokenType.Integer } && o.Value<long>(key) >= min && o.Value<long>(key) <= max);
            return o.Value<long>(key);
        }
        string Text(JObject o,
            string key,
            int max = 128)
        {
            // The max argument caps string length, 128 characters by default.
            OneOf(o[key] is { Type: JTokenType.String } && o.Value<string>(key)!.Length <= max);
            return o.Value<string>(key)!;
        }
        bool Boolean(JObject o,
            string key)
        {
            OneOf(o[key] is { Type: JTokenType.Boolean });
            return o.Value<bool>(key);
        }
        void OneGuid(JObject j,
            string key,
            bool allowEmpty = false)
        {
            string value = Text(j,
             key);
            // && binds tighter than ||, so an empty string passes only when allowEmpty is set;
            // otherwise the value must parse as a non-zero GUID.
            OneOf(allowEmpty && (value == string.Empty) || (System.Guid.TryParse(value,
             out System.Guid g) && g != System.Guid.Empty));
        }
        void OneHash(JObject j,
            string key,
            bool allowEmpty = false)
        {
            string value = Text(j,
             key);
            OneOf(allowEmpty && (value == string.Empty) || IsHash(value));
        }
        // Validates one job record, used for list items and for create, status and restore
        // replies, and returns it with the optional fields filled in.
        JObject One(JObject j)
        {
            OneGuid(j,
             "id");
            Integer(j,
             "actorId",
             1);
            Integer(j,
             "actorRole",
             1,
             3);
            Text(j,
             "phase",
             128);
            string phase = j.Value<string>("phase")!;
            // Only these three phases are accepted; any other string fails the reply.
            OneOf(phase is "started" or "completed" or "uncertain");
            // A completed job must report at least 37 bytes, while other phases may report 0. The
            // cap is MaxBytes in both cases.
            Integer(j,
             "bytes",
             phase == "completed" ? 37 : 0,
             MaxBytes);
            // The package hash may be empty until the phase is completed.
            OneHash(j,
             "sha256",
             phase != "completed");
            OneOf(AlmanacValues.TryInstant(Text(j,
             "atUtc"),
                out _));
            // The scope must be exactly this literal, and the job must not claim to be a complete
            // institution backup.
            OneOf(Text(j,
             "scope") == "00_x_direct_tenant_tables" && !Boolean(j,
             "completeInstitutionBackup"));
            OneGuid(j,
             "targetId",
             true);
            OneHash(j,
             "planHash",
             true);
            Integer(j,
             "tables",
             0,
             256);
            // The row cap equals 256 tables at 10,000 rows each, the same per-table limits the
            // restore plan check applies, giving 2,560,000.
            Integer(j,
             "rows",
             0,
             (long)256 * 10000);
            OneHash(j,
             "reportHash",
             true);
            // Zero is allowed here because a job that was never restored has no restore actor; the
            // verified branch below raises the minimum to 1.
            Integer(j,
             "restoreActorId",
             0);
            Integer(j,
             "restoreActorRole",
             0,
             3);
            OneGuid(j,
             "restoreRequestId",
             true);
            // The optional fields below are checked only when present; their defaults are set
            // after Pick.
            if (j["schemaRestored"] is not null)
            {
                Boolean(j,
                 "schemaRestored");
            }
            if (j["files"] is not null)
            {
                Integer(j,
                 "files",
                 0,
                 512);
            }
            if (j["fileBytes"] is not null)
            {
                Integer(j,
                 "fileBytes",
                 0,
                 MaxBytes);
            }
            if (j["filesRestored"] is not null)
            {
                Boolean(j,
                 "filesRestored");
            }
            if (j["routines"] is not null)
            {
                Integer(j,
                 "routines",
                 0,
                 1);
            }
            if (j["routinesRestored"] is not null)
            {
                Boolean(j,
                 "routinesRestored");
            }
            string restorePhase = Text(j,
             "restorePhase");
            OneOf(restorePhase is "not_started" or "started" or "uncertain" or "row_replay_verified");
            // A reply claiming the application restore was verified is refused.
            OneOf(!Boolean(j,
             "applicationRestoreVerified"));
            bool rowReplayVerified = Boolean(j,
             "rowReplayVerified");
            // The flag and the phase must agree in both directions: true only with
            // row_replay_verified, false with every other phase.
            OneOf(rowReplayVerified == (restorePhase == "row_replay_verified"));
            // Once rows are replayed, the restore fields that may be empty before must all be
            // filled.
            if (rowReplayVerified)
            {
                OneHash(j,
                 "reportHash");
                OneGuid(j,
                 "targetId");
                OneGuid(j,
                 "restoreRequestId");
                Integer(j,
                 "restoreActorId",
                 1);
                Integer(j,
                 "restoreActorRole",
                 1,
                 3);
            }
            // Accepts either a token already typed as a date or a string that parses as an
            // instant; the || stops Text from rejecting a date token.
            OneOf(j["restoreAtUtc"] is { Type: JTokenType.Date } || AlmanacValues.TryInstant(Text(j,
             "restoreAtUtc"),
                out _));
            // Pick throws if any of these keys is missing; the catch-all at the end turns that
            // into a contract exception.
            JObject output = Pick(j,
             "id",
             "actorId",
             "actorRole",
             "phase",
             "sha256",
             "bytes",
             "atUtc",
             "scope",
             "completeInstitutionBackup",
             "targetId",
             "planHash",
             "restorePhase",
             "restoreAtUtc",
             "rowReplayVerified",
             "applicationRestoreVerified",
             "tables",
             "rows",
             "reportHash",
             "restoreActorId",
             "restoreActorRole",
             "restoreRequestId");
            // Missing optional fields get fixed defaults, so every returned job has them. For
            // example, an absent files key gives files = 0.
            output["schemaRestored"] = j.Value<bool?>("schemaRestored") ?? false;
            output["files"] = j.Value<int?>("files") ?? 0;
            output["fileBytes"] = j.Value<long?>("fileBytes") ?? 0;
            output["filesRestored"] = j.Value<bool?>("filesRestored") ?? false;
            output["routines"] = j.Value<int?>("routines") ?? 0;
            output["routinesRestored"] = j.Value<bool?>("routinesRestored") ?? false;
            return output;
        }
        try
        {
            // The reply must carry backup version 2 and echo the requested action.
            OneOf(result["backupVersion"] is { Type: JTokenType.Integer } && result.Value<int>("backupVersion") == 2 && Text(result,
             "action",
             128) == request.Value<string>("action"));
            InstitutionId.Read(Text(result,
             "companyGuid",
             128));
            // The reply's institution must be the one the request named.
            AlmanacIdentityContract.RequireSameInstitution(Text(result,
             "companyGuid",
             128),
             request.Value<string>("companyGuid")!);
            // The actor id and role must equal the expected values sent, and the role must lie
            // numerically between Owner and Manager.
            OneOf(Integer(result,
             "actorUserId",
             1) == request.Value<long>("expectedActorUserId") && Integer(result,
             "actorRole",
             (int)User_Role.Owner,
             (int)User_Role.Manager) == request.Value<long>("expectedActorRole"));
            OneOf(result["content"] is JObject);
            JObject content = (JObject)result["content"]!;
            string action = request.Value<string>("action")!;
            JObject output;
            if (action == "capabilities")
            {
                Boolean(content,
                 "configured");
                OneOf(Text(content,
                 "scope") == "00_x_direct_tenant_tables" && !Boolean(content,
                 "completeInstitutionBackup") && !Boolean(content,
                 "automaticScheduling") && !Boolean(content,
                 "automaticDeletion"));
                // The server limits must equal this client's constants exactly, or chunked
                // downloads would not line up.
                OneOf(Integer(content,
                 "maximumBytes") == MaxBytes && Integer(content,
                 "chunkBytes") == ChunkBytes);
                Boolean(content,
                 "isolatedRestoreConfigured");
                // These five values are only checked to be integers from 0 to int.MaxValue.
                foreach (string key in new[] { "frequencyHours", "retentionDays", "rpoHours", "rtoHours", "operatorUserId" })
                {
                    Integer(content,
                     key);
                }
                output = Pick(content,
                 "configured",
                 "scope",
                 "completeInstitutionBackup",
                 "maximumBytes",
                 "chunkBytes",
                 "automaticScheduling",
                 "automaticDeletion",
                 "isolatedRestoreConfigured",
                 "frequencyHours",
                 "retentionDays",
                 "rpoHours",
                 "rtoHours",
                 "operatorUserId");
            }
            else if (action == "list")
            {
                // The page echoed by the server must be the page requested.
                OneOf(Integer(content,
                 "page",
                 0,
                 200) == request.Value<long>("page"));
                bool hasMore = Boolean(content,
                 "hasMore");
                JArray? items = content["items"] as JArray;
                // A page holds at most 25 items, and hasMore is accepted only on a full page. For
                // example, 25 items with hasMore true pass, while 24 items with hasMore true fail.
                OneOf(items is not null && items.Count <= 25 && (!hasMore || items.Count == 25));
                // OfType skips non-object items, so the count check on the next line catches them.
                JArray jobs = new JArray(((JArray)content["items"]!).OfType<JObject>().Select(One));
                // Besides catching non-object items, this rejects a page that repeats a job id.
                OneOf(jobs.Count == ((JArray)content["items"]!).Count && jobs.Select(item => item.Value<string>("id")).Distinct().Count() == jobs.Count);
                output = new JObject() { ["page"] = content["page"],
                    ["hasMore"] = hasMore,
                    ["items"] = jobs };
            }
            else if (action == "download")
            {
                OneGuid(content,
                 "id");
                // The chunk must belong to the requested job and start at the requested offset.
                OneOf(Text(content,
                 "id",
                 128) == request.Value<string>("id") && Integer(content,
                 "offset",
                 0,
                 MaxBytes - 1) == request.Value<long>("offset"));
                long total = Integer(content,
                 "totalBytes",
                 37,
                 MaxBytes);
                OneHash(content,
                 "sha256");
                OneHash(content,
                 "chunkSha256");
                // The base64 text is capped at (1,048,576 + 2) / 3 * 4 = 1,398,104 characters, the
                // encoded size of one full chunk.
                byte[] chunk = Convert.FromBase64String(Text(content,
                 "data",
                 (ChunkBytes + 2) / 3 * 4));
                // Every chunk is full except the last. For example, with total 2,621,440 and
                // offset 2,097,152, the chunk must be 524,288 bytes and done must be true, since
                // 2,097,152 + 524,288 = 2,621,440.
                OneOf(chunk.Length == Math.Min(ChunkBytes,
                 total - request.Value<long>("offset")) && chunk.Length > 0 && AlmanacBackupService.Checksum(chunk) == content.Value<string>("chunkSha256") &&
                Boolean(content,
                 "done") ==
                 (request.Value<long>("offset") + chunk.Length == total));
                output = Pick(content,
                 "id",
                 "offset",
                 "totalBytes",
                 "sha256",
                 "data",
                 "chunkSha256",
                 "done");
            }
            else if (action == "restore_plan")
            {
                OneGuid(content,
                 "id");
                OneGuid(content,
                 "targetId");
                OneHash(content,
                 "planHash");
                OneHash(content,
                 "sha256");
                // The plan must be for the requested job, isolated and marked as synthetic data,
                // must not claim an application restore, and must list 1 to 256 tables.
                OneOf(Text(content,
                 "id",
                 128) == request.Value<string>("id") && Boolean(content,
                 "isolated") && Boolean(content,
                 "syntheticDataConfirmed") && !Boolean(content,
                 "applicationRestoreVerified") && content["tables"] is JArray tables && tables.Count is >= 1 and <= 256);
                JArray checkedTables = new JArray();
                foreach (JObject table in ((JArray)content["tables"]!).OfType<JObject>())
                {
                    // Table names must start with almanac_ followed by 1 to 56 lowercase letters,
                    // digits or underscores; \A and \z anchor the whole string.
                    OneOf(Regex.IsMatch(Text(table,
                     "name"),
                     @"\Aalmanac_[a-z0-9_]{1,56}\z"));
                    Integer(table,
                     "rows",
                     0,
                     10000);
                    OneHash(table,
                     "sha256");
                    checkedTables.Add(Pick(table,
                     "name",
                     "rows",
                     "sha256"));
                }
                // Rejects non-object table entries, which OfType skipped, and duplicate table
                // names.
                OneOf(checkedTables.Count == ((JArray)content["tables"]!).Count && checkedTables.Select(item => item.Value<string>("name")).Distinct().Count() == checkedTables.Count);
                output = Pick(content,
                 "id",
                 "targetId",
                 "planHash",
                 "sha256",
                 "isolated",
                 "syntheticDataConfirmed",
                 "applicationRestoreVerified");
                output["tables"] = checkedTables;
            }
            else
            {
                // The remaining actions are create, status and restore, and each returns a single
                // job record.
                output = One(content);
                // A create reply's job id must equal the requestId the client sent; status and
                // restore replies must match the requested id.
                OneOf(output.Value<string>("id") == request.Value<string>(action == "create" ? "requestId" : "id"));
            }
            if (action == "create")
            {
                // A create reply is accepted only when the backup has completed and was made by
                // the requesting user.
                OneOf(output.Value<string>("phase") == "completed" && output.Value<int>("actorId") == request.Value<int>("expectedActorUserId"));
            }
            if (action == "restore")
            {
                // A restore reply must show verified row replay and echo this request's requestId,
                // planHash, targetId and actor.
                OneOf(output.Value<string>("restorePhase") == "row_replay_verified" && output.Value<string>("restoreRequestId") == request.Value<string>("requestId") && output.Value<string>("planHash") == request.Value<string>("planHash") && output.Value<string>("targetId") == request.Value<string>("targetId") && output.Value<int>("restoreActorId") == request.Value<int>("expectedActorUserId"));
            }
            // The envelope is rebuilt from the five checked keys, so any extra keys the server
            // sends are dropped.
            var envelope = Pick(result,
             "backupVersion",
             "companyGuid",
             "actorUserId",
             "actorRole",
             "action");
            envelope["content"] = output;
            return envelope;
        }
        catch (AlmanacContractException)
        {
            // Contract failures raised above keep their original uncertain flag and are rethrown
            // unchanged.
            throw;
        }
        catch
        {
            // Any other failure, such as a missing key in Pick, bad base64 or a failed cast, is
            // reported as the same contract error.
            throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
             uncertain);
        }
    }
    /// <summary>DownloadAsync(job, path)
    ///Презема и провери го пакетот на серверот.</summary>
    internal async Task DownloadAsync(JObject job,
        string path)
    {
        // Downloading is an export, so Export-level access is needed before anything is fetched.
        Require(true);
        string id = job.Value<string>("id")!, hash = job.Value<string>("sha256")!;
        int total = job.Value<int>("bytes");
        // The job must be completed, report 37 to MaxBytes bytes and carry a well-formed hash;
        // otherwise nothing is fetched.
        if ((job.Value<string>("phase") != "completed") || (total < 37) || (total > MaxBytes) || !IsHash(hash))
        {
            throw new AlmanacValueException(false);
        }
        // The temporary file sits in the destination's directory under a random name, so the
        // target stays untouched until the final move.
        string temp = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path))!,
         ".almanac-server-" + System.Guid.NewGuid().ToString("N") + ".partial");
        try
        {
            using var sha = IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
            long offset = 0;
            // CreateNew fails if the name already exists. WriteThrough asks the OS to write
            // through its cache.
            await using (var output = new FileStream(temp,
             FileMode.CreateNew,
             FileAccess.Write,
             FileShare.None,
             64 * 1024,
             FileOptions.WriteThrough | FileOptions.Asynchronous))
            {
                // Each pass fetches the chunk at the current offset and advances by the bytes
                // received, until the job's reported size is reached.
                while (offset < total)
                {
                    JObject d = await SendAsync("download",
                     new JObject() { ["id"] = id,
                         ["offset"] = offset });
                    // Every chunk must report the same total size and package hash as the job, or
                    // the download is abandoned.
                    if ((d.Value<long>("totalBytes") != total) || (d.Value<string>("sha256") != hash))
                    {
                        throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                         false);
                    }
                    byte[] bytes = Convert.FromBase64String(d.Value<string>("data")!);
                    // Hashing as the bytes arrive gives a second check alongside the re-read of
                    // the file below.
                    sha.AppendData(bytes);
                    await output.WriteAsync(bytes);
                    offset += bytes.Length;
                }
                // Flush(true) also flushes to the disk, so the checksum below reads persisted
                // bytes.
                output.Flush(true);
            }
            // Both the hash of the received stream and a fresh hash of the written file must equal
            // the job's hash.
            if ((Convert.ToHexString(sha.GetHashAndReset()) != hash) || (await ChecksumAsync(temp) != hash))
            { throw new IOException("Запишувањето на пакетот не е потврдено."); }
            // Access is checked again before the destination is replaced, because the download may
            // have taken a long time.
            Require(true);
            File.Move(temp,
             path,
             true);
            // The moved file is hashed once more, so a failed or altered move is reported.
            if (await ChecksumAsync(path) != hash) { throw new IOException("Запишувањето на пакетот не е потврдено."); }
        }
        finally
        {
            // After a successful move the temporary file is gone; otherwise it is removed, and
            // delete errors are ignored so the original exception is kept.
            if (File.Exists(temp))
            {
                try
                {
                    File.Delete(temp);
                }
                catch
                {
                }
            }
        }
    }
    /// <summary>
    /// Copies the listed keys in the given order as deep clones; a missing key makes o[k] null, and
    /// DeepClone then throws.
    /// </summary>
    internal static JObject Pick(JObject o,
        params string[] keys) { return new(keys.Select(k => new JProperty(k,
     o[k]!.DeepClone()))); }
    /// <summary>
    /// Returns the file's SHA-256 as uppercase hex, the format Convert.ToHexString produces.
    /// </summary>
    internal static async Task<string> ChecksumAsync(string file)
    {
        await using FileStream stream = File.OpenRead(file);
        byte[] b = await SHA256.HashDataAsync(stream);
        return Convert.ToHexString(b);
    }
}
