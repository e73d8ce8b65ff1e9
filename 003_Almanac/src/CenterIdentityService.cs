/*
 * Runs the center identity calls for one signed-in user and one school connection. Before and
 * after each server call it re-checks the governance policy and compares the live user and role
 * with those captured at construction. It caches the last options answer, and link, renew, unlink
 * and history use that cache to find the rows they act on. An epoch counter, raised by every new
 * read, makes an answer from an older epoch throw instead of being used. ReadAsync and ChangeAsync
 * run one at a time through a semaphore.
 */
using System.Runtime.ExceptionServices;
using Newtonsoft.Json.Linq;

namespace Almanac;

internal sealed class CenterIdentityService
{
    /// <summary>
    /// _user and _school are kept as references; the readonly fields hold their values at
    /// construction so that Require can detect a change.
    /// </summary>
    private root.User _user; private root.User_Connection _school;
    private readonly string _company; private readonly string _username;
    private readonly root.User_Role _role; private readonly KindergartenService _api;
    private readonly SemaphoreSlim _gate = new(1, 1);
    /// <summary>
    /// _options is set only by ReadAsync and cleared by Invalidate and before each change.
    /// </summary>
    private JObject? _options; private int _epoch;

    public CenterIdentityService(root.User user, root.User_Connection school)
    {
        _user = user; _school = school;
        _company = _school.Company_ID; _username = _user.Username;
        _role = _school.Role; _api = new KindergartenService(_user, _school);
    }

    /// <summary>
    /// Raising the epoch makes any Send still running with an older epoch throw on return.
    /// </summary>
    internal void Invalidate()
    {
        Interlocked.Increment(ref _epoch);
        _options = null;
    }

    /// <summary>
    /// Throws if governance access is missing, if the institution differs, or if the role or
    /// username of the live objects differs from the captured values.
    /// </summary>
    private void Require()
    {
        DesktopAccessPolicy.Require(_school.Role, "governance");
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
        if (_school.Role != _role ||
            !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase))
            throw new DesktopAccessException();
    }

    private JObject Request(string action) => new()
    {
        ["companyGuid"] = InstitutionId.Read(_company).WireValue,
        ["action"] = action, ["expectedActorUserId"] = _user.ID,
        ["expectedActorRole"] = (int)_role
    };

    /// <summary>
    /// Checks before and after the await; the answer is refused if the epoch moved during the call
    /// or if the actor it names is not this user and role.
    /// </summary>
    private async Task<JObject> Send(JObject request, int epoch)
    {
        Require();
        JObject b = await _api.PortalAsync(request.Value<string>("action")!, request);
        Require();
        if (epoch != Volatile.Read(ref _epoch) || b.Value<int>("actorUserId") != _user.ID
                || b.Value<int>("actorRole") != (int)_role)
            throw new DesktopAccessException();
        return b;
    }

    internal async Task<JObject> ReadAsync(string search, int page)
    {
        Require();
        // Invalidates before waiting on the gate, so a newer ReadAsync makes an earlier one still
        // in flight throw instead of overwriting the cache.
        Invalidate(); int epoch = Volatile.Read(ref _epoch);
        await _gate.WaitAsync();
        try
        {
            JObject r = Request("center_identity_options");
            r["search"] = search.Trim(); r["page"] = page;
            JObject b = await Send(r, epoch);
            // Caches a deep clone, so later changes to the returned object do not affect the
            // cache.
            _options = (JObject)b.DeepClone(); return b;
        }
        finally { _gate.Release(); }
    }

    /// <summary>
    /// Finds the cached link row that matches kind, record, user, revision and record revision
    /// exactly; a missing cache or a changed row is reported as a stale revision.
    /// </summary>
    private JObject LinkRow(JObject selected)
        => ((JArray)(_options ?? throw new AlmanacEditConflictException("client-stale-revision"))["links"]!)
            .OfType<JObject>().SingleOrDefault(r =>
                r.Value<string>("kind") == selected.Value<string>("kind")
                && r.Value<long>("recordId") == selected.Value<long>("recordId")
                && r.Value<long>("userId") == selected.Value<long>("userId")
                && r.Value<long>("revision") == selected.Value<long>("revision")
                && r.Value<long>("recordRevision") ==
                    selected.Value<long>("recordRevision"))
        ?? throw new AlmanacEditConflictException("client-stale-revision");

    internal Task<JObject> LinkAsync(string kind, long record, int target, string reason)
        => ChangeAsync(kind, record, target, reason, null, false);
    internal Task<JObject> RenewAsync(JObject selected, int target, string reason)
        => ChangeAsync(selected.Value<string>("kind")!, selected.Value<long>("recordId"),
            target, reason, selected, false);
    /// <summary>
    /// Unlinking targets the user already on the selected row.
    /// </summary>
    internal Task<JObject> UnlinkAsync(JObject selected, string reason)
        => ChangeAsync(selected.Value<string>("kind")!, selected.Value<long>("recordId"),
            selected.Value<int>("userId"), reason, selected, true);

    private async Task<JObject> ChangeAsync(string kind, long record, int target,
            string reason, JObject? selected, bool unlink)
    {
        Require(); await _gate.WaitAsync();
        try
        {
            // A change needs a fresh options read; after a change the cache is cleared, so each
            // change needs a new read first.
            JObject o = _options ?? throw new AlmanacEditConflictException("client-stale-revision");
            if (!o.Value<bool>("canWrite")) throw new DesktopAccessException();
            JObject? link = selected != null ? LinkRow(selected)
                : ((JArray)o["links"]!).OfType<JObject>()
                    .SingleOrDefault(r => r.Value<string>("kind") == kind
                        && r.Value<long>("recordId") == record);
            JObject? person = ((JArray)o["people"]!).OfType<JObject>().SingleOrDefault(r =>
                r.Value<string>("kind") == kind && r.Value<long>("id") == record);
            if (unlink)
            {
                // Only an existing active link can be unlinked.
                if (link is not { } active || !active.Value<bool>("active"))
                    throw new AlmanacValueException(false);
            }
            else
            {
                // Linking fails if an active link already exists, or if the person is not listed
                // and there is no link row with an active record.
                if (link is { } existing && existing.Value<bool>("active")
                        || (person == null && link?.Value<bool>("recordActive") != true))
                    throw new AlmanacValueException(false);
                // The target must be a listed user whose role matches the role that Role gives for
                // the kind.
                if (!((JArray)o["users"]!).OfType<JObject>().Any(u =>
                        u.Value<int>("id") == target
                        && u.Value<int>("role") == CenterIdentityContract.Role(kind)))
                    throw new DesktopAccessException();
            }
            JObject r = Request(unlink ? "center_identity_unlink"
                : "center_identity_link");
            r["kind"] = kind; r["recordId"] = record; r["userId"] = target;
            r["reason"] = reason.Trim();
            // A new link with no prior row sends 0 as the expected revision.
            r["expectedRevision"] = link?.Value<int>("revision") ?? 0;
            // Renew and unlink take the record revision from the link row; a new link takes it
            // from the person row, or from the link row when the person is not listed.
            r["expectedRecordRevision"] = selected != null || person == null
                ? link!.Value<int>("recordRevision")
                : person.Value<int>("revision");
            r["expectedCenterIdentityVersion"] = 1;
            r["requestId"] = Guid.NewGuid().ToString("D");
            // A person not listed reaches this point only when a link row exists, because the
            // check above throws otherwise.
            int epoch = Volatile.Read(ref _epoch); _options = null;
            return await Send(r, epoch);
        }
        finally { _gate.Release(); }
    }

    /// <summary>
    /// Does not take the gate; the selected row must still match the cache exactly.
    /// </summary>
    internal async Task<JObject> HistoryAsync(JObject selected, long before)
    {
        Require();
        JObject link = LinkRow(selected);
        JObject r = Request("center_identity_history");
        r["kind"] = link["kind"]!.DeepClone();
        r["recordId"] = link["recordId"]!.DeepClone();
        r["beforeId"] = before;
        return await Send(r, Volatile.Read(ref _epoch));
    }

    /// <summary>
    /// Needs no Require here, because Send performs the checks itself.
    /// </summary>
    internal Task<JObject> StatusAsync(string requestId)
    {
        JObject r = Request("center_identity_status");
        r["requestId"] = requestId;
        return Send(r, Volatile.Read(ref _epoch));
    }
}
