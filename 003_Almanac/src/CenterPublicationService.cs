/*
 * Reads and changes center publication settings through a portal client, rechecking before and
 * after each call that the current user, role and institution still match those captured at
 * construction. ReadAsync keeps a deep-cloned snapshot of one page, which ChangeAsync and
 * HistoryAsync use to resolve the caller's selected row. ChangeAsync re-reads that page to confirm
 * the revision before sending a save or revoke. An epoch counter, bumped by Invalidate, turns any
 * response that arrives after invalidation into an exception.
 */
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

#nullable enable
namespace Almanac;

internal sealed class CenterPublicationService
{
    private User _user; private User_Connection _school;
    private readonly string _company, _username; private readonly int _actor;
    private readonly User_Role _role; private readonly KindergartenService _api;
    /// <summary>
    /// Lets only one read or change run at a time, so the snapshot is never swapped during a
    /// change.
    /// </summary>
    private readonly SemaphoreSlim _gate = new(1, 1);
    private int _epoch; private JObject? _snapshot;
    public CenterPublicationService(User user, User_Connection school) { _user = user; _school = school; _company = _school.Company_ID; _username = _user.Username; _actor = _user.ID; _role = _school.Role; _api = new(_user, _school); }
    internal void Invalidate() { Interlocked.Increment(ref _epoch); _snapshot = null; }
    /// <summary>
    /// The username check ignores case, but the role and user ID must match exactly; the
    /// institution must still be the one captured at construction.
    /// </summary>
    private void Require() { DesktopAccessPolicy.Require(_school.Role, "governance"); if (_school.Role != _role || _user.ID != _actor || !string.Equals(_user.Username, _username, System.StringComparison.OrdinalIgnoreCase)) throw new DesktopAccessException(); AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company); }
    private JObject Request(string action) => new() { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["action"] = action, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)_role };
    /// <summary>
    /// Require runs again after the await because the session can change while the request is in
    /// flight, and a changed epoch means the response is stale.
    /// </summary>
    private async Task<JObject> Send(JObject request, int epoch) { Require(); var response = await _api.PortalAsync(request.Value<string>("action")!, request); Require(); if (epoch != Volatile.Read(in _epoch)) throw new DesktopAccessException(); return response; }
    internal async Task<JObject> ReadAsync(int page)
    {
        // Invalidate runs before the gate is taken, so any Send already in flight with an older
        // epoch throws instead of returning.
        Require(); Invalidate(); var epoch = Volatile.Read(in _epoch); await _gate.WaitAsync();
        try { var request = Request("center_publication_options"); request["page"] = page; var response = await Send(request, epoch); _snapshot = (JObject)response.DeepClone(); return response; }
        finally { _gate.Release(); }
    }
    /// <summary>
    /// A row matches only if source ID, revision and scope all match, so a selection from an older
    /// read throws a conflict; two matching rows make SingleOrDefault throw.
    /// </summary>
    private JObject Row(JObject selected) => ((JArray)(_snapshot ?? throw new AlmanacEditConflictException("client-stale-revision"))["items"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("sourceId") == selected.Value<long>("sourceId") && r.Value<long>("publicationRevision") == selected.Value<long>("publicationRevision") && r.Value<string>("sourceScope") == selected.Value<string>("sourceScope")) ?? throw new AlmanacEditConflictException("client-stale-revision");
    internal async Task<JObject> ChangeAsync(JObject selected, string reason, string audience, bool revoke)
    {
        Require(); await _gate.WaitAsync();
        try
        {
            var row = Row(selected); var snapshot = _snapshot!;
            if (!snapshot.Value<bool>("canWrite") || (revoke && !row.Value<bool>("active")) || (!revoke && !row.Value<bool>("canPublish"))) throw new DesktopAccessException();
            var epoch = Volatile.Read(in _epoch); var read = Request("center_publication_options"); read["page"] = snapshot["page"]!.DeepClone();
            // The fresh row is found by source ID alone, so the next line can report a changed
            // revision or scope as a conflict.
            var observed = ((JArray)(await Send(read, epoch))["items"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("sourceId") == row.Value<long>("sourceId"));
            if (observed is null || observed.Value<long>("publicationRevision") != row.Value<long>("publicationRevision") || (!revoke && observed.Value<string>("sourceScope") != row.Value<string>("sourceScope"))) throw new AlmanacEditConflictException("revision-conflict");
            var request = Request(revoke ? "center_publication_revoke" : "center_publication_save");
            // Each change gets a new request ID, which StatusAsync can later query.
            request["expectedCenterPublicationVersion"] = 1; request["sourceId"] = row["sourceId"]!.DeepClone(); request["expectedRevision"] = row["publicationRevision"]!.DeepClone(); request["requestId"] = Guid.NewGuid().ToString("D"); request["reason"] = reason.Trim();
            if (!revoke) { request["audience"] = audience; request["expectedSourceScope"] = row["sourceScope"]!.DeepClone(); }
            // The snapshot is cleared before sending, so a further change needs a new ReadAsync
            // first.
            _snapshot = null; return await Send(request, epoch);
        }
        catch { _snapshot = null; throw; }
        finally { _gate.Release(); }
    }
    internal Task<JObject> HistoryAsync(JObject selected, long before) { var row = Row(selected); var request = Request("center_publication_history"); request["sourceId"] = row["sourceId"]!.DeepClone(); request["beforeId"] = before; return Send(request, Volatile.Read(in _epoch)); }
    internal Task<JObject> StatusAsync(string request)
    {
        var body = Request("center_publication_status");
        body["requestId"] = request;
        return Send(body, Volatile.Read(in _epoch));
    }
}
