/*
 * Checks center payer requests before they are sent, and checks the replies that come back, for
 * one set of read actions and one save action. ValidateInput checks the request's exact property
 * set and its values for each action. Validate then walks the reply: Header for the shared
 * identity and permission fields, and then Receipt, Cursor, Item or References depending on the
 * action. Each accepted value is copied into a new object through Keep. Every failed Check throws
 * AlmanacValueException, and Validate turns any exception into a single AlmanacContractException
 * carrying the caller's uncertain flag.
 */
namespace Almanac;

using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using root;

internal static class CenterPayerContract
{
    /// <summary>
    /// The read actions: Handles accepts these plus center_payer_save, the only action that goes
    /// through Receipt.
    /// </summary>
    internal static readonly string[] Reads = new[] { "center_payer_options", "center_payer_page", "center_payer_get", "center_payer_status", "center_payer_history" };

    internal static bool Handles(Newtonsoft.Json.Linq.JObject q) => Reads.Contains(q.Value<string>("action"))
        || q.Value<string>("action") == "center_payer_save";

    /// <summary>
    /// The twelve editable payer fields. Output snapshots also carry childRevision and childName,
    /// which Fields appends when output is true.
    /// </summary>
    private static readonly string[] FieldKeys = { "code", "name", "kind", "address", "city", "phone", "email", "basisReference", "basisSha256", "childId", "validFrom", "validUntil" };

    /// <summary>
    /// Every rule in this class rests on this guard. The exception it throws never leaves Validate
    /// unchanged, because Validate's catch replaces it.
    /// </summary>
    private static void Check(bool ok)
    {
        if (!ok)
        {
            throw new AlmanacValueException(false);
        }
    }

    /// <summary>
    /// Requires a JSON integer token, not a numeric string, within min..max inclusive. The default
    /// minimum of 1 makes ids positive unless a caller passes 0.
    /// </summary>
    private static long N(Newtonsoft.Json.Linq.JObject o, string k, long min = 1, long max = long.MaxValue)
    {
        Check(o[k]?.Type == Newtonsoft.Json.Linq.JTokenType.Integer);
        var v = o.Value<long>(k);
        Check(v >= min && v <= max);
        return v;
    }

    /// <summary>
    /// Requires a JSON string token no longer than max. Unless empty is true, blank or
    /// whitespace-only values are rejected.
    /// </summary>
    private static string S(Newtonsoft.Json.Linq.JObject o, string k, int max, bool empty = false)
    {
        Check(o[k]?.Type == Newtonsoft.Json.Linq.JTokenType.String);
        var v = o.Value<string>(k);
        Check(v.Length <= max && (empty || !string.IsNullOrWhiteSpace(v)));
        return v;
    }

    private static bool B(Newtonsoft.Json.Linq.JObject o, string k)
    {
        Check(o[k]?.Type == Newtonsoft.Json.Linq.JTokenType.Boolean);
        return o.Value<bool>(k);
    }

    /// <summary>
    /// With empty set, "" is allowed. Any other value must pass AlmanacValues.TryWireDate and be at
    /// most 10 characters long.
    /// </summary>
    private static string Date(Newtonsoft.Json.Linq.JObject o, string k, bool empty = false)
    {
        var v = S(o, k, 10, empty);
        Check(empty && v == "" || AlmanacValues.TryWireDate(v, out _));
        return v;
    }

    /// <summary>
    /// Accepts exactly 64 uppercase hex characters. This matches the uppercase output of
    /// Convert.ToHexString used for requestHash further down.
    /// </summary>
    private static string Digest(Newtonsoft.Json.Linq.JObject o, string k)
    {
        var v = S(o, k, 64);
        Check(Regex.IsMatch(v, "^[A-F0-9]{64}$", RegexOptions.CultureInvariant));
        return v;
    }

    /// <summary>
    /// The round-trip comparison requires the canonical lowercase hyphenated "D" form. A non-empty
    /// GUID written in braces or in uppercase is rejected.
    /// </summary>
    private static string Uuid(Newtonsoft.Json.Linq.JObject o)
    {
        var v = S(o, "requestId", 36);
        Check(Guid.TryParseExact(v, "D", out var value) && value != Guid.Empty && v == value.ToString("D"));
        return v;
    }

    /// <summary>Copies an exact allow-list; unknown response state is never output state.</summary>
    private static Newtonsoft.Json.Linq.JObject Keep(Newtonsoft.Json.Linq.JObject o, params string[] keys) =>
        new(keys.Select(k => new Newtonsoft.Json.Linq.JProperty(k, o[k]?.DeepClone())));

    /// <summary>
    /// Validates input-shaped fields, exactly the twelve FieldKeys, and returns a fresh copy of
    /// them.
    /// </summary>
    internal static Newtonsoft.Json.Linq.JObject InputFields(Newtonsoft.Json.Linq.JObject f) => Fields(f, false);

    /// <summary>
    /// Projects the saved snapshot onto FieldKeys so that childRevision and childName are dropped,
    /// then deep-compares the two. An invalid candidate or snapshot throws instead of returning
    /// false.
    /// </summary>
    internal static bool SameEditableFields(Newtonsoft.Json.Linq.JObject candidate, Newtonsoft.Json.Linq.JObject saved) =>
        Newtonsoft.Json.Linq.JToken.DeepEquals(InputFields(candidate), InputFields(Keep(saved, FieldKeys)));

    private static Newtonsoft.Json.Linq.JObject Fields(Newtonsoft.Json.Linq.JObject f, bool output)
    {
        var keys = output ? FieldKeys.Concat(new[] { "childRevision", "childName" }).ToArray() : FieldKeys;
        // Because JObject property names are unique, matching both the count and the membership
        // means the set of names equals the set of keys exactly.
        Check(f.Properties().Count() == keys.Length && f.Properties().All(p => keys.Contains(p.Name)));
        // Codes start with an uppercase letter or a digit, followed by up to 39 more of the same
        // or '_' or '-'.
        Check(Regex.IsMatch(S(f, "code", 40), "^[A-Z0-9][A-Z0-9_-]{0,39}$", RegexOptions.CultureInvariant));
        S(f, "name", 150);
        var kind = S(f, "kind", 16);
        Check(kind is "person" or "legal");
        S(f, "address", 250);
        S(f, "city", 100);
        // Phone and email may be empty strings. When they are non-empty, the patterns on the next
        // lines apply.
        var phone = S(f, "phone", 60, true);
        var email = S(f, "email", 254, true);
        Check(phone == "" || Regex.IsMatch(phone, @"^[0-9+() /.-]{3,60}$", RegexOptions.CultureInvariant));
        Check(email == "" || Regex.IsMatch(email, @"^[^\s@]+@[^\s@]+\.[^\s@]+$", RegexOptions.CultureInvariant));
        S(f, "basisReference", 250);
        Digest(f, "basisSha256");
        N(f, "childId");
        // The dates are compared as ordinal strings, so validFrom may equal validUntil but must
        // not sort after it. Neither date may be empty.
        Check(string.CompareOrdinal(Date(f, "validFrom"), Date(f, "validUntil")) <= 0);
        if (output)
        {
            N(f, "childRevision", 1, int.MaxValue);
            S(f, "childName", 500, true);
        }

        return Keep(f, keys);
    }

    /// <summary>
    /// Rejects the request before anything is sent. The set of allowed keys grows with the action,
    /// and the final check refuses any extra property.
    /// </summary>
    internal static void ValidateInput(Newtonsoft.Json.Linq.JObject q)
    {
        Check(Handles(q));
        InstitutionId.Read(S(q, "companyGuid", 36));
        N(q, "expectedActorUserId", 1, int.MaxValue);
        // Accepts only roles whose numeric value lies between Owner and Manager inclusive.
        N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Manager);
        var action = S(q, "action", 40);
        var keys = new System.Collections.Generic.HashSet<string> { "companyGuid", "action", "expectedActorUserId", "expectedActorRole" };
        if (action is "center_payer_status" or "center_payer_save")
        {
            keys.Add("requestId");
            Uuid(q);
        }

        if (action is "center_payer_get" or "center_payer_history")
        {
            keys.Add("id");
            N(q, "id");
        }

        // A beforeId of 0 is allowed here and means no upper bound when the reply's items are
        // checked.
        if (action is "center_payer_page" or "center_payer_history")
        {
            keys.Add("beforeId");
            N(q, "beforeId", 0);
        }

        if (action == "center_payer_page")
        {
            keys.Add("state");
            var state = S(q, "state", 16);
            Check(state is "all" or "draft" or "approved" or "superseded" or "withdrawn");
        }

        if (action == "center_payer_save")
        {
            keys.UnionWith(new[] { "expectedCenterPayerVersion", "id", "expectedRevision", "expectedScope", "command", "reason" });
            // The only center payer contract version accepted here is 1.
            Check(N(q, "expectedCenterPayerVersion", 1, long.MaxValue) == 1);
            Digest(q, "expectedScope");
            S(q, "reason", 1000);
            var command = S(q, "command", 16);
            Check(command is "create" or "update" or "approve" or "withdraw");
            var id = N(q, "id", 0);
            // The value is capped one below int.MaxValue so that expectedRevision + 1, which
            // Receipt compares against, stays within the int range that Item accepts.
            var revision = N(q, "expectedRevision", 0, int.MaxValue - 1);
            // A create must send id 0 and revision 0. Every other command needs both values
            // positive, for example update with id 7 and expectedRevision 3.
            Check(command == "create" ? id == 0 && revision == 0 : id > 0 && revision > 0);
            if (command == "approve")
            {
                var role = q.Value<int>("expectedActorRole");
                // Only the Owner and Direktor roles may send approve.
                Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
            }

            if (command is "create" or "update")
            {
                keys.Add("fields");
                Check(q["fields"] is Newtonsoft.Json.Linq.JObject);
                Fields((Newtonsoft.Json.Linq.JObject)q["fields"]!, false);
            }

            if (command == "create")
            {
                keys.UnionWith(new[] { "supersedesId", "expectedParentRevision" });
                var supersedes = N(q, "supersedesId", 0);
                var parent = N(q, "expectedParentRevision", 0, int.MaxValue - 1);
                // Both values are zero or both are non-zero. For example, supersedesId 5 with
                // expectedParentRevision 0 is rejected.
                Check(supersedes == 0 == (parent == 0));
            }
        }

        // Any property outside the set built above for this action fails the request.
        Check(q.Properties().All(p => keys.Contains(p.Name)));
    }

    /// <summary>
    /// Checks the reply fields shared by every action against the request, and returns only those
    /// fields.
    /// </summary>
    private static Newtonsoft.Json.Linq.JObject Header(
        Newtonsoft.Json.Linq.JObject q,
        Newtonsoft.Json.Linq.JObject r,
        string action)
    {
        Check(AlmanacContract.Supports(r, "centerPayerVersion"));
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid"));
        // The reply's actor and action must be the ones the request expected, and currency must be
        // "MKD".
        Check(N(r, "actorUserId", 1, int.MaxValue) == N(q, "expectedActorUserId", 1, long.MaxValue)
            && N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager) == N(q, "expectedActorRole", 1, long.MaxValue)
            && S(r, "action", 40) == action
            && S(r, "currency", 3) == "MKD");
        Date(r, "businessDate");
        // canPrepare must be the exact opposite of licenseReadOnly.
        Check(B(r, "canPrepare") == !B(r, "licenseReadOnly"));
        var canApprove = B(r, "canApprove");
        // The expected canApprove is canPrepare narrowed to the Owner and Direktor roles. A
        // Manager on a writable licence therefore has canPrepare true and must report canApprove
        // false.
        var canPrepare = r.Value<bool>("canPrepare");
        if (canPrepare)
        {
            canPrepare = r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor;
        }

        Check(canApprove == canPrepare);
        return Keep(r, "centerPayerVersion", "companyGuid", "actorUserId", "actorRole", "action",
            "businessDate", "currency", "canPrepare", "canApprove", "licenseReadOnly");
    }

    internal static Newtonsoft.Json.Linq.JObject Snapshot(Newtonsoft.Json.Linq.JObject p) => Item(p);

    /// <summary>
    /// Checks one payer snapshot and its approval and lineage invariants, then copies it with its
    /// fields validated in output form.
    /// </summary>
    private static Newtonsoft.Json.Linq.JObject Item(Newtonsoft.Json.Linq.JObject p)
    {
        var id = N(p, "id");
        N(p, "revision", 1, int.MaxValue);
        N(p, "createdBy", 1, int.MaxValue);
        var approvedBy = N(p, "approvedBy", 0, int.MaxValue);
        var approvedAt = S(p, "approvedAtUtc", 40, true);
        // Approval data is all or nothing: approvedBy is 0 exactly when approvedAtUtc is empty.
        Check(approvedBy == 0 == (approvedAt == ""));
        if (approvedBy > 0)
        {
            Check(DateTimeOffset.TryParse(approvedAt, CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
        }

        var supersedes = N(p, "supersedesId", 0);
        var parent = N(p, "parentRevision", 0, int.MaxValue - 1);
        // The lineage pair is both zero or both set, and an item may not supersede itself.
        Check(supersedes == 0 == (parent == 0) && supersedes != id);
        var state = S(p, "state", 16);
        Check(state is "draft" or "approved" or "superseded" or "withdrawn");
        if (state == "draft")
        {
            Check(approvedBy == 0);
        }

        if (state is "approved" or "superseded")
        {
            // Approved and superseded items have been approved, and their revision is at least 2,
            // one above the revision 1 that Receipt requires for a create.
            Check(approvedBy > 0 && p.Value<int>("revision") >= 2);
        }

        Check(p["fields"] is Newtonsoft.Json.Linq.JObject);
        var r = Keep(p, "id", "revision", "state", "createdBy", "approvedBy", "approvedAtUtc", "supersedesId", "parentRevision");
        r["fields"] = Fields((Newtonsoft.Json.Linq.JObject)p["fields"]!, true);
        return r;
    }

    /// <summary>
    /// Copies the child list into the result: at most 1000 entries, no repeated id, and each entry
    /// in state draft or final.
    /// </summary>
    private static void References(Newtonsoft.Json.Linq.JObject r, Newtonsoft.Json.Linq.JObject result)
    {
        Check(r["children"] is Newtonsoft.Json.Linq.JArray c && c.Count <= 1000);
        var children = new Newtonsoft.Json.Linq.JArray();
        var ids = new System.Collections.Generic.HashSet<long>();
        foreach (var token in (Newtonsoft.Json.Linq.JArray)r["children"]!)
        {
            Check(token is Newtonsoft.Json.Linq.JObject);
            var child = (Newtonsoft.Json.Linq.JObject)token;
            Check(ids.Add(N(child, "id")));
            N(child, "revision", 1, int.MaxValue);
            var state = S(child, "state", 16);
            Check(state is "draft" or "final");
            S(child, "name", 500, true);
            children.Add(Keep(child, "id", "revision", "state", "name"));
        }

        result["children"] = children;
    }

    /// <summary>
    /// Pages hold up to 50 items. hasMore may be true only on a full page, and nextBeforeId must be
    /// the last item's id, or 0 when the page is empty.
    /// </summary>
    private static void Cursor(Newtonsoft.Json.Linq.JObject r, Newtonsoft.Json.Linq.JObject result, Newtonsoft.Json.Linq.JArray items)
    {
        var more = B(r, "hasMore");
        Check(!more || items.Count == 50);
        Check(N(r, "nextBeforeId", 0) == (items.Count == 0 ? 0 : items.Last!.Value<long>("id")));
        result["items"] = items;
        result["hasMore"] = more;
        result["nextBeforeId"] = r["nextBeforeId"]!.DeepClone();
    }

    /// <summary>
    /// Checks a save receipt, either returned directly by save or nested in a completed status
    /// reply, and checks that it agrees with the request.
    /// </summary>
    private static Newtonsoft.Json.Linq.JObject Receipt(Newtonsoft.Json.Linq.JObject q, Newtonsoft.Json.Linq.JObject r)
    {
        var headerQuery = q;
        // A status request carries no command. Its expectedActorRole is replaced by the reply's
        // role in a clone, so that Header compares the role with itself, while the caller's query
        // stays unchanged.
        if (q.Value<string>("action") == "center_payer_status")
        {
            N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager);
            headerQuery = (Newtonsoft.Json.Linq.JObject)q.DeepClone();
            headerQuery["expectedActorRole"] = r["actorRole"]!.DeepClone();
        }

        var result = Header(headerQuery, r, "center_payer_save");
        Check(S(r, "operation", 40) == "almanac.kindergarten" && Uuid(r) == Uuid(q));
        Digest(r, "requestHash");
        N(r, "eventId");
        var command = S(r, "command", 16);
        Check(command is "create" or "update" or "approve" or "withdraw");
        Check(r["item"] is Newtonsoft.Json.Linq.JObject && r["effects"] is Newtonsoft.Json.Linq.JArray replyEffects && replyEffects.Count <= 1);
        var item = Item((Newtonsoft.Json.Linq.JObject)r["item"]!);
        var state = item.Value<string>("state");
        // The resulting state follows from the command: create and update give draft, approve
        // gives approved, and withdraw gives withdrawn.
        Check(state == (command is "create" or "update" ? "draft" : command == "approve" ? "approved" : "withdrawn"));
        if (command == "approve")
        {
            var role = r.Value<int>("actorRole");
            Check(role is (int)User_Role.Owner or (int)User_Role.Direktor && item.Value<int>("approvedBy") == r.Value<int>("actorUserId"));
        }

        if (command == "create")
        {
            Check(item.Value<int>("createdBy") == r.Value<int>("actorUserId") && item.Value<int>("revision") == 1);
        }

        // A Manager may withdraw only items that were never approved.
        if (command == "withdraw" && r.Value<int>("actorRole") == (int)User_Role.Manager)
        {
            Check(item.Value<int>("approvedBy") == 0);
        }

        var effects = new Newtonsoft.Json.Linq.JArray();
        // Exactly one effect must come back when an approve supersedes an earlier item; otherwise
        // there must be none.
        var supersededPrevious = command == "approve" && item.Value<long>("supersedesId") > 0;
        Check(((Newtonsoft.Json.Linq.JArray)r["effects"]!).Count == (supersededPrevious ? 1 : 0));
        foreach (var e in (Newtonsoft.Json.Linq.JArray)r["effects"]!)
        {
            Check(e is Newtonsoft.Json.Linq.JObject);
            var effect = (Newtonsoft.Json.Linq.JObject)e;
            Check(N(effect, "eventId") != r.Value<long>("eventId") && effect["item"] is Newtonsoft.Json.Linq.JObject);
            var previous = Item((Newtonsoft.Json.Linq.JObject)effect["item"]!);
            // The superseded item is the one the new item names. Its revision is one above the
            // parentRevision it was taken from, it keeps the same child and code, and its validity
            // ends strictly before the new item's validFrom.
            Check(previous.Value<long>("id") == item.Value<long>("supersedesId")
                && previous.Value<int>("revision") == item.Value<int>("parentRevision") + 1
                && previous.Value<string>("state") == "superseded"
                && previous["fields"]!.Value<long>("childId") == item["fields"]!.Value<long>("childId")
                && previous["fields"]!.Value<string>("code") == item["fields"]!.Value<string>("code")
                && string.CompareOrdinal(previous["fields"]!.Value<string>("validUntil"), item["fields"]!.Value<string>("validFrom")) < 0);
            effects.Add(new Newtonsoft.Json.Linq.JObject { ["eventId"] = effect["eventId"]!.DeepClone(), ["item"] = previous });
        }

        if (q.Value<string>("action") == "center_payer_save")
        {
            Check(command == q.Value<string>("command")
                && item.Value<int>("revision") == q.Value<int>("expectedRevision") + 1);
            Check(command == "create" || item.Value<long>("id") == q.Value<long>("id"));
            // The reply's requestHash must be the uppercase hex SHA-256 of the operation name, a
            // newline, and the request serialized as compact JSON.
            var basis = "almanac.kindergarten\n" + q.ToString(Newtonsoft.Json.Formatting.None);
            Check(r.Value<string>("requestHash") == Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(basis))));
            if (command == "create")
            {
                Check(item.Value<long>("supersedesId") == q.Value<long>("supersedesId")
                    && item.Value<int>("parentRevision") == q.Value<int>("expectedParentRevision"));
            }

            if (command is "create" or "update")
            {
                foreach (var p in ((Newtonsoft.Json.Linq.JObject)q["fields"]!).Properties())
                {
                    var saved = item["fields"]![p.Name];
                    // String fields are stored trimmed, so "  AB " in the request must come back
                    // as "AB". Non-string fields must match exactly.
                    Check(p.Value.Type == Newtonsoft.Json.Linq.JTokenType.String
                        ? (string)saved! == ((string)p.Value!).Trim()
                        : Newtonsoft.Json.Linq.JToken.DeepEquals(saved, p.Value));
                }
            }
        }

        foreach (var key in new[] { "operation", "requestId", "requestHash", "command", "eventId" })
        {
            result[key] = r[key]!.DeepClone();
        }

        result["item"] = item;
        result["effects"] = effects;
        return result;
    }

    /// <summary>
    /// Entry point for a reply: it checks the request first, then the reply for the request's
    /// action, and returns only the copied, checked fields.
    /// </summary>
    internal static Newtonsoft.Json.Linq.JObject Validate(
        Newtonsoft.Json.Linq.JObject q,
        Newtonsoft.Json.Linq.JObject r,
        bool uncertain)
    {
        try
        {
            ValidateInput(q);
            var action = q.Value<string>("action");
            if (action == "center_payer_save")
            {
                return Receipt(q, r);
            }

            var result = Header(q, r, action!);
            if (action == "center_payer_status")
            {
                Check(Uuid(r) == Uuid(q));
                var status = S(r, "status", 16);
                Check(status is "unknown" or "completed");
                result["requestId"] = r["requestId"]!.DeepClone();
                result["status"] = status;
                // An unknown status carries an explicit null receipt. A completed status carries a
                // receipt that is checked like a direct save reply.
                if (status == "unknown")
                {
                    Check(r["receipt"] is Newtonsoft.Json.Linq.JValue { Type: Newtonsoft.Json.Linq.JTokenType.Null });
                    result["receipt"] = Newtonsoft.Json.Linq.JValue.CreateNull();
                }
                else
                {
                    Check(r["receipt"] is Newtonsoft.Json.Linq.JObject);
                    result["receipt"] = Receipt(q, (Newtonsoft.Json.Linq.JObject)r["receipt"]!);
                }

                return result;
            }

            if (action is "center_payer_page" or "center_payer_history")
            {
                Check(r["items"] is Newtonsoft.Json.Linq.JArray i && i.Count <= 50);
                var items = new Newtonsoft.Json.Linq.JArray();
                // Starting at long.MaxValue lets the first id through. After that, each id must be
                // strictly smaller than the one before it, which also rules out duplicates.
                long previous = long.MaxValue;
                if (action == "center_payer_history")
                {
                    Check(N(r, "payerId") == N(q, "id"));
                }

                foreach (var token in (Newtonsoft.Json.Linq.JArray)r["items"]!)
                {
                    Check(token is Newtonsoft.Json.Linq.JObject);
                    var item = (Newtonsoft.Json.Linq.JObject)token;
                    var id = N(item, "id");
                    // With beforeId 0 there is no upper limit. Otherwise every id must lie below
                    // it, for example below 40 when beforeId is 40.
                    Check(id < previous && (q.Value<long>("beforeId") == 0 || id < q.Value<long>("beforeId")));
                    previous = id;
                    if (action == "center_payer_page")
                    {
                        var snapshot = Item(item);
                        var wanted = q.Value<string>("state")!;
                        Check(wanted == "all" || snapshot.Value<string>("state") == wanted);
                        items.Add(snapshot);
                    }
                    else
                    {
                        N(item, "revision", 1, int.MaxValue);
                        N(item, "actorUserId", 1, int.MaxValue);
                        N(item, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager);
                        var command = S(item, "command", 16);
                        Check(command is "create" or "update" or "approve" or "supersede" or "withdraw");
                        S(item, "reason", 1000);
                        Check(DateTimeOffset.TryParse(S(item, "createdAtUtc", 40), CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
                        Check(item["snapshot"] is Newtonsoft.Json.Linq.JObject);
                        var snapshot = Item((Newtonsoft.Json.Linq.JObject)item["snapshot"]!);
                        // Each history entry's snapshot must belong to the requested payer and
                        // carry the same revision as the entry.
                        Check(snapshot.Value<long>("id") == q.Value<long>("id")
                            && snapshot.Value<int>("revision") == item.Value<int>("revision"));
                        var audit = Keep(item, "id", "revision", "actorUserId", "actorRole", "command", "reason", "createdAtUtc");
                        audit["snapshot"] = snapshot;
                        items.Add(audit);
                    }
                }

                Cursor(r, result, items);
                if (action == "center_payer_history")
                {
                    result["payerId"] = r["payerId"]!.DeepClone();
                }

                return result;
            }

            // The get and options replies both carry the child list and a sourceScope digest.
            References(r, result);
            Digest(r, "sourceScope");
            result["sourceScope"] = r["sourceScope"]!.DeepClone();
            if (action == "center_payer_get")
            {
                Check(r["item"] is Newtonsoft.Json.Linq.JObject);
                var item = Item((Newtonsoft.Json.Linq.JObject)r["item"]!);
                Check(item.Value<long>("id") == q.Value<long>("id"));
                Newtonsoft.Json.Linq.JObject? parent = null;
                if (item.Value<long>("supersedesId") == 0)
                {
                    Check(r["parent"] is Newtonsoft.Json.Linq.JValue { Type: Newtonsoft.Json.Linq.JTokenType.Null });
                }
                else
                {
                    Check(r["parent"] is Newtonsoft.Json.Linq.JObject);
                    parent = Item((Newtonsoft.Json.Linq.JObject)r["parent"]!);
                    Check(parent.Value<long>("id") == item.Value<long>("supersedesId"));
                }

                // A draft with no parent counts as current. Otherwise the parent must still be
                // approved at the revision the draft was based on.
                var parentIsCurrent = parent == null || parent.Value<int>("revision") == item.Value<int>("parentRevision") && parent.Value<string>("state") == "approved";
                var canEdit = result.Value<bool>("canPrepare") && item.Value<string>("state") == "draft" && parentIsCurrent;
                // Approval also needs the draft's recorded child id, revision and name to match an
                // entry in the current child list exactly.
                var canApproveItem = canEdit && ((Newtonsoft.Json.Linq.JArray)result["children"]!).OfType<Newtonsoft.Json.Linq.JObject>()
                    .Any(c => c.Value<long>("id") == item["fields"]!.Value<long>("childId")
                        && c.Value<int>("revision") == item["fields"]!.Value<int>("childRevision")
                        && c.Value<string>("name") == item["fields"]!.Value<string>("childName"));
                // The permission flags are recomputed here, and the reply's own values must equal
                // them before they are copied into the result.
                Check(B(r, "canEdit") == canEdit && B(r, "canApproveItem") == (canEdit && result.Value<bool>("canApprove") && canApproveItem));
                var canWithdraw = result.Value<bool>("canPrepare")
                    && (item.Value<string>("state") == "draft"
                        || (result.Value<bool>("canApprove")
                            && item.Value<string>("state") is "approved" or "superseded"));
                Check(B(r, "canWithdraw") == canWithdraw);
                result["item"] = item;
                result["parent"] = parent;
                result["canEdit"] = r["canEdit"]!.DeepClone();
                result["canApproveItem"] = r["canApproveItem"]!.DeepClone();
                result["canWithdraw"] = r["canWithdraw"]!.DeepClone();
            }

            return result;
        }
        catch
        {
            // Any failure above is replaced by this contract exception, and the caller's uncertain
            // flag is passed on unchanged.
            throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain);
        }
    }
}
