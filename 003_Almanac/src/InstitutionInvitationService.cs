/*
 * Reads and changes invitations through the "almanac.invitations" endpoint, either for one
 * institution when a school connection is given or as the user's own inbox when it is null.
 * ReadAsync fetches a page, checks that the response names the same user and role, and keeps a
 * deep copy as the snapshot. ChangeAsync builds its request from the rows in that snapshot and
 * clears the snapshot before sending, so each change needs a fresh read first. Require rechecks
 * access before and after each request, and ValidateInput checks the shape and ranges of a request
 * payload.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

sealed class InstitutionInvitationService(User user, User_Connection school)
{
    /// <summary>
    /// Captured once at construction, so Require can detect a later change of the connection's
    /// institution or role.
    /// </summary>
    readonly string _company = school?.Company_ID;
    readonly int _role = school == null ? 0 : (int)school.Role;
    JObject _snapshot;

    /// <summary>
    /// With no snapshot, ChangeAsync throws "client-school-refresh-required" until ReadAsync
    /// succeeds again.
    /// </summary>
    internal void Invalidate() => _snapshot = null;
    void Require()
    {
        // Inbox mode has no institution role to check.
        if (school == null) return;
        DesktopAccessPolicy.Require(school.Role, "governance");
        AlmanacIdentityContract.RequireSameInstitution(school.Company_ID, _company);
        if ((int)school.Role != _role) throw new DesktopAccessException();
    }
    internal async Task<JObject> ReadAsync(int page)
    {
        // Clearing the snapshot first means a failed or rejected read leaves no stale rows for
        // ChangeAsync.
        Require(); Invalidate();
        var payload = new JObject { ["action"] = school == null ? "inbox" : "list", ["page"] = page };
        if (school != null) payload["companyGuid"] = InstitutionId.Read(_company).WireValue;
        var response = await AlmanacApiClient.SendAsync(user, "almanac.invitations", payload);
        // Checked again because the connection's role may have changed while the request was
        // awaited.
        Require();
        if (response.Value<int>("actorUserId") != user.ID || response.Value<int>("actorRole") != _role) throw new DesktopAccessException();
        _snapshot = (JObject)response.DeepClone();
        return response;
    }
    internal async Task<JObject> ChangeAsync(string action, JObject selected, string username, int role, int days)
    {
        Require();
        // Copied to a local so later invalidation cannot affect this call.
        var snapshot = _snapshot ?? throw new AlmanacEditConflictException("client-school-refresh-required");
        var d = new JObject { ["action"] = action, ["page"] = 0 };
        if (action == "create")
        {
            if (school == null || !snapshot.Value<bool>("canWrite")) throw new DesktopAccessException();
            d["username"] = username.Trim(); d["role"] = role;
        }
        else
        {
            // The row must match both the id and the revision of the selection. A null selection
            // matches nothing and yields a conflict, and more than one match makes SingleOrDefault
            // throw.
            var row = ((JArray)snapshot["items"]).OfType<JObject>().SingleOrDefault(r => r.Value<long>("id") == selected?.Value<long>("id") && r.Value<int>("revision") == selected?.Value<int>("revision")) ?? throw new AlmanacEditConflictException("client-school-edit-conflict");
            // For example, "revoke" is allowed only when the snapshot row has canRevoke true, and
            // any other action name is a value error.
            var field = action switch { "accept" => "canAccept", "resend" => "canResend", "revoke" => "canRevoke", _ => throw new AlmanacValueException() };
            // Accept is permitted only in inbox mode, while resend and revoke need a school
            // connection.
            if (!row.Value<bool>(field) || (action == "accept") != (school == null)) throw new DesktopAccessException();
            d["id"] = row["id"].DeepClone(); d["revision"] = row["revision"].DeepClone(); d["companyGuid"] = row["companyGuid"].DeepClone();
        }
        // In school mode this replaces the row's companyGuid with the connection's own
        // institution.
        if (school != null) { d["companyGuid"] = InstitutionId.Read(_company).WireValue; d["expectedActorRole"] = _role; d["expectedActorUserId"] = snapshot["actorUserId"].DeepClone(); }
        // Only create and resend send days, which ValidateInput limits to 1 through 30.
        if (action is "create" or "resend") d["days"] = days;
        // Cleared before sending, so even a failed change needs a fresh read.
        Invalidate();
        return await AlmanacApiClient.SendAsync(user, "almanac.invitations", d);
    }
    internal static void ValidateInput(JObject d)
    {
        var action = d.Value<string>("action");
        if (action is not "list" and not "inbox" and not "create" and not "resend" and not "revoke" and not "accept" ||
            d["page"]?.Type != JTokenType.Integer || (d.Value<int>("page") is < 0 or > 100000)) throw new AlmanacValueException();
        // Every action except inbox must carry a companyGuid that InstitutionId.Read accepts.
        if (action != "inbox") InstitutionId.Read(d.Value<string>("companyGuid"));
        if (action is "list" or "inbox") return;
        if (action is "create" or "resend")
        {
            if (d["days"]?.Type != JTokenType.Integer || d.Value<int>("days") is < 1 or > 30) throw new AlmanacValueException();
        }
        if (action == "create")
        {
            // The username, after trimming, must be 1 to 160 characters, and the role may only be
            // Teacher or Parent.
            if (d.Value<string>("username")?.Trim().Length is not (> 0 and <= 160) || d["role"]?.Type != JTokenType.Integer ||
                d.Value<int>("role") is not ((int)User_Role.Teacher or (int)User_Role.Parent)) throw new AlmanacValueException();
        }
        else { IdentifierNumber.Read(d["id"]); IdentifierNumber.Read(d["revision"], false, int.MaxValue); }
        if (action != "accept")
        {
            IdentifierNumber.Read(d["expectedActorUserId"], false, int.MaxValue);
            // A role outside the Owner to Manager range is treated as an access failure, not a
            // value error.
            if (d.Value<int>("expectedActorRole") is < (int)User_Role.Owner or > (int)User_Role.Manager) throw new DesktopAccessException();
        }
    }
    static void EnsureCompatible(bool ok, ref ResponseState state) { if (!ok) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", state.uncertain); }
    /// <summary>
    /// The token type is checked first, so a non-integer token raises the compatibility error
    /// rather than a parse error.
    /// </summary>
    static long ReadIdentifier(JToken v, ref ResponseState state) { EnsureCompatible(v?.Type == JTokenType.Integer, ref state); return IdentifierNumber.Read(v).Value; }

    [StructLayout(LayoutKind.Auto)]
    struct ResponseState
    {
        public bool uncertain;
    }
}
