/*
 * Manages one user's access to one school: it lists join requests and members, and approves,
 * rejects, changes roles or revokes through the "almanac.access" call. ReadAsync fetches a page
 * and keeps a deep copy as the cached scope. ChangeAsync needs that scope: it finds the selected
 * row there by id and version, checks its permission flags, sends the change and then drops the
 * scope, so every change must follow a fresh read. A semaphore lets only one read or change run at
 * a time. An epoch counter lets a read notice that a newer invalidation overtook it.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac
{
    internal sealed class InstitutionAccessService
    {
        private User _user;
        private User_Connection _school;
        /// <summary>
        /// These are captured at construction; Require compares the live connection against them,
        /// so a later change of role or username makes every call throw.
        /// </summary>
        private readonly string _company, _username;
        private readonly User_Role _role;
        private readonly SemaphoreSlim _gate;
        /// <summary>
        /// Holds a copy of the last accepted list response; null means a read is needed before any
        /// change.
        /// </summary>
        private JObject? _scope;
        private int _epoch;

        public InstitutionAccessService(User user, User_Connection school)
        {
            _user = user;
            _school = school;
            _company = _school.Company_ID;
            _username = _user.Username;
            _role = _school.Role;
            _gate = new(1, 1);
        }

        /// <summary>
        /// Bumping the epoch makes any read that captured an earlier value fail its check after the
        /// response arrives.
        /// </summary>
        internal void Invalidate() { _ = Interlocked.Increment(ref _epoch); _scope = null; }
        private void Require()
        {
            DesktopAccessPolicy.Require(_school.Role, "governance");
            AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
            if (_school.Role != _role || !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase)) throw new DesktopAccessException();
        }

        internal async Task<JObject> ReadAsync(string kind, string state, int page)
        {
            Require();
            // Invalidating before taking the epoch means that if a newer read starts while this
            // one waits or runs, this one throws instead of storing its older result.
            Invalidate();
            var epoch = Volatile.Read(ref _epoch);
            await _gate.WaitAsync();
            try
            {
                var data = await AlmanacApiClient.SendAsync(_user, "almanac.access", new { companyGuid = InstitutionId.Read(_company).WireValue, action = "list", kind, state, page });
                // This is checked again because the connection's role or user may have changed
                // while the request was awaited.
                Require();
                if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
                if (data.Value<int>("actorRole") != (int)_role) throw new DesktopAccessException();
                // A deep copy is stored so that changes the caller makes to the returned object do
                // not alter the scope.
                _scope = (JObject)data.DeepClone();
                return data;
            }
            finally { _ = _gate.Release(); }
        }

        internal async Task<JObject> ChangeAsync(string action, JObject selected, int? role)
        {
            Require();
            await _gate.WaitAsync();
            try
            {
                var scope = _scope ?? throw new AlmanacEditConflictException("client-school-refresh-required");
                // The row must match both id and version; a row edited since the read gives an
                // edit conflict, and SingleOrDefault throws if more than one row matches.
                var row = ((JArray)scope["items"])!.OfType<JObject>().SingleOrDefault(r => r.Value<long>("id") == selected.Value<long>("id") && r.Value<string>("version") == selected.Value<string>("version")) ?? throw new AlmanacEditConflictException("client-school-edit-conflict");
                // An unknown action maps to an empty field name, so the flag check below never
                // reads true and access is denied.
                var field = action is "approve" ? "canApprove" : action is "reject" ? "canReject" : action is "role" ? "canChangeRole" : action is "revoke" ? "canRevoke" : "";
                // This also refuses an action on the actor's own entry.
                if (!scope.Value<bool>("canWrite") || row.Value<bool?>(field) != true || row.Value<int>("userId") == scope.Value<int>("actorUserId")) throw new DesktopAccessException();
                // A missing role becomes 0 through GetValueOrDefault and must still be in the
                // assignable list; a role change to the row's current role is rejected.
                if ((action is "approve" or "role") && (!((JArray)scope["assignableRoles"])!.Values<int>().Contains(role.GetValueOrDefault()) || (action == "role" && row.Value<int>("role") == role))) throw new AlmanacValueException(false);
                var data = new JObject { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["action"] = action, ["kind"] = scope["kind"]!.DeepClone(), ["state"] = "all", ["page"] = 0, ["targetId"] = row["id"]!.DeepClone(), ["expectedVersion"] = row["version"]!.DeepClone(), ["expectedActorUserId"] = scope["actorUserId"]!.DeepClone(), ["expectedActorRole"] = (int)_role };
                if (role is not null) data["role"] = role;
                // The scope is cleared before sending, and the finally block invalidates again, so
                // even a failed send forces a new read.
                _scope = null;
                return await AlmanacApiClient.SendAsync(_user, "almanac.access", data);
            }
            finally { Invalidate(); _ = _gate.Release(); }
        }

        /// <summary>
        /// Accepts only a JSON integer token from 1 to maximum: for example 0, or the string "5",
        /// throws.
        /// </summary>
        private static long Integer(JToken? token, long maximum = long.MaxValue) => token?.Type != JTokenType.Integer || !long.TryParse(token.ToString(), out var value) || value is < 1 || value > maximum ? throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false) : value;
        /// <summary>
        /// Each role may assign only the roles below it, so Manager gets Teacher, Student and
        /// Parent, and any other role gets an empty list.
        /// </summary>
        internal static int[] Assignable(int role) => role switch { (int)User_Role.Owner => [(int)User_Role.Direktor, (int)User_Role.Manager, (int)User_Role.Teacher, (int)User_Role.Student, (int)User_Role.Parent], (int)User_Role.Direktor => [(int)User_Role.Manager, (int)User_Role.Teacher, (int)User_Role.Student, (int)User_Role.Parent], (int)User_Role.Manager => [(int)User_Role.Teacher, (int)User_Role.Student, (int)User_Role.Parent], _ => [] };
        internal static void ValidateInput(JObject data)
        {
            InstitutionId.Read(data.Value<string>("companyGuid"));
            var action = data.Value<string>("action");
            var kind = data.Value<string>("kind");
            // The state must belong to the kind's own set, and page must be an integer from 0 to
            // 100000.
            if (kind is not ("requests" or "members") || action is not ("list" or "approve" or "reject" or "role" or "revoke") || !(kind == "requests" ? new[] { "pending", "approved", "rejected", "all" } : new[] { "active", "revoked", "all" }).Contains(data.Value<string>("state")) || data["page"]?.Type != JTokenType.Integer || data.Value<int>("page") is < 0 or > 100000) throw new AlmanacValueException(false);
            if (action == "list") return;
            try
            {
                Integer(data["targetId"]);
                Integer(data["expectedActorUserId"], int.MaxValue);
                // The actor role is capped at Manager's value and must have a non-empty assignable
                // list; contract errors from Integer are rethrown as value errors.
                if (Assignable(checked((int)Integer(data["expectedActorRole"], (int)User_Role.Manager))).Length == 0) throw new AlmanacValueException(false);
            }
            catch (AlmanacContractException) { throw new AlmanacValueException(false); }
            // Approve and reject apply only to requests, and role and revoke apply only to
            // members.
            if (!Version(data["expectedVersion"]) || (action is "approve" or "reject" && kind != "requests") || (action is "role" or "revoke" && kind != "members")) throw new AlmanacValueException(false);
            if ((action is "approve" or "role") && (data["role"]?.Type != JTokenType.Integer || !Assignable(data.Value<int>("expectedActorRole")).Contains(data.Value<int?>("role")!.Value))) throw new AlmanacValueException(false);
        }
        /// <summary>
        /// A version is a 64-character string in which every character is a hex digit of either
        /// case.
        /// </summary>
        private static bool Version(JToken? token) => token?.Type == JTokenType.String && token.Value<string>() is { Length: 64 } value && value.All(Uri.IsHexDigit);
        internal static void RequireCompatible(bool condition)
        {
            if (!condition) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        }
    }
}
