/*
 * Checks server JSON about kindergarten links between user accounts and staff or guardian records,
 * builds one link request from it, and collects approved school members page by page. Any shape or
 * uniqueness mismatch becomes an AlmanacContractException with one fixed message, and
 * RequireUnique backs every uniqueness check. KindergartenRequest repeats the uniqueness checks,
 * then enforces role, kind and conflict rules before returning a request that carries the existing
 * revision or 0. ApprovedSchoolUsersAsync reads member pages until the server reports no more,
 * then filters the collected rows.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static class ProfileLinkSelection
{
    private const string CompatibleErrorMessage = "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";

    internal static void ValidateKindergartenOptions(JObject data)
    {
        // Turns any failed check into the contract exception, always with the uncertain flag
        // false.
        void Check(bool condition)
        {
            if (!condition)
                throw new AlmanacContractException(CompatibleErrorMessage, false);
        }

        var users = (JArray)data["users"]!;
        var entities = (JArray)data["entities"]!;
        var links = (JArray)data["links"]!;
        // Every element must be an object, so the OfType calls below never drop anything.
        Check(users.All(static r => r is JObject) && entities.All(static r => r is JObject) && links.All(static r => r is JObject));
        RequireUnique(users.OfType<JObject>(), "id");
        // Entities are keyed by kind plus id, so the same id may appear once as staff and once as
        // guardian.
        RequireUnique(entities.OfType<JObject>(), "kind", "id");
        RequireUnique(links.OfType<JObject>(), "userId", "kind", "recordId");
        foreach (var r in users.OfType<JObject>())
        {
            IdentifierNumber.Read(r["id"], false, int.MaxValue);
            // Only teacher or parent roles pass, and name and username must be JSON strings, not
            // just present.
            Check(r["role"]?.Type == JTokenType.Integer
                && r.Value<int>("role") is (int)User_Role.Teacher or (int)User_Role.Parent
                && r["name"]?.Type == JTokenType.String && r["username"]?.Type == JTokenType.String);
        }
        foreach (var r in entities.OfType<JObject>())
        {
            IdentifierNumber.Read(r["id"], false, long.MaxValue);
            var kind = r.Value<string>("kind");
            Check(kind is "staff" or "guardian" && r["name"]?.Type == JTokenType.String);
        }
        foreach (var r in links.OfType<JObject>())
        {
            IdentifierNumber.Read(r["userId"], false, int.MaxValue);
            IdentifierNumber.Read(r["recordId"], false, long.MaxValue);
            var kind = r.Value<string>("kind");
            // The revision must be a positive integer; 0 is left for requests that create a link.
            Check(kind is "staff" or "guardian" && r["active"]?.Type == JTokenType.Boolean
                && r["revision"]?.Type == JTokenType.Integer && r.Value<int>("revision") > 0);
        }
        // This check is stricter than the one at the top, because a record of a kind may belong to
        // only one user. Links from users 1 and 2 to guardian 7 pass the three-part key but fail
        // here.
        RequireUnique(links.OfType<JObject>(), "kind", "recordId");
    }

    internal static void RequireUnique(IEnumerable<JObject> rows, params string[] keys)
    {
        var seen = new HashSet<string>(StringComparer.Ordinal);
        foreach (var row in rows)
        {
            // Builds the composite key from each field's string form joined by "/", with "" for a
            // missing field. Keys "kind","id" on a staff row with id 5 give "staff/5".
            var key = string.Join("/", keys.Select(k => row[k]?.ToString() ?? ""));
            // Add returns false on a repeat, so the first duplicate throws and ordinal comparison
            // makes case significant.
            if (!seen.Add(key))
                throw new AlmanacContractException(CompatibleErrorMessage, false);
        }
    }

    internal static async Task<JObject[]> ApprovedSchoolUsersAsync(root.User user, root.User_Connection school)
    {
        // One service per call, invalidated in the finally block whether pages succeed or throw.
        var service = new InstitutionAccessService(user, school);
        var rows = new List<JObject>();
        try
        {
            // Pages 0 through 100000 are tried. If hasMore is still true after the last one, the
            // loop ends in the contract error.
            for (var page = 0; page <= 100000; page++)
            {
                var response = await service.ReadAsync("members", "active", page);
                rows.AddRange(((JArray)response["items"]!).OfType<JObject>());
                // Item ids are rechecked across all pages read so far, so a repeat across pages is
                // caught.
                RequireUnique(rows, "id");
                if (!response.Value<bool>("hasMore"))
                {
                    // The check that userId is unique runs only once the final page is in.
                    RequireUnique(rows, "userId");
                    // Keeps rows whose account is available, with both user and company approval
                    // and a teacher, student or parent role.
                    return [.. rows.Where(static r =>
                        r.Value<bool>("accountAvailable") && r.Value<bool>("userApproved")
                        && r.Value<bool>("companyApproved") && r.Value<int>("role") is (int)User_Role.Teacher or (int)User_Role.Student or (int)User_Role.Parent)];
                }
            }
            throw new AlmanacContractException(CompatibleErrorMessage, false);
        }
        finally
        {
            service.Invalidate();
        }
    }

    /// <summary>
    /// Maps exact lowercase kind names to fixed role numbers. Any other text throws a value
    /// exception.
    /// </summary>
    internal static int SchoolRole(string kind) => kind switch
    {
        "teacher" => 23,
        "student" => 24,
        "parent" => 25,
        _ => throw new AlmanacValueException(false),
    };

    internal static JObject KindergartenRequest(JObject data, string userId, string recordId, string kind)
    {
        // Unlike the validation pass, non-object elements are silently skipped here.
        var users = ((JArray)data["users"]!).OfType<JObject>().ToArray();
        var entities = ((JArray)data["entities"]!).OfType<JObject>().ToArray();
        var links = ((JArray)data["links"]!).OfType<JObject>().ToArray();
        RequireUnique(users, "id");
        RequireUnique(entities, "kind", "id");
        RequireUnique(links, "userId", "kind", "recordId");
        // Ids are matched by string form. The uniqueness check above leaves at most one match, so
        // SingleOrDefault cannot see two.
        var user = users.SingleOrDefault(r => r["id"]!.ToString() == userId)
            ?? throw new AlmanacValueException(false);
        // Teachers may only link staff records and parents only guardian records. Other roles are
        // rejected.
        var allowedKind = user.Value<int>("role") switch
        {
            (int)User_Role.Teacher => "staff",
            (int)User_Role.Parent => "guardian",
            _ => throw new AlmanacValueException(false),
        };
        if (kind != allowedKind || !entities.Any(r => r["id"]!.ToString() == recordId && r.Value<string>("kind") == kind))
            throw new AlmanacValueException(false);
        // The exact user, kind and record triple is unique by the earlier check, so this finds at
        // most one link.
        var existing = links.SingleOrDefault(r =>
            r["userId"]!.ToString() == userId
            && r["recordId"]!.ToString() == recordId && r.Value<string>("kind") == kind);
        // Conflicts arise when the record is already linked under this kind to another user,
        // active or not, or when this exact link is already active. They also arise when the user
        // has an active link of another kind, or any active link if the kind is staff. A parent
        // with an active guardian link to record 3 may still request guardian record 4, but a
        // teacher with active staff record 3 may not request staff record 4.
        if (links.Any(r => r.Value<string>("kind") == kind && r["recordId"]!.ToString() == recordId
            && r["userId"]!.ToString() != userId)
            || existing is not null && existing.Value<bool>("active")
            || links.Any(r => r["userId"]!.ToString() == userId && r.Value<bool>("active")
                && (kind == "staff" || r.Value<string>("kind") != kind)))
            throw new AlmanacEditConflictException("identity-already-linked");
        // recordId equals an existing entity id's text here and is parsed to a long. The revision
        // is 0 for a new link or is taken from the inactive existing one.
        return new JObject
        {
            ["userId"] = user.Value<int>("id"),
            ["recordId"] = long.Parse(recordId),
            ["kind"] = kind,
            ["revision"] = existing is null ? 0 : existing.Value<int>("revision"),
        };
    }
}
