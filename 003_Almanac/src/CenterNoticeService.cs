/*
 * Sends center-notice requests to the portal for one user and school connection, pinning the user
 * ID, username, role and company seen at construction. Each public method gets a base JSON request
 * from Request, adds its own fields and passes it to Send, which validates and posts it. Write
 * calls also carry an expected revision and a fresh request id. After Invalidate, later calls
 * throw, and calls already awaiting a reply throw when it arrives.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Almanac;

internal sealed class CenterNoticeService
{
    private root.User _user;
    private root.User_Connection _school;
    private readonly KindergartenService _api;
    private readonly int _actor;
    private readonly root.User_Role _role;
    private readonly string _company;
    private readonly string _username;
    private bool _active = true;
    /// <summary>
    /// Raised by Invalidate; Send compares it across its await so that a reply arriving after
    /// invalidation is never returned.
    /// </summary>
    private int _epoch;

    public CenterNoticeService(root.User user, root.User_Connection school)
    {
        _user = user; _school = school; _api = new(_user, _school); _actor = _user.ID; _role = _school.Role;
        _company = _school.Company_ID; _username = _user.Username;
    }

    internal void Invalidate() { _active = false; Interlocked.Increment(ref _epoch); }
    private void Require()
    {
        // Throws if invalidated, or if the shared user or connection objects now show another ID,
        // role or username (compared ignoring case) than the values captured in the constructor.
        if (!_active || _user.ID != _actor || _school.Role != _role || !string.Equals(_username, _user.Username, StringComparison.OrdinalIgnoreCase))
            throw new DesktopAccessException();
        AlmanacIdentityContract.RequireSameInstitution(_company, _school.Company_ID);
        // Director, manager and owner roles need the governance permission; every other role goes
        // through the portal check instead.
        if (_role is root.User_Role.Direktor or root.User_Role.Manager or root.User_Role.Owner) DesktopAccessPolicy.Require(_role, "governance");
        else DesktopAccessPolicy.RequirePortal(_role, null);
    }

    private JObject Request(string action)
    {
        Require();
        return new()
        {
            ["companyGuid"] = InstitutionId.Read(_company).WireValue,
            ["action"] = action,
            ["expectedActorUserId"] = _actor,
            ["expectedActorRole"] = (int)_role,
        };
    }

    private async Task<JObject> Send(JObject q)
    {
        Require();
        CenterNoticeContract.ValidateInput(q);
        // Snapshot taken before the await, because Invalidate can run while the request is in
        // flight.
        var e = Volatile.Read(ref _epoch);
        var r = await _api.PortalAsync(q.Value<string>("action")!, q);
        // Checked again after the reply, since the user or connection may have changed during the
        // call.
        Require();
        if (e != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
        return r;
    }

    internal Task<JObject> OptionsAsync(string kind, int page) { var q = Request("center_notice_options"); q["sourceKind"] = kind; q["page"] = page; return Send(q); }
    internal Task<JObject> PreviewAsync(string kind, long source, long id, string from, string until)
    {
        var q = Request("center_notice_preview"); q["sourceKind"] = kind; q["sourceId"] = source; q["id"] = id; q["validFrom"] = from; q["validUntil"] = until; return Send(q);
    }
    internal Task<JObject> ReadAsync(int page, long child = 0) { var q = Request("center_notice_read"); q["childId"] = child; q["page"] = page; return Send(q); }
    internal Task<JObject> HistoryAsync(long id, long before = 0) { var q = Request("center_notice_history"); q["id"] = id; q["beforeId"] = before; return Send(q); }
    internal Task<JObject> RecipientsAsync(long id, int revision, int page) { var q = Request("center_notice_recipients"); q["id"] = id; q["expectedRevision"] = revision; q["page"] = page; return Send(q); }
    internal Task<JObject> StatusAsync(string id) { var q = Request("center_notice_status"); q["requestId"] = id; return Send(q); }
    private JObject Write(string action, long id, int revision)
    {
        // Carries the revision the caller last read, together with a fixed notice version of 1.
        var q = Request(action); q["id"] = id; q["expectedRevision"] = revision; q["expectedCenterNoticeVersion"] = 1;
        // Each call gets a new hyphenated GUID, so a retried publish is sent under a different id;
        // StatusAsync sends such an id back as requestId.
        q["requestId"] = Guid.NewGuid().ToString("D"); return q;
    }
    internal Task<JObject> PublishAsync(JObject preview, string reason)
    {
        var q = Write("center_notice_save", preview.Value<long>("id"), preview.Value<int>("revision")); q["command"] = "publish"; q["reason"] = reason;
        // Copies each source field from the preview without changing it; a missing key throws here
        // before anything is sent.
        foreach (var k in new[] { "sourceKind", "sourceId", "validFrom", "validUntil", "expectedSourceScope" }) q[k] = preview[k]!.DeepClone();
        return Send(q);
    }
    internal Task<JObject> WithdrawAsync(long id, int revision, string reason) { var q = Write("center_notice_save", id, revision); q["command"] = "withdraw"; q["reason"] = reason; return Send(q); }
    internal Task<JObject> SeenAsync(JObject notice) { var q = Write("center_notice_seen", notice.Value<long>("id"), notice.Value<int>("revision")); q["childId"] = notice["childId"]!.DeepClone(); return Send(q); }
}
