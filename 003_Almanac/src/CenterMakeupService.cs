/*
 * Builds and sends portal requests for center makeup actions. Each action method starts a request
 * through Request, adds its own fields, and passes it to Send, which re-checks access before and
 * after the awaited portal call. Send also rejects the reply if Invalidate ran during the call.
 * The user and connection values captured at construction are compared with the live objects on
 * every check. SaveAsync builds its request from a preview returned by PlanAsync. TargetsAsync
 * reads terms itself and filters them locally.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac
{
    internal sealed class CenterMakeupService
    {
        /// <summary>
        /// The user and connection objects stay live, while the fields below hold copies taken at
        /// construction that Require compares against them.
        /// </summary>
        private User _user; private User_Connection _school;
        private readonly KindergartenService _api;
        private readonly int _actor;
        private readonly User_Role _role;
        private readonly string _company;
        private readonly string _username;
        private bool _active;
        /// <summary>
        /// Invalidate raises this counter, and Send and TargetsAsync compare its value from before
        /// and after their await.
        /// </summary>
        private int _epoch;

        public CenterMakeupService(User user, User_Connection school)
        {
            _user = user;
            _school = school;
            _api = new KindergartenService(_user, _school);
            _actor = _user.ID;
            _role = _school.Role;
            _company = _school.Company_ID;
            _username = _user.Username;
            _active = true;
        }

        /// <summary>
        /// After this call, every later Require throws, and any call already awaiting throws once
        /// it resumes.
        /// </summary>
        internal void Invalidate()
        {
            _active = false;
            Interlocked.Increment(ref _epoch);
        }

        private void Require()
        {
            // Throws if the service was invalidated, if the user ID, role or username
            // (case-insensitive) differs from construction, or if the role is not Owner, Direktor
            // or Manager.
            if (!_active || _user.ID != _actor || _school.Role != _role ||
                !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase) ||
                _role is not (User_Role.Owner or User_Role.Direktor or User_Role.Manager))
                throw new DesktopAccessException();
            AlmanacIdentityContract.RequireSameInstitution(_company, _school.Company_ID);
            DesktopAccessPolicy.Require(_role, "governance");
        }

        private JObject Request(string action)
        {
            Require();
            return new JObject
            {
                ["companyGuid"] = InstitutionId.Read(_company).WireValue,
                ["action"] = action,
                ["expectedActorUserId"] = _actor,
                ["expectedActorRole"] = (int)_role
            };
        }

        /// <summary>
        /// The query's own action string is sent as the portal action, so the action set by Request
        /// and the request body cannot differ.
        /// </summary>
        private async Task<JObject> Send(JObject q)
        {
            Require();
            var epoch = Volatile.Read(ref _epoch);
            var c = await _api.PortalAsync(q.Value<string>("action"), q);
            Require();
            // For example, if the counter read 3 before the await and Invalidate raised it to 4
            // during it, the reply is discarded and the call throws.
            if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
            return c;
        }

        internal Task<JObject> OptionsAsync(int page, bool all = false)
        {
            var q = Request("center_makeup_options");
            q["page"] = page;
            // The default sends "pending", and all = true sends "all".
            q["state"] = all ? "all" : "pending";
            return Send(q);
        }

        internal Task<JObject> SourceAsync(long source)
        {
            var q = Request("center_makeup_source");
            q["sourceEventId"] = source;
            return Send(q);
        }

        internal Task<JObject> HistoryAsync(long source, long before = 0)
        {
            var q = Request("center_makeup_history");
            q["sourceEventId"] = source;
            // A before value of 0 is sent as is.
            q["beforeId"] = before;
            return Send(q);
        }

        internal Task<JObject> StatusAsync(string id)
        {
            var q = Request("center_makeup_status");
            q["requestId"] = id;
            return Send(q);
        }

        internal Task<JObject> PlanAsync(long source, long target, IEnumerable<long> bookings)
        {
            var q = Request("center_makeup_plan");
            q["sourceEventId"] = source;
            q["targetTermId"] = target;
            // Booking IDs are sorted ascending, so {5, 2} and {2, 5} both send [2, 5].
            q["sourceBookingIds"] = new JArray(bookings.Order());
            return Send(q);
        }

        internal Task<JObject> SaveAsync(JObject preview, string reason)
        {
            // A preview without a "plan" object throws before any access check or request is
            // built.
            var plan = preview["plan"] as JObject ?? throw new AlmanacValueException(false);
            var q = Request("center_makeup_save");
            q["sourceEventId"] = plan["sourceEventId"].DeepClone();
            q["targetTermId"] = plan["target"]["id"].DeepClone();
            // Booking IDs come from the plan's selected entries and are sorted as in PlanAsync,
            // and entries that are not objects are skipped.
            q["sourceBookingIds"] = new JArray(((JArray)plan["selected"]).OfType<JObject>()
                .Select(b => b["booking"].Value<long>("id")).Order());
            q["expectedAffectedCount"] = plan["affectedCount"].DeepClone();
            q["expectedPlanHash"] = preview["planHash"].DeepClone();
            q["expectedCenterMakeupVersion"] = 1;
            // Each call gets a fresh request ID, so a retried save carries a new one.
            q["requestId"] = Guid.NewGuid().ToString("D");
            q["reason"] = reason;
            // Validation runs on the complete request before anything is sent.
            CenterMakeupContract.ValidateInput(q);
            return Send(q);
        }

        internal async Task<List<JObject>> TargetsAsync(JObject source)
        {
            Require();
            var epoch = Volatile.Read(ref _epoch);
            var fields = source["sourceTerm"]["fields"];
            // Reads every ec_terms row for the source term's year, or for an empty year if the
            // field is missing.
            var rows = await _api.ReadAllAsync("ec_terms", fields.Value<string>("year") ?? "", "");
            Require();
            if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
            // Throws if the source term's program_id is missing or not an integer.
            var program = long.Parse(fields.Value<string>("program_id"), NumberStyles.Integer,
                CultureInfo.InvariantCulture);
            // Keeps draft, scheduled rows of the same program whose date parses and is today or
            // later, ordered by the date string and then the start_time string.
            return rows.Where(r => r.Value<string>("state") == "draft" &&
                    r["fields"].Value<string>("status") == "scheduled" &&
                    long.TryParse(r["fields"].Value<string>("program_id"), NumberStyles.Integer,
                        CultureInfo.InvariantCulture, out var row) && row == program &&
                    AlmanacValues.TryWireDate(r["fields"].Value<string>("date") ?? "", out var date) &&
                    date >= AlmanacValues.Today)
                .OrderBy(r => r["fields"].Value<string>("date"))
                .ThenBy(r => r["fields"].Value<string>("start_time")).ToList();
        }
    }
}
