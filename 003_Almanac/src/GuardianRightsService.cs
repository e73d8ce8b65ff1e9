/*
 * Reads and changes guardian rights and child pickup records through the "almanac.guardian-rights"
 * API call, checking the user's permissions, institution and role before each request and again
 * after reads and history requests. ReadAsync keeps a deep copy of its response as a snapshot.
 * ChangeAsync needs that snapshot, finds the selected row in it and builds the request from
 * snapshot values rather than from the caller's row. Invalidate clears the snapshot before each
 * read and before each change is sent, so every change needs a fresh read first. FormValues turns
 * yes/no form strings into booleans, and ValidateRights and RightsFields check and copy the rights
 * fields of a response row.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

internal sealed class GuardianRightsService
{
    private readonly root.User _user;
    private readonly root.User_Connection _school;
    /// <summary>
    /// Company and role are captured at construction so that Require throws if the connection
    /// object later reports a different institution or role.
    /// </summary>
    private readonly string _company;
    private readonly int _role;
    /// <summary>
    /// Null until a read succeeds, and cleared by Invalidate, which makes ChangeAsync fail with a
    /// refresh-required conflict.
    /// </summary>
    private JObject? _snapshot;
    public GuardianRightsService(root.User user, root.User_Connection school)
    { _user = user; _school = school; _company = _school.Company_ID; _role = (int)_school.Role; }
    internal void Invalidate() => _snapshot = null;
    /// <summary>
    /// Pickup mode checks pickup read permission, pickup write permission when writing, and
    /// kg_daily_write. Otherwise it checks guardianship sensitive-data access and governance.
    /// </summary>
    private void Require(bool pickup, bool write = false)
    {
        if (pickup)
        {
            DesktopAccessPolicy.Require(_school.Role, "guardianship_pickup_read");
            if (write) DesktopAccessPolicy.Require(_school.Role, "guardianship_pickup_write");
        }
        else SensitiveDataAccess.Require(_school.Role, "guardianship", write ? SensitiveDataAccess.Operation.Write : SensitiveDataAccess.Operation.Read);
        DesktopAccessPolicy.Require(_school.Role, pickup ? "kg_daily_write" : "governance");
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
        if ((int)_school.Role != _role) throw new DesktopAccessException();
    }
    /// <summary>
    /// A child above zero selects pickup mode for that child, for example child 42 sends
    /// "pickup_options" with childId 42. Zero reads the rights list. The snapshot is stored only
    /// after the response names this user and role as the actor.
    /// </summary>
    internal async Task<JObject> ReadAsync(int page, long child = 0)
    {
        // Clearing first means a failed or rejected read leaves no stale snapshot behind.
        Require(child > 0); Invalidate();
        var data = new JObject { ["companyGuid"] = InstitutionId.Read(_company).WireValue,
            ["action"]=child>0?"pickup_options":"read", ["page"]=page };
        if (child>0) data["childId"]=child;
        var r = await AlmanacApiClient.SendAsync(_user, "almanac.guardian-rights", data);
        Require(child>0);
        if (r.Value<int>("actorUserId") != _user.ID || r.Value<int>("actorRole") != _role) throw new DesktopAccessException();
        _snapshot = (JObject)r.DeepClone(); return r;
    }
    /// <summary>
    /// Takes guardianId and childId from the given row and leaves the snapshot untouched.
    /// </summary>
    internal async Task<JObject> HistoryAsync(JObject row, int page)
    {
        Require(false);
        var data = new { companyGuid = InstitutionId.Read(_company).WireValue, action = "history",
            guardianId = row.Value<long>("guardianId"), childId = row.Value<long>("childId"), page };
        var r = await AlmanacApiClient.SendAsync(_user, "almanac.guardian-rights", data);
        Require(false);
        if (r.Value<int>("actorRole") != _role || r.Value<int>("actorUserId") != _user.ID) throw new DesktopAccessException();
        return r;
    }
    internal async Task<JObject> ChangeAsync(string action, JObject selected, JObject values)
    {
        bool pickup = action == "pickup_record";
        Require(pickup, true);
        // The selected row must match exactly one snapshot item on guardianId, childId and
        // revision. A server-side edit that changes the revision therefore appears as a conflict.
        var snap = _snapshot ?? throw new AlmanacEditConflictException("client-school-refresh-required");
        var row = ((JArray)snap["items"]!).OfType<JObject>().SingleOrDefault(
            r => r.Value<long>("guardianId")==selected.Value<long>("guardianId") && r.Value<long>("childId")==selected.Value<long>("childId") && r.Value<int>("revision")==selected.Value<int>("revision"))
            ?? throw new AlmanacEditConflictException("client-school-edit-conflict");
        // The snapshot must allow writing and be in the matching mode: pickup_options for
        // pickup_record, and the plain read for other actions. A pickup also needs an allowed row
        // and no pickup already recorded.
        if (!snap.Value<bool>("canWrite") || pickup != (snap.Value<string>("action")=="pickup_options") ||
            (pickup && (!row.Value<bool>("allowed") || snap.Value<bool>("pickupRecorded")))) throw new DesktopAccessException();
        // Identifiers, revision, institution type and the expected actor are copied from the
        // snapshot, so the caller's object only selects the row.
        var data = new JObject { ["companyGuid"]=InstitutionId.Read(_company).WireValue,
            ["institutionType"]=snap["institutionType"]!.DeepClone(), ["action"]=action, ["page"]=0,
            ["guardianId"]=row["guardianId"]!.DeepClone(), ["childId"]=row["childId"]!.DeepClone(), ["revision"]=row["revision"]!.DeepClone(),
            ["expectedActorUserId"]=snap["actorUserId"]!.DeepClone(), ["expectedActorRole"]=_role };
        // Missing identityConfirmed becomes false and a missing basis becomes empty. ValidateInput
        // then rejects both.
        if (pickup) { data["date"]=snap["date"]!.DeepClone(); data["identityConfirmed"]=values["identityConfirmed"]?.DeepClone()??false; }
        else { data["basis"]=values["basis"]?.ToString()??"";
            // Only "set" sends the rights fields. "revoke" sends just the basis.
            if (action=="set") foreach (string f in new[]{"legalCustody","canView","canCommunicate","canPickup","validFrom","validTo"}) data[f]=values[f]?.DeepClone();
        }
        // Invalidating before the send means even a successful change needs a new ReadAsync before
        // the next one.
        ValidateInput(data); Invalidate();
        return await AlmanacApiClient.SendAsync(_user, "almanac.guardian-rights", data);
    }
    /// <summary>
    /// Each of the four flags must be exactly "yes" or "no", and case matters. "yes" becomes true.
    /// Other fields are copied unchanged.
    /// </summary>
    internal static JObject FormValues(JObject values)
    {
        var data = (JObject)values.DeepClone();
        foreach (string f in new[]{"legalCustody","canView","canCommunicate","canPickup"})
        {
            if (values[f] is not JValue { Type: JTokenType.String } || !string.Equals(values.Value<string>(f),"yes",StringComparison.Ordinal) && !string.Equals(values.Value<string>(f),"no",StringComparison.Ordinal)) throw new AlmanacValueException();
            data[f]=string.Equals(values.Value<string>(f),"yes",StringComparison.Ordinal);
        }
        return data;
    }
    internal static void ValidateInput(JObject d)
    {
        InstitutionId.Read(d.Value<string>("companyGuid"));
        // Checks build up by action: "read" needs only the company, action and a page from 0 to
        // 100000. "pickup_options" adds childId, "history" adds guardianId, and the rest add the
        // fields below.
        string a=d.Value<string>("action")??""; if (a is not("read" or "history" or "set" or "revoke" or "pickup_options" or "pickup_record") || d["page"] is not {Type:JTokenType.Integer} || d.Value<int>("page") is < 0 or > 100000) throw new AlmanacValueException();
        if (a=="read") return;
        IdentifierNumber.Read(d["childId"],false); if (a=="pickup_options") return;
        IdentifierNumber.Read(d["guardianId"],false); if (a=="history") return;
        // The revision must be from 0 up to int.MaxValue minus one. The role must fall in the
        // Owner to Manager range or be Teacher.
        string? t=d.Value<string>("institutionType"); if (t is not("school" or "kindergarten" or "education_center") || d["revision"] is not {Type:JTokenType.Integer} || d.Value<long>("revision") is < 0 or >=int.MaxValue || d.Value<int>("expectedActorRole") is not (>= (int)root.User_Role.Owner and <= (int)root.User_Role.Manager or (int)root.User_Role.Teacher)) throw new AlmanacValueException();
        IdentifierNumber.Read(d["expectedActorUserId"],false,int.MaxValue);
        if (a=="pickup_record")
        {
            if (d["identityConfirmed"] is not {Type:JTokenType.Boolean} || !d.Value<bool>("identityConfirmed") || !AlmanacValues.TryCalendarDate(d.Value<string>("date"),out _)) throw new AlmanacValueException();
            return;
        }
        // Teachers may record pickups but not set or revoke rights. The trimmed basis must be 1 to
        // 2000 characters.
        if (d.Value<int>("expectedActorRole") == (int)root.User_Role.Teacher || d.Value<string>("basis")?.Trim().Length is not (>= 1 and <= 2000)) throw new AlmanacValueException();
        if (a=="set")
        {
            foreach (string f in new[]{"legalCustody","canView","canCommunicate","canPickup"}) if (d[f] is not {Type:JTokenType.Boolean}) throw new AlmanacValueException();
            // validTo may equal validFrom but not come before it.
            if (!AlmanacValues.TryCalendarDate(d.Value<string>("validFrom"),out var from) || !AlmanacValues.TryCalendarDate(d.Value<string>("validTo"),out var to) || to<from) throw new AlmanacValueException();
        }
    }
    /// <summary>
    /// The uncertain flag is passed through unchanged to the contract exception.
    /// </summary>
    private static void EnsureCompatible(bool condition, bool uncertain) { if (!condition) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
    private static long ReadIdentifier(JToken? value, bool uncertain)
    { EnsureCompatible(value is { Type: JTokenType.Integer }, uncertain); return IdentifierNumber.Read(value, false, long.MaxValue)!.Value; }
    /// <summary>
    /// When missing is true, revision 0 is allowed and means no rights record, so every flag must
    /// be false and both dates empty. Any positive revision needs a valid date range.
    /// </summary>
    private static void ValidateRights(JObject p, bool missing, bool uncertain)
    {
        EnsureCompatible(p["revision"] is { Type: JTokenType.Integer } && p.Value<int>("revision") >= (missing ? 0 : 1), uncertain);
        foreach (string f in new[]{"legalCustody","canView","canCommunicate","canPickup","active"}) EnsureCompatible(p[f] is { Type: JTokenType.Boolean }, uncertain);
        EnsureCompatible(p["basis"] is { Type: JTokenType.String }, uncertain);
        if (p.Value<int>("revision")>0) EnsureCompatible(AlmanacValues.TryCalendarDate(p.Value<string>("validFrom"),out var from) && AlmanacValues.TryCalendarDate(p.Value<string>("validTo"),out var to) && to>=from, uncertain);
        else EnsureCompatible(!new[] { "legalCustody","canView","canCommunicate","canPickup","active" }.Any(f => p.Value<bool>(f)) && p.Value<string>("validFrom")=="" && p.Value<string>("validTo")=="", uncertain);
    }
    /// <summary>
    /// Deep-copies only those of the nine rights properties that are present. Absent ones are not
    /// added.
    /// </summary>
    internal static JObject RightsFields(JObject p) => new(p.Properties()
        .Where(v => new[]{"revision","legalCustody","canView","canCommunicate","canPickup","active","validFrom","validTo","basis"}.Contains(v.Name))
        .Select(v => new JProperty(v.Name, v.Value.DeepClone())));
}
