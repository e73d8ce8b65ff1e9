/*
 * Gives the desktop client guarded access to the center finance location actions on the portal.
 * The contract class names the actions handled here and forwards checks to CenterFinanceContract.
 * Each service call builds its request with Request, which stamps the captured institution, user
 * and role. Send then validates the input and re-checks access before and after the network call,
 * dropping any reply that arrives after Invalidate. SaveAsync builds its request from an earlier
 * preview and checks that the saved item's source still matches it.
 */
using Newtonsoft.Json.Linq;

namespace Almanac
{
    internal static class CenterFinanceLocationContract
    {
        internal static readonly string[] Reads = { "center_finance_location_sources", "center_finance_location_page", "center_finance_location_preview", "center_finance_location_get", "center_finance_location_history", "center_finance_location_status", "center_finance_location_report" };
        /// <summary>
        /// Seven read actions plus the single write action, center_finance_location_save, count as
        /// handled.
        /// </summary>
        internal static bool Handles(JObject q) => Array.Exists(Reads, a => a == q.Value<string>("action")) || q.Value<string>("action") == "center_finance_location_save";
        internal static void ValidateInput(JObject q) => CenterFinanceContract.LocationInput(q);
        internal static JObject Validate(JObject q, JObject r, bool uncertain) => CenterFinanceContract.LocationValidate(q, r, uncertain);
    }

    internal sealed class CenterFinanceLocationService
    {
        private global::root.User _user;
        private global::root.User_Connection _school;
        private readonly KindergartenService _api;
        private readonly int _actor;
        private readonly global::root.User_Role _role;
        private readonly string _company, _username;
        /// <summary>
        /// The captured values above are compared against the live user and connection objects on
        /// every call; Invalidate clears _active and advances _epoch.
        /// </summary>
        private bool _active;
        private int _epoch;
        public CenterFinanceLocationService(global::root.User user, global::root.User_Connection school)
        {
            _user = user; _school = school; _api = new KindergartenService(_user, _school); _actor = _user.ID; _role = _school.Role; _company = _school.Company_ID; _username = _user.Username; _active = true;
        }
        /// <summary>
        /// Incrementing _epoch lets a request already awaiting the portal see that it was
        /// invalidated.
        /// </summary>
        internal void Invalidate() { _active = false; Interlocked.Increment(ref _epoch); }
        private void Require()
        {
            // Any change of user, role or username, or a role other than Owner or Direktor,
            // stops the call.
            if (!_active || _user.ID != _actor || _school.Role != _role || !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase) || _role is not (global::root.User_Role.Owner or global::root.User_Role.Direktor)) throw new DesktopAccessException();
            // After the identity checks, the connection's company must still be the institution
            // captured at construction, and the role must hold finance and financial read access.
            AlmanacIdentityContract.RequireSameInstitution(_company, _school.Company_ID);
            DesktopAccessPolicy.Require(_role, "finance"); SensitiveDataAccess.Require(_role, "financial", SensitiveDataAccess.Operation.Read);
        }
        private JObject Request(string action) { Require(); return new JObject { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["action"] = action, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)_role }; }
        /// <summary>
        /// The epoch is read before the await and compared after it, and Require runs on both
        /// sides. A reply is therefore thrown away if access changed or Invalidate ran during the
        /// call. Saves also need financial write access.
        /// </summary>
        private async Task<JObject> Send(JObject q) { Require(); CenterFinanceLocationContract.ValidateInput(q); if (q.Value<string>("action") == "center_finance_location_save") SensitiveDataAccess.Require(_role, "financial", SensitiveDataAccess.Operation.Write); var epoch = Volatile.Read(ref _epoch); var r = await _api.PortalAsync(q.Value<string>("action")!, q); Require(); if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException(); return r; }
        internal Task<JObject> SourcesAsync(long before = 0) { var q = Request("center_finance_location_sources"); q["beforeId"] = before; return Send(q); }
        internal Task<JObject> PageAsync(long before = 0) { var q = Request("center_finance_location_page"); q["beforeId"] = before; return Send(q); }
        internal Task<JObject> GetAsync(long id) { var q = Request("center_finance_location_get"); q["id"] = id; return Send(q); }
        internal Task<JObject> HistoryAsync(long id, long before = 0) { var q = Request("center_finance_location_history"); q["id"] = id; q["beforeId"] = before; return Send(q); }
        internal Task<JObject> PreviewAsync(JObject fields) { var q = Request("center_finance_location_preview"); q["fields"] = CenterFinanceContract.LocationFields(fields); return Send(q); }
        internal Task<JObject> StatusAsync(string request) { var q = Request("center_finance_location_status"); q["requestId"] = request; return Send(q); }
        internal Task<JObject> ReportAsync(string from, string until, long program = 0, long period = 0, long location = 0)
        {
            var q = Request("center_finance_location_report"); q["from"] = from; q["until"] = until; q["programId"] = program; q["periodId"] = period; q["locationId"] = location; return Send(q);
        }
        internal async Task<JObject> SaveAsync(JObject preview, string command, string reason, bool confirmed)
        {
            // Each save gets a fresh request id. Approve sends id 0, revision 0 and the preview's
            // fields, while other commands target the previewed item's id and revision.
            var q = Request("center_finance_location_save"); q["requestId"] = Guid.NewGuid().ToString("D"); q["expectedCenterFinanceLocationVersion"] = 1; q["command"] = command; q["reason"] = reason; q["confirmed"] = confirmed; q["expectedScope"] = preview["sourceScope"].DeepClone(); q["id"] = command == "approve" ? 0 : preview["item"].Value<long>("id"); q["expectedRevision"] = command == "approve" ? 0 : preview["item"].Value<int>("revision"); if (command == "approve") q["fields"] = preview["fields"].DeepClone();
            // The returned item's source must deep-equal the preview's source for approve, or the
            // previewed item's source otherwise; any difference raises a contract exception.
            var r = await Send(q); var source = command == "approve" ? preview["source"] : preview["item"]["source"]; if (!JToken.DeepEquals(r["item"]["source"], source)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            return r;
        }
    }
}
