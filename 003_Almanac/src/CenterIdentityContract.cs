/*
 * Builds and checks the JSON exchanged for the center identity actions: options, status, history,
 * link and unlink. ValidateInput checks a request's fields and ranges. Validate first re-runs
 * ValidateInput, then checks that the server's answer echoes the request's institution, actor and
 * action. It then rebuilds the answer as a fresh object that holds only the checked keys. Link and
 * unlink answers are receipts, and each receipt must carry a SHA-256 hash of the exact request
 * text and revision numbers one step past the request's expected ones.
 */
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static class CenterIdentityContract
{
    /// <summary>
    /// An action that is missing gives false; the prefix match is ordinal, so it is case-sensitive.
    /// </summary>
    internal static bool Handles(JObject request)
        => request.Value<string>("action")?.StartsWith("center_identity_", StringComparison.Ordinal) == true;
    /// <summary>
    /// Maps a person kind to the module name passed to EntityId.Read; any other kind, null
    /// included, falls to the discard arm and throws.
    /// </summary>
    internal static string Module(string kind) => kind switch { "staff" => "ec_staff",
        "child" => "ec_children", "guardian" => "ec_guardians",
        _ => throw new AlmanacIdentityException(false) };
    /// <summary>
    /// Gives the user role that a target account must have to be linked to a person of this kind.
    /// </summary>
    internal static int Role(string kind) => kind switch { "staff" => (int)User_Role.Teacher,
        "child" => (int)User_Role.Student, "guardian" => (int)User_Role.Parent,
        _ => throw new AlmanacIdentityException(false) };
    /// <summary>
    /// The token must be a real JSON integer, so a string such as "5" or a float is rejected;
    /// bounds are inclusive, so page 100001 fails against a maximum of 100000.
    /// </summary>
    private static long Number(JObject o, string key, long min = 0,
            long max = long.MaxValue)
    { if (o[key]?.Type != JTokenType.Integer ||
            !long.TryParse(o[key]!.ToString(), out long v) || v < min || v > max)
            throw new AlmanacValueException(false); return v; }

    /// <summary>
    /// The token must be a JSON string no longer than max; an empty string passes only when empty
    /// is true, and a JSON null fails the type check.
    /// </summary>
    private static string Text(JObject o, string key, int max = 12000,
            bool empty = false)
    { if (o[key]?.Type != JTokenType.String) throw new AlmanacValueException(false);
        string? v = o.Value<string>(key);
        return v != null && v.Length <= max && (empty || v.Length > 0)
            ? v : throw new AlmanacValueException(false); }

    /// <summary>
    /// Checks only that the token is a boolean; callers read the value themselves.
    /// </summary>
    private static void Flag(JObject o, string key)
    { if (o[key]?.Type != JTokenType.Boolean) throw new AlmanacValueException(false); }

    private static void Check(bool condition)
    { if (!condition) throw new AlmanacValueException(false); }

    /// <summary>
    /// Copies only the listed keys, deep-cloned, so the returned object shares no tokens with its
    /// source and every other key is dropped.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys)
        => new(keys.Select(k => new JProperty(k, o[k]?.DeepClone())));

    /// <summary>
    /// At most 36 characters that must parse as a GUID; the all-zero GUID is rejected.
    /// </summary>
    private static void RequestId(JObject o)
        => Check(Guid.TryParse(Text(o, "requestId", 36), out Guid requestId)
            && requestId != Guid.Empty);

    /// <summary>
    /// Checks the fields that every action needs, then branches on the action; each branch returns
    /// early, so the later checks apply only to link and unlink.
    /// </summary>
    internal static void ValidateInput(JObject d)
    {
        InstitutionId.Read(d.Value<string>("companyGuid"));
        Number(d, "expectedActorUserId", 1, int.MaxValue);
        // The actor role must lie between Owner and Manager by its numeric enum value.
        Number(d, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Manager);
        string action = Text(d, "action", 40);
        if (action == "center_identity_options")
        { Text(d, "search", 100, true); Number(d, "page", 0, 100000); return; }
        if (action == "center_identity_status") { RequestId(d); return; }
        // Every action past this point needs a kind and a record; a kind outside the three known
        // ones throws inside Module.
        string kind = Text(d, "kind", 10);
        IdentityScope scope = IdentityScope.For(d.Value<string>("companyGuid")!,
            "education_center");
        EntityId.Read(scope, Module(kind), Number(d, "recordId", 1, long.MaxValue));
        // History accepts any non-negative beforeId; Validate treats 0 as "no cursor".
        if (action == "center_identity_history")
        { Number(d, "beforeId"); return; }
        // Any other action name is rejected here, before the link fields are read.
        Check(action is "center_identity_link" or "center_identity_unlink");
        EntityId.Read(scope, "xnet_users", Number(d, "userId", 1, int.MaxValue));
        Number(d, "expectedRevision", 0, int.MaxValue);
        Number(d, "expectedRecordRevision", 0, int.MaxValue);
        Check(Number(d, "expectedCenterIdentityVersion") == 1);
        RequestId(d);
        // The reason may be up to 1000 characters, but it must not be only whitespace.
        Check(!string.IsNullOrWhiteSpace(Text(d, "reason", 1000)));
    }

    /// <summary>
    /// Checks a link or unlink receipt inside the given institution scope and returns a copy that
    /// holds only its known keys.
    /// </summary>
    private static JObject Receipt(JObject receipt, IdentityScope scope)
    {
        RequestId(receipt);
        string action = Text(receipt, "action", 40);
        Check(action is "center_identity_link" or "center_identity_unlink");
        Check(Text(receipt, "operation", 80) == "almanac.kindergarten");
        string hash = Text(receipt, "requestHash", 64);
        // Exactly 64 hex digits, the length of a SHA-256 digest in hex.
        Check(hash.Length == 64 && hash.All(Uri.IsHexDigit));
        string kind = Text(receipt, "kind", 10);
        EntityId.Read(scope, Module(kind), Number(receipt, "recordId", 1,
            long.MaxValue));
        EntityId.Read(scope, "xnet_users",
            Number(receipt, "userId", 1, int.MaxValue));
        Number(receipt, "revision", 1, int.MaxValue);
        // A link must report a record revision of at least 1; an unlink may report 0.
        Number(receipt, "recordRevision", action == "center_identity_link" ? 1 : 0,
            int.MaxValue);
        Number(receipt, "eventId", 1);
        Flag(receipt, "active");
        // The active flag must be true after a link and false after an unlink.
        Check(receipt.Value<bool>("active") == (action == "center_identity_link"));
        return Keep(receipt, "requestId", "requestHash", "operation", "action",
            "kind", "recordId", "userId", "revision", "recordRevision", "active",
            "eventId");
    }

    /// <summary>
    /// The uncertain flag is passed on unchanged to the exception thrown when any check fails.
    /// </summary>
    internal static JObject Validate(JObject request, JObject result, bool uncertain)
    {
        try
        {
            // Re-validating the request first means that the later request.Value reads work on
            // fields already checked for type and range.
            ValidateInput(request);
            Check(AlmanacContract.Supports(result, "centerIdentityVersion"));
            AlmanacIdentityContract.RequireSameInstitution(Text(result, "companyGuid", 36),
                request.Value<string>("companyGuid")!);
            // The server must report the same actor id and role that the request expected.
            Check(Number(result, "actorUserId", 1, int.MaxValue) ==
                    request.Value<long>("expectedActorUserId")
                && Number(result, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager) ==
                    request.Value<int>("expectedActorRole"));
            Flag(result, "canWrite");
            string action = Text(result, "action", 40);
            Check(action == request.Value<string>("action"));
            // Every answer starts from this common header; the branches below add their own
            // checked fields.
            JObject slice = Keep(result, "centerIdentityVersion", "companyGuid",
                "actorUserId", "actorRole", "canWrite", "action");
            IdentityScope scope = IdentityScope.For(result.Value<string>("companyGuid")!,
                "education_center");
            if (action == "center_identity_options")
            {
                Check(Text(result, "search", 100, true) ==
                        request.Value<string>("search")
                    && Number(result, "page", 0, 100000) ==
                        request.Value<long>("page"));
                foreach (string key in new[] { "peopleTruncated", "usersTruncated",
                        "hasMore" })
                    Flag(result, key);
                // Caps the list sizes: at most 300 people, 1000 users and 25 links.
                Check(result["people"] is JArray people && people.Count <= 300
                    && result["users"] is JArray users && users.Count <= 1000
                    && result["links"] is JArray links && links.Count <= 25);
                JArray outPeople = new();
                HashSet<string> keys = new();
                // OfType skips entries that are not objects, so the count comparison after the
                // loop is what rejects an array holding such entries.
                foreach (JObject item in result["people"]!.OfType<JObject>())
                {
                    string kind = Text(item, "kind", 10);
                    long id = Number(item, "id", 1, long.MaxValue);
                    EntityId.Read(scope, Module(kind), id);
                    Number(item, "revision", 1, int.MaxValue);
                    Text(item, "name");
                    // A person is identified by kind and id together; a repeated pair fails.
                    Check(keys.Add(kind + ":" + id));
                    outPeople.Add(Keep(item, "id", "kind", "revision", "name"));
                }
                Check(outPeople.Count == ((JArray)result["people"]!).Count);
                JArray outUsers = new();
                HashSet<long> userKeys = new();
                foreach (JObject item in result["users"]!.OfType<JObject>())
                {
                    long id = Number(item, "id", 1, int.MaxValue);
                    EntityId.Read(scope, "xnet_users", id);
                    Check(userKeys.Add(id));
                    // The role is first bounded between Owner and Parent, then narrowed to the
                    // Teacher-to-Parent span, so owner and manager accounts are not offered.
                    long role = Number(item, "role", (int)User_Role.Owner, (int)User_Role.Parent);
                    Check(role is >= (int)User_Role.Teacher and <= (int)User_Role.Parent); Text(item, "name", 300);
                    outUsers.Add(Keep(item, "id", "role", "name"));
                }
                Check(outUsers.Count == ((JArray)result["users"]!).Count);
                JArray outLinks = new();
                HashSet<string> linkKeys = new();
                foreach (JObject item in result["links"]!.OfType<JObject>())
                {
                    string kind = Text(item, "kind", 10);
                    long record = Number(item, "recordId", 1, long.MaxValue);
                    EntityId.Read(scope, Module(kind), record);
                    // At most one link row may be listed for each kind and record.
                    Check(linkKeys.Add(kind + ":" + record));
                    EntityId.Read(scope, "xnet_users",
                        Number(item, "userId", 1, int.MaxValue));
                    Number(item, "revision", 1, int.MaxValue);
                    Number(item, "recordRevision", max: int.MaxValue);
                    Number(item, "approvedRecordRevision", max: int.MaxValue);
                    Text(item, "recordName"); Text(item, "userName", 300);
                    foreach (string key in new[] { "active", "effective", "recordActive" })
                        Flag(item, key);
                    // A link may be marked effective only if it is active, its record is active,
                    // and its record revision is positive and equal to the approved revision.
                    Check(!item.Value<bool>("effective") || (item.Value<bool>("active")
                        && item.Value<bool>("recordActive")
                        && item.Value<long>("recordRevision") > 0
                        && item.Value<long>("recordRevision") ==
                            item.Value<long>("approvedRecordRevision")));
                    outLinks.Add(Keep(item, "kind", "recordId", "userId", "active",
                        "revision", "recordRevision", "approvedRecordRevision",
                        "recordName", "userName", "recordActive", "effective"));
                }
                // hasMore may be true only when the page is full, that is, exactly 25 links.
                Check(outLinks.Count == ((JArray)result["links"]!).Count
                    && (!result.Value<bool>("hasMore") || outLinks.Count == 25));
                foreach (string key in new[] { "search", "page", "hasMore",
                        "peopleTruncated", "usersTruncated" })
                    slice[key] = result[key]!.DeepClone();
                slice["people"] = outPeople; slice["users"] = outUsers;
                slice["links"] = outLinks; return slice;
            }
            if (action == "center_identity_status")
            {
                RequestId(result);
                Check(result.Value<string>("requestId") ==
                    request.Value<string>("requestId"));
                string status = Text(result, "status", 20);
                Check(status is "completed" or "unknown");
                slice["status"] = status;
                slice["requestId"] = result["requestId"]!.DeepClone();
                if (status == "unknown")
                {
                    // An unknown status needs the receipt key to be present with a JSON null; a
                    // missing key fails this check.
                    Check(result["receipt"]?.Type == JTokenType.Null);
                    slice["receipt"] = null;
                }
                else
                {
                    Check(result["receipt"] is JObject);
                    // A completed status must carry a valid receipt for the same request id.
                    JObject checkedReceipt = Receipt((JObject)result["receipt"]!, scope);
                    Check(checkedReceipt.Value<string>("requestId") ==
                        request.Value<string>("requestId"));
                    slice["receipt"] = checkedReceipt;
                }
                return slice;
            }
            if (action == "center_identity_history")
            {
                Check(Text(result, "kind", 10) == request.Value<string>("kind")
                    && Number(result, "recordId", 1, long.MaxValue) ==
                        request.Value<long>("recordId"));
                Flag(result, "hasMore");
                Check(result["items"] is JArray items && items.Count <= 50);
                // The cursor starts at long.MaxValue so that the first item passes the
                // strictly-decreasing check.
                JArray output = new(); long cursor = long.MaxValue;
                foreach (JObject item in result["items"]!.OfType<JObject>())
                {
                    long id = Number(item, "id", 1, long.MaxValue);
                    // Ids must strictly decrease and stay below a non-zero beforeId; with beforeId
                    // 100, the items 90, 80, 70 pass, while 90 followed by 95 fails.
                    Check(id < cursor && (request.Value<long>("beforeId") == 0
                        || id < request.Value<long>("beforeId")));
                    cursor = id;
                    Number(item, "userId", 1, int.MaxValue); Number(item, "actorId", 1,
                        int.MaxValue); Number(item, "revision", 1, int.MaxValue);
                    string eventAction = Text(item, "action", 40);
                    Check(eventAction is "center_identity_link" or "center_identity_unlink");
                    Text(item, "reason", 1000);
                    Check(AlmanacValues.TryInstant(Text(item, "at", 60), out _));
                    output.Add(Keep(item, "id", "userId", "action", "revision", "actorId",
                        "reason", "at"));
                }
                // With hasMore, the page must hold 50 items and nextBeforeId must equal the last
                // id; otherwise nextBeforeId must be 0.
                Check(output.Count == ((JArray)result["items"]!).Count
                    && (result.Value<bool>("hasMore")
                        ? output.Count == 50 && Number(result, "nextBeforeId") == cursor
                        : Number(result, "nextBeforeId") == 0));
                foreach (string key in new[] { "kind", "recordId", "hasMore",
                        "nextBeforeId" })
                    slice[key] = result[key]!.DeepClone();
                slice["items"] = output; return slice;
            }
            JObject receipt = Receipt(result, scope);
            // Hashes the request as compact JSON after a fixed prefix line, so any difference in
            // the request's keys, values or property order changes the hash.
            string hash = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(
                "almanac.kindergarten\n" + request.ToString(Formatting.None))));
            // Convert.ToHexString produces uppercase hex, and the comparison is exact, so a
            // lowercase hash in the receipt fails.
            Check(receipt.Value<string>("requestHash") == hash);
            foreach (string key in new[] { "requestId", "action", "kind" })
                Check(receipt.Value<string>(key) == request.Value<string>(key));
            foreach (string key in new[] { "recordId", "userId" })
                Check(receipt.Value<long>(key) == request.Value<long>(key));
            // The receipt's revision must be one past the expected one, so an expected revision of
            // 3 requires 4; the record revision must equal the expected one.
            Check(receipt.Value<long>("revision") ==
                request.Value<long>("expectedRevision") + 1
                && receipt.Value<long>("recordRevision") ==
                    request.Value<long>("expectedRecordRevision"));
            // Copies the checked receipt fields onto the header slice.
            foreach (JProperty key in receipt.Properties()) slice[key.Name] = key.Value.DeepClone();
            return slice;
        }
        catch (AlmanacContractException) { throw; }
        catch
        {
            // Every exception other than AlmanacContractException is replaced by this single
            // compatibility error, which carries the uncertain flag.
            throw new AlmanacContractException(
                "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                uncertain);
        }
    }
}
