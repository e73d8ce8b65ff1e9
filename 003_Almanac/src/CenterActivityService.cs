/*
 * Gives one signed-in user access to the center activity portal actions. Each request is a JSON
 * object naming the institution, the action and the expected actor, sent through
 * KindergartenService.PortalAsync. Each read and write method first checks that the user, role and
 * institution still match what the constructor captured. Reads pass through a one-slot semaphore
 * and cache the last list page or the last selected activity. Writes need a prior GetAsync
 * selection whose id and revision match the row; they refetch the activity, compare scope strings,
 * clear both caches and then send. Invalidate raises an epoch counter so that responses arriving
 * afterwards are rejected.
 */
using System;
using System.Linq;
using System.Threading;
using root;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

#nullable enable

namespace Almanac;

internal sealed class CenterActivityService
{
    /// <summary>
    /// Identity values are copied at construction. Require compares them with the live _user and
    /// _school objects, so if either object changes afterwards, every later call throws.
    /// </summary>
    private readonly string _company;
    private readonly string _username;
    private readonly int _actor;
    private readonly User_Role _role;
    private readonly KindergartenService _api;
    /// <summary>
    /// Serializes list reads, selection reads and write sequences so that cache updates and
    /// check-then-write steps do not interleave; StatusAsync and HistoryAsync do not take it.
    /// </summary>
    private readonly SemaphoreSlim _gate = new(1, 1);
    /// <summary>
    /// Bumped by Invalidate. Each request records the value before sending, and Send rejects the
    /// response if the value has moved in the meantime.
    /// </summary>
    private int _epoch;
    /// <summary>
    /// Invalidate is the only writer and never sets it back to true, so an invalidated instance
    /// refuses every later call.
    /// </summary>
    private bool _active = true;
    /// <summary>
    /// Child id a Student instance is pinned to; zero until the first response that carries a
    /// childId.
    /// </summary>
    private long _child;
    /// <summary>
    /// _list is a copy of the last list page and is the source for creating a draft; _selected is a
    /// copy of the last GetAsync response and is the source for Snapshot.
    /// </summary>
    private JObject? _list;
    private JObject? _selected;
    private User _user;
    private User_Connection _school;
    private string _day = "";
    private long _term;

    public CenterActivityService(User user, User_Connection school, string date = "", long term = 0)
    {
        _user = user;
        _school = school;
        _day = date;
        _term = term;
        _company = _school.Company_ID;
        _username = _user.Username;
        _actor = _user.ID;
        _role = _school.Role;
        _api = new KindergartenService(_user, _school);
    }

    /// <summary>
    /// Sets the flag, bumps the epoch, then drops the caches; a call still awaiting PortalAsync
    /// fails at the Require or epoch check in Send when it resumes.
    /// </summary>
    internal void Invalidate()
    {
        _active = false;
        Interlocked.Increment(ref _epoch);
        _list = _selected = null;
    }

    private void Require()
    {
        // Role allow-list: only these five roles get past this point, whatever the access policy
        // would say.
        if (!_active || _user.ID != _actor || _school.Role != _role ||
            !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase) ||
            _role is not User_Role.Owner and not User_Role.Direktor and not User_Role.Manager and not User_Role.Teacher and not User_Role.Student) throw new DesktopAccessException();
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
        // Relies on enum order: roles at or below Manager go through the governance policy, and every
        // other role goes through the portal policy.
        if (_role <= User_Role.Manager) DesktopAccessPolicy.Require(_role, "governance");
        else DesktopAccessPolicy.RequirePortal(_role, null);
    }

    /// <summary>
    /// Runs the full identity check, then restricts the call to exactly one role.
    /// </summary>
    private void Mode(User_Role role) { Require(); if (_role != role) throw new DesktopAccessException(); }
    /// <summary>
    /// Base payload for every action; Send reads the action string back out of it to pick the
    /// portal action.
    /// </summary>
    private JObject Request(string action)
        => new() { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["action"] = action, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)_role };

    private JObject TeacherRequest()
    {
        Mode(User_Role.Teacher);
        var d = Request("center_activity_teacher_read");
        d["date"] = _day;
        d["termId"] = _term;
        return d;
    }

    private async Task<JObject> Send(JObject d, int epoch)
    {
        Require();
        var response = await _api.PortalAsync(d.Value<string>("action")!, d);
        // Checked again after the await, because Invalidate or an identity change may have
        // happened while the request was in flight.
        Require();
        // Example: Read records epoch 4, Invalidate raises it to 5 during the call, and the
        // response is discarded with an exception.
        if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
        return response;
    }

    /// <summary>
    /// A Student instance is pinned to the first childId it sees, where zero means not yet pinned. A
    /// later response for another child throws. A Teacher instance only accepts activities for the day
    /// and term it was built with.
    /// </summary>
    private void Bound(JObject data)
    {
        // Example: the first response has childId 7, so _child becomes 7; a later response with
        // childId 9, or with 0, throws.
        if (_role == User_Role.Student && data["childId"] is { } child)
        {
            var id = child.Value<long>();
            if (_child != 0 && _child != id) throw new DesktopAccessException();
            _child = id;
        }
        // Checked only when the response carries an activity object, so list pages without one
        // pass through.
        if (_role == User_Role.Teacher && data["activity"] is JObject row &&
            (row.Value<long>("termId") != _term || row.Value<string>("date") != _day))
            throw new DesktopAccessException();
    }

    private async Task<JObject> Read(JObject request, bool selected = false)
    {
        Require();
        await _gate.WaitAsync();
        try
        {
            // The epoch is read after the gate is acquired, so time spent waiting for a previous
            // call does not count against this read.
            var epoch = Volatile.Read(ref _epoch);
            var data = await Send(request, epoch);
            Bound(data);
            // Copies are cached so that callers changing the returned object cannot alter the
            // cache. A list read also clears the selection, so a write cannot use an activity
            // selected from an older list.
            if (selected) _selected = (JObject)data.DeepClone(); else { _list = (JObject)data.DeepClone(); _selected = null; }
            return data;
        }
        finally { _gate.Release(); }
    }

    internal Task<JObject> TeacherAsync(int page) { var d = TeacherRequest(); d["page"] = page; return Read(d); }
    internal Task<JObject> ChildAsync(int page) { Mode(User_Role.Student); var d = Request("center_activity_child_read"); d["page"] = page; return Read(d); }
    internal Task<JObject> ReportsAsync(int page) { Mode(User_Role.Student); var d = Request("center_activity_reports_read"); d["page"] = page; return Read(d); }
    internal Task<JObject> AdminAsync(int page)
    {
        Require();
        // Admin listing adds a role ceiling on top of the allow-list in Require.
        if (_role > User_Role.Manager) throw new DesktopAccessException();
        var d = Request("center_activity_admin_read");
        d["page"] = page;
        return Read(d);
    }

    /// <summary>
    /// Roles at or below Manager use the admin action and page through reports. A Teacher pages through
    /// responses. Other roles send no page.
    /// </summary>
    private JObject GetRequest(JObject row, int page)
    {
        var d = Request(_role <= User_Role.Manager ? "center_activity_admin_get" : "center_activity_get");
        // Id and revision are taken from the caller's row; Snapshot later requires the stored
        // selection to match both.
        d["activityId"] = row["id"]!.DeepClone();
        d["expectedRevision"] = row["revision"]!.DeepClone();
        if (_role == User_Role.Teacher) d["responsePage"] = page;
        else if (_role <= User_Role.Manager) d["reportPage"] = page;
        return d;
    }

    /// <summary>
    /// The only way to set _selected, so every write first needs a GetAsync on the same row and
    /// revision.
    /// </summary>
    internal Task<JObject> GetAsync(JObject row, int page = 0) => Read(GetRequest(row, page), true);

    /// <summary>
    /// Bypasses the gate and leaves both caches and the child pin untouched, so it can run while a
    /// write holds the gate.
    /// </summary>
    internal async Task<JObject> StatusAsync(string request)
    {
        Require();
        var d = Request("center_activity_status");
        d["requestId"] = request;
        return await Send(d, Volatile.Read(ref _epoch));
    }

    /// <summary>
    /// Not passed through Bound, so the child argument is not compared with the Student pin here.
    /// </summary>
    internal async Task<JObject> HistoryAsync(JObject row, long child, long before)
    {
        Require();
        var d = Request("center_activity_history");
        d["activityId"] = row["id"]!.DeepClone();
        d["expectedRevision"] = row["revision"]!.DeepClone();
        d["childId"] = child;
        d["beforeId"] = before;
        return await Send(d, Volatile.Read(ref _epoch));
    }

    private JObject Snapshot(JObject row)
    {
        Require();
        // Example: the row has id 5 and revision 3 but the selection holds revision 4, so a
        // revision-conflict is thrown before anything is sent.
        if (_selected is not { } selected || selected["activity"] is not JObject activity ||
            activity.Value<long>("id") != row.Value<long>("id") ||
            activity.Value<long>("revision") != row.Value<long>("revision"))
            throw new AlmanacEditConflictException("revision-conflict");
        return (JObject)selected.DeepClone();
    }

    private async Task<JObject> Fresh(JObject snapshot, int epoch)
    {
        var activity = (JObject)snapshot["activity"]!;
        // Reuses the page stored in the snapshot so the refetch asks for the same slice; a Student
        // sends 0, which GetRequest does not add to the payload.
        var page = _role == User_Role.Teacher ? snapshot.Value<int>("responsePage") : _role <= User_Role.Manager ? snapshot.Value<int>("reportPage") : 0;
        var data = await Send(GetRequest(activity, page), epoch);
        Bound(data);
        // Applies to every write that calls Fresh, including answers, so a response without
        // canWrite true blocks it.
        if (!data.Value<bool>("canWrite")) throw new DesktopAccessException();
        return data;
    }

    /// <summary>
    /// Compared as strings; a key missing from both objects reads as null on both sides and counts
    /// as equal.
    /// </summary>
    private static void Same(JObject old, JObject fresh, string key)
    { if (old.Value<string>(key) != fresh.Value<string>(key)) throw new AlmanacEditConflictException("revision-conflict"); }

    private static void Children(JObject fresh, JArray selected)
    {
        // Example: the fresh class has children 3 and 4; the selection [3, "4"] throws because "4"
        // is a string token, while an empty selection passes.
        var ids = ((JArray)fresh["children"]!).OfType<JObject>().Select(c => c.Value<long>("id")).ToHashSet();
        if (selected.Any(t => t.Type != JTokenType.Integer || !ids.Contains(t.Value<long>()))) throw new DesktopAccessException();
    }

    private JObject Write(string action, JObject? activity = null)
    {
        var d = Request(action);
        // A new GUID for each write call, so two writes never share a request id.
        d["requestId"] = Guid.NewGuid().ToString("D");
        d["expectedCenterActivityVersion"] = 1;
        // With no activity (a create), the id and the revision are both sent as 0.
        d["activityId"] = activity?["id"]?.DeepClone() ?? new JValue(0L);
        d["expectedRevision"] = activity?["revision"]?.DeepClone() ?? new JValue(0L);
        return d;
    }

    private async Task<JObject> Dispatch(JObject request, int epoch)
    {
        // Validation runs before the caches are cleared, so input rejected here leaves the current
        // selection usable.
        CenterActivityContract.ValidateInput(request);
        // Selection is relinquished before dispatch. A post-protocol refresh failure cannot keep stale controls editable.
        _selected = _list = null;
        return await Send(request, epoch);
    }

    internal async Task<JObject> DraftAsync(JObject? row, JObject fields, JArray children)
    {
        Mode(User_Role.Teacher);
        await _gate.WaitAsync();
        try
        {
            var epoch = Volatile.Read(ref _epoch);
            // A create checks against the cached list page, so TeacherAsync must have run first;
            // an edit checks against the selected activity.
            var source = row is null ? _list ?? throw new AlmanacEditConflictException("revision-conflict") : Snapshot(row);
            if (!source.Value<bool>("canWrite")) throw new DesktopAccessException();
            if (row is not null)
            {
                var fresh = await Fresh(source, epoch);
                Same(source, fresh, "staffScope");
                // Only an activity that is still a draft may be edited.
                if (fresh["activity"]!.Value<string>("state") != "draft") throw new DesktopAccessException();
            }
            // Re-reads the teacher list to get the current children and staff scope; a create uses
            // the cached page number and an edit uses page 0.
            var classesRequest = TeacherRequest();
            classesRequest["page"] = row is null ? source.Value<int>("page") : 0;
            var classes = await Send(classesRequest, epoch);
            Same(source, classes, "staffScope");
            if (!classes.Value<bool>("canWrite")) throw new DesktopAccessException();
            Children(classes, children);
            var d = Write("center_activity_save", row);
            d["date"] = _day;
            d["termId"] = _term;
            d["expectedStaffScope"] = source["staffScope"]!.DeepClone();
            d["command"] = row is null ? "create" : "edit";
            d["fields"] = fields.DeepClone();
            d["childIds"] = children.DeepClone();
            return await Dispatch(d, epoch);
        }
        finally { _gate.Release(); }
    }

    internal async Task<JObject> StateAsync(JObject row, string command, string reason)
    {
        Mode(User_Role.Teacher);
        await _gate.WaitAsync();
        try
        {
            var snapshot = Snapshot(row);
            var epoch = Volatile.Read(ref _epoch);
            if (!snapshot.Value<bool>("canWrite")) throw new DesktopAccessException();
            var fresh = await Fresh(snapshot, epoch);
            Same(snapshot, fresh, "staffScope");
            var d = Write("center_activity_save", row);
            d["date"] = _day;
            d["termId"] = _term;
            d["expectedStaffScope"] = snapshot["staffScope"]!.DeepClone();
            d["command"] = command;
            d["reason"] = reason;
            return await Dispatch(d, epoch);
        }
        finally { _gate.Release(); }
    }

    internal async Task<JObject> AnswerAsync(JObject row, string? choice, string text)
    {
        Mode(User_Role.Student);
        await _gate.WaitAsync();
        try
        {
            var snapshot = Snapshot(row);
            var epoch = Volatile.Read(ref _epoch);
            var fresh = await Fresh(snapshot, epoch);
            // For a Student the check uses the activity scope, not the staff scope.
            Same(snapshot, fresh, "activityScope");
            // The response revision must not have moved since the snapshot, so a student cannot
            // overwrite an answer they have not seen.
            if (!fresh.Value<bool>("canAnswer") || fresh["response"]!.Value<long>("revision") != snapshot["response"]!.Value<long>("revision"))
                throw new AlmanacEditConflictException("revision-conflict");
            var d = Write("center_activity_answer", row);
            d["expectedActivityScope"] = snapshot["activityScope"]!.DeepClone();
            // The child id and response revision come from the snapshot, so the write names
            // exactly what the student last saw.
            d["childId"] = snapshot["childId"]!.DeepClone();
            d["expectedResponseRevision"] = snapshot["response"]!["revision"]!.DeepClone();
            d["choice"] = choice;
            d["text"] = text;
            return await Dispatch(d, epoch);
        }
        finally { _gate.Release(); }
    }

    internal async Task<JObject> ReportAsync(JObject row, string kind, string detail)
    {
        Mode(User_Role.Student);
        await _gate.WaitAsync();
        try
        {
            var snapshot = Snapshot(row);
            var epoch = Volatile.Read(ref _epoch);
            var fresh = await Fresh(snapshot, epoch);
            Same(snapshot, fresh, "activityScope");
            // Reports need canWrite; answers use canAnswer instead.
            if (!fresh.Value<bool>("canWrite")) throw new DesktopAccessException();
            var d = Write("center_activity_report", row);
            d["expectedActivityScope"] = snapshot["activityScope"]!.DeepClone();
            d["childId"] = snapshot["childId"]!.DeepClone();
            d["kind"] = kind;
            d["detail"] = detail;
            return await Dispatch(d, epoch);
        }
        finally { _gate.Release(); }
    }

    internal async Task<JObject> ReviewAsync(JObject row, long child, string feedback, string internalNote, string decision)
    {
        Mode(User_Role.Teacher);
        await _gate.WaitAsync();
        try
        {
            var snapshot = Snapshot(row);
            var epoch = Volatile.Read(ref _epoch);
            // The child must appear exactly once among the selected targets; no match throws, and
            // two matches make SingleOrDefault throw InvalidOperationException.
            var selected = ((JArray)snapshot["targets"]!).OfType<JObject>().SingleOrDefault(t => t.Value<long>("childId") == child) ?? throw new DesktopAccessException();
            var fresh = await Fresh(snapshot, epoch);
            Same(snapshot, fresh, "staffScope");
            var target = ((JArray)fresh["targets"]!).OfType<JObject>().SingleOrDefault(t => t.Value<long>("childId") == child);
            // Example: the student answered again after selection, so the response revision went
            // from 2 to 3 and the review is refused as a conflict.
            if (target is null || target["response"]!.Value<long>("revision") != selected["response"]!.Value<long>("revision")) throw new AlmanacEditConflictException("revision-conflict");
            // canReturn is checked only for the return decision; other decision strings are sent
            // on without this check.
            if (decision == "return" && !fresh.Value<bool>("canReturn")) throw new DesktopAccessException();
            var d = Write("center_activity_review", row);
            d["expectedStaffScope"] = snapshot["staffScope"]!.DeepClone();
            d["childId"] = child;
            d["expectedResponseRevision"] = selected["response"]!["revision"]!.DeepClone();
            d["feedback"] = feedback;
            d["internalNote"] = internalNote;
            d["decision"] = decision;
            return await Dispatch(d, epoch);
        }
        finally { _gate.Release(); }
    }

    internal async Task<JObject> ModerateAsync(JObject row, JObject? report, string reason, string reply)
    {
        Require();
        // Same role ceiling as AdminAsync, so the moderation path is open only to roles at or
        // below Manager.
        if (_role > User_Role.Manager) throw new DesktopAccessException();
        await _gate.WaitAsync();
        try
        {
            var snapshot = Snapshot(row);
            var epoch = Volatile.Read(ref _epoch);
            if (!snapshot.Value<bool>("canWrite")) throw new DesktopAccessException();
            var fresh = await Fresh(snapshot, epoch);
            JObject? target = null;
            if (report is not null)
            {
                // The report must still exist in the fresh data, be open, and match the caller's
                // id, revision and childId.
                target = ((JArray)fresh["reports"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("id") == report.Value<long>("id"));
                if (target is null || target.Value<long>("revision") != report.Value<long>("revision") || target.Value<long>("childId") != report.Value<long>("childId") || target.Value<string>("state") != "open") throw new AlmanacEditConflictException("revision-conflict");
            }
            var d = Write("center_activity_moderate", row);
            // With no report the action withdraws the activity and sends zero for the report id,
            // report revision and child id.
            d["command"] = report is null ? "withdraw" : "resolve_report";
            d["reason"] = reason;
            d["reply"] = reply;
            d["reportId"] = target?["id"]?.DeepClone() ?? new JValue(0L);
            d["expectedReportRevision"] = target?["revision"]?.DeepClone() ?? new JValue(0L);
            d["childId"] = target?["childId"]?.DeepClone() ?? new JValue(0L);
            return await Dispatch(d, epoch);
        }
        finally { _gate.Release(); }
    }
}
