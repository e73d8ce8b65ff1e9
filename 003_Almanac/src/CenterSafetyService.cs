/*
 * Sends a child's center-safety requests to the portal through KindergartenService: it lists
 * children, reads a child's safety records, saves or archives a record, and fetches history,
 * status and the staff view. Each request first passes Require, which checks the live user and
 * school against values captured at construction. Send checks them again after the await and drops
 * any result that started before Invalidate was called. ReadAsync keeps a copy of its response in
 * _selected, and SaveAsync works only from that copy, so a read must come before a save.
 * ChildrenAsync, ReadAsync and SaveAsync run one at a time through _gate.
 */
using Almanac;
using root;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Almanac
{
    internal sealed class CenterSafetyService
    {
        private readonly User currentUser;
        private readonly User_Connection currentSchool;
        /// <summary>
        /// These values are captured once in the constructor. If the user or school object later
        /// changes its ID, username, role or company, every call throws.
        /// </summary>
        private readonly string _company;
        private readonly string _username;
        private readonly int _actor;
        private readonly User_Role _role;
        private readonly KindergartenService _api;
        /// <summary>
        /// This semaphore has one permit. HistoryAsync, StatusAsync and StaffAsync do not take it.
        /// </summary>
        private readonly SemaphoreSlim _gate;
        /// <summary>
        /// Only Invalidate clears this flag, and nothing sets it back, so every later Require
        /// throws.
        /// </summary>
        private bool _active;
        /// <summary>
        /// Each request captures this counter before it is sent. Send throws if Invalidate has
        /// changed it during the await.
        /// </summary>
        private int _epoch;
        /// <summary>
        /// This holds a deep copy of the last successful ReadAsync response and is SaveAsync's
        /// baseline. It is null after listing, invalidation, a failed read or a completed save.
        /// </summary>
        private Newtonsoft.Json.Linq.JObject? _selected;

        public CenterSafetyService(User user, User_Connection school)
        {
            currentUser = user; currentSchool = school; _company = currentSchool.Company_ID; _username = currentUser.Username; _actor = currentUser.ID; _role = currentSchool.Role;
            _api = new KindergartenService(currentUser, currentSchool); _gate = new SemaphoreSlim(1, 1); _active = true;
        }
        /// <summary>
        /// SaveAsync uses this to tell input errors apart from other failures. A value error, or an
        /// API error that is certain and has one of these codes, puts the selection back so the
        /// user can fix the input and retry. Any other failure leaves the selection cleared.
        /// </summary>
        internal static bool EditableFailure(Exception ex) => ex is AlmanacValueException || ex is AlmanacApiException { Uncertain: false, Code: "center-safety-fields" or "center-safety-review" or "center-safety-kind" or "center-safety-date" or "center-safety-size" or "center-safety-phone" or "center-safety-category" };
        /// <summary>
        /// After this runs, any Send that is waiting throws once its await returns, even if the
        /// server has already answered.
        /// </summary>
        internal void Invalidate() { _active = false; Interlocked.Increment(ref _epoch); _selected = null; }
        private void Require()
        {
            // The username comparison ignores case. The company check goes through
            // AlmanacIdentityContract and is separate from the identity checks.
            if (!_active || currentUser.ID != _actor || currentSchool.Role != _role || !string.Equals(currentUser.Username, _username, StringComparison.OrdinalIgnoreCase)) throw new DesktopAccessException(); AlmanacIdentityContract.RequireSameInstitution(currentSchool.Company_ID, _company);
            // The Teacher portal path only gets staff-read permission and skips the governance and
            // sensitive-data checks.
            if (_role == User_Role.Teacher) { DesktopAccessPolicy.RequirePortal(_role); DesktopAccessPolicy.Require(_role, "center_safety_staff_read"); return; }
            // Owner, Direktor and Manager must hold governance access and sensitive read access to
            // both health and guardianship data. Every other non-Teacher role throws here.
            if (_role is not (User_Role.Owner or User_Role.Direktor or User_Role.Manager)) throw new DesktopAccessException(); DesktopAccessPolicy.Require(_role, "governance"); SensitiveDataAccess.Require(_role, "health", SensitiveDataAccess.Operation.Read); SensitiveDataAccess.Require(_role, "guardianship", SensitiveDataAccess.Operation.Read);
        }
        /// <summary>
        /// Restricts access to roles ordered at or below Manager. Write mode also demands
        /// write access to health and guardianship data.
        /// </summary>
        private void Admin(bool write = false) { Require(); if (_role > User_Role.Manager) throw new DesktopAccessException(); if (write) { SensitiveDataAccess.Require(_role, "health", SensitiveDataAccess.Operation.Write); SensitiveDataAccess.Require(_role, "guardianship", SensitiveDataAccess.Operation.Write); } }
        private Newtonsoft.Json.Linq.JObject Request(string action)
        {
            Require();
            // Every request carries the actor's ID and role, so the server can also reject a
            // request from a changed identity.
            return new() { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["action"] = action, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)_role };
        }
        private async Task<Newtonsoft.Json.Linq.JObject> Send(Newtonsoft.Json.Linq.JObject request, int epoch)
        {
            Require(); var response = await _api.PortalAsync(request.Value<string>("action")!, request); Require(); if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException(); return response;
        }
        private Newtonsoft.Json.Linq.JObject ReadRequest(Newtonsoft.Json.Linq.JObject child, int page)
        {
            // The child's ID and revision are deep-cloned, so the request does not share tokens
            // with the caller's object.
            Admin(); var r = Request("center_safety_read"); r["childId"] = child["id"]!.DeepClone(); r["expectedChildRevision"] = child["revision"]!.DeepClone(); r["page"] = page; return r;
        }
        internal async Task<Newtonsoft.Json.Linq.JObject> ChildrenAsync(string search, int page, string state = "active")
        {
            Admin(); await _gate.WaitAsync();
            // Listing clears the selection, so a later save cannot target a child read before the
            // list changed.
            try { _selected = null; var r = Request("center_safety_children"); r["search"] = search; r["page"] = page; r["state"] = state; return await Send(r, Volatile.Read(ref _epoch)); } finally { _gate.Release(); }
        }
        /// <summary>
        /// The selection is cleared before sending, so a failed read leaves nothing to save
        /// against. The stored copy stays unchanged if the caller edits the returned object.
        /// </summary>
        internal async Task<Newtonsoft.Json.Linq.JObject> ReadAsync(Newtonsoft.Json.Linq.JObject child, int page) { Admin(); await _gate.WaitAsync(); try { _selected = null; var r = await Send(ReadRequest(child, page), Volatile.Read(ref _epoch)); _selected = (Newtonsoft.Json.Linq.JObject)r.DeepClone(); return r; } finally { _gate.Release(); } }
        internal async Task<Newtonsoft.Json.Linq.JObject> StaffAsync(string date, long term, long child, string scope, string purpose)
        {
            // Only the Teacher portal may call this; every other role is refused.
            Require(); if (_role != User_Role.Teacher) throw new DesktopAccessException(); var r = Request("center_safety_staff"); r["date"] = date; r["termId"] = term; r["childId"] = child; r["expectedStaffScope"] = scope; r["purpose"] = purpose; return await Send(r, Volatile.Read(ref _epoch));
        }
        /// <summary>
        /// A null row creates a record, a row with archive set archives it, and a row without
        /// archive updates it.
        /// </summary>
        internal async Task<Newtonsoft.Json.Linq.JObject> SaveAsync(Newtonsoft.Json.Linq.JObject? row, Newtonsoft.Json.Linq.JObject? fields, string reason, bool archive = false)
        {
            Admin(true); await _gate.WaitAsync();
            try
            {
                // The child must be writable. An archived child is accepted only when archiving.
                var s = _selected ?? throw new AlmanacEditConflictException("revision-conflict"); var child = (Newtonsoft.Json.Linq.JObject)s["child"]!; if (!s.Value<bool>("canWrite") || (child.Value<bool>("archived") && !archive)) throw new DesktopAccessException();
                // The row must match exactly one selected item by both ID and revision, and that
                // item must be active. Archiving without a row throws.
                Newtonsoft.Json.Linq.JObject? selected = null; if (row is not null) { selected = ((Newtonsoft.Json.Linq.JArray)s["items"]!).OfType<Newtonsoft.Json.Linq.JObject>().SingleOrDefault(r => r.Value<long>("id") == row.Value<long>("id") && r.Value<long>("revision") == row.Value<long>("revision")); if (selected is null || selected.Value<string>("state") != "active") throw new AlmanacEditConflictException("revision-conflict"); } else if (archive) throw new DesktopAccessException();
                // The save re-reads the same page first. It then checks that writing is still
                // allowed, the business date is unchanged and the row is still active at the same
                // revision. Both sends use the same captured epoch.
                var input = fields?.DeepClone(); var epoch = Volatile.Read(ref _epoch); var fresh = await Send(ReadRequest(child, s.Value<int>("page")), epoch); if (!fresh.Value<bool>("canWrite") || fresh.Value<string>("businessDate") != s.Value<string>("businessDate")) throw new AlmanacEditConflictException("revision-conflict"); if (selected is not null && !((Newtonsoft.Json.Linq.JArray)fresh["items"]!).OfType<Newtonsoft.Json.Linq.JObject>().Any(r => r.Value<long>("id") == selected.Value<long>("id") && r.Value<long>("revision") == selected.Value<long>("revision") && r.Value<string>("state") == "active")) throw new AlmanacEditConflictException("revision-conflict");
                // For a create, id and expectedRevision are sent as 0. The fields are required
                // unless archiving, and the whole request is validated before sending.
                var r = Request("center_safety_save"); r["requestId"] = Guid.NewGuid().ToString("D"); r["expectedCenterSafetyVersion"] = 1; r["childId"] = child["id"]!.DeepClone(); r["expectedChildRevision"] = child["revision"]!.DeepClone(); r["id"] = selected?["id"]?.DeepClone() ?? 0L; r["expectedRevision"] = selected?["revision"]?.DeepClone() ?? 0L; r["command"] = archive ? "archive" : selected is null ? "create" : "update"; r["reason"] = reason; if (!archive) r["fields"] = input ?? throw new AlmanacValueException(false); CenterSafetyContract.ValidateInput(r);
                // The selection is cleared before sending because a completed save makes the
                // stored revisions stale. Callers must read again before another save.
                _selected = null;
                try { return await Send(r, epoch); } catch (AlmanacApiException ex) when (EditableFailure(ex)) { _selected = s; throw; }
            }
            finally { _gate.Release(); }
        }
        /// <summary>
        /// This takes neither the gate nor the selection. The row's ID and revision are sent as
        /// expected values, and before is sent as beforeId.
        /// </summary>
        internal async Task<Newtonsoft.Json.Linq.JObject> HistoryAsync(Newtonsoft.Json.Linq.JObject child, Newtonsoft.Json.Linq.JObject row, long before) { Admin(); var r = Request("center_safety_history"); r["childId"] = child["id"]!.DeepClone(); r["expectedChildRevision"] = child["revision"]!.DeepClone(); r["id"] = row["id"]!.DeepClone(); r["expectedRevision"] = row["revision"]!.DeepClone(); r["beforeId"] = before; return await Send(r, Volatile.Read(ref _epoch)); }
        internal async Task<Newtonsoft.Json.Linq.JObject> StatusAsync(string request) { Admin(); var r = Request("center_safety_status"); r["requestId"] = request; return await Send(r, Volatile.Read(ref _epoch)); }
    }
}
