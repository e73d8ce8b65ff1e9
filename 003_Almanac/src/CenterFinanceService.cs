/*
 * Sends center finance requests to a kindergarten portal API as JSON envelopes and checks the
 * caller's identity and role before building, before sending and after receiving each request.
 * Request builds the envelope with the company, action and expected actor. Send validates the
 * envelope, notes the epoch, awaits the portal and discards the result if Invalidate ran in the
 * meantime. The read methods only add their query fields. SaveAsync ties a save to an earlier
 * preview and throws a contract exception when the records the server returns differ from what
 * that preview showed.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using root;
namespace Almanac;
internal sealed class CenterFinanceService
{
    /// <summary>
    /// user and school are kept as live references that Require reads again, while the readonly
    /// fields below hold their values from construction, so any later change to ID, role or
    /// username fails the check.
    /// </summary>
    private User user;
    private User_Connection school;
    private readonly KindergartenService _api;
    private readonly int _actor;
    private readonly User_Role _role;
    private readonly string _company;
    private readonly string _username;
    private bool _active;
    /// <summary>
    /// Invalidate increments this counter, so a Send that started before the call sees a different
    /// value once its await finishes.
    /// </summary>
    private int _epoch;
    public CenterFinanceService(User user, User_Connection school)
    {
        this.user = user;
        this.school = school;
        _api = new KindergartenService(this.user, this.school);
        _actor = this.user.ID;
        _role = this.school.Role;
        _company = this.school.Company_ID;
        _username = this.user.Username;
        _active = true;
    }
    internal void Invalidate()
    {
        // The flag is never set back to true, so every later Require throws and the instance
        // cannot be used again.
        _active = false;
        Interlocked.Increment(ref _epoch);
    }
    private void Require()
    {
        // Only Manager, Direktor and Owner pass this check, and the username comparison ignores
        // case; any mismatch throws DesktopAccessException before the institution, finance and
        // financial-read checks run.
        if (!_active || user.ID != _actor || school.Role != _role || !string.Equals(user.Username, _username, StringComparison.OrdinalIgnoreCase) || !(_role == User_Role.Manager || _role == User_Role.Direktor || _role == User_Role.Owner))
        {
            throw new DesktopAccessException();
        }
        AlmanacIdentityContract.RequireSameInstitution(_company, school.Company_ID);
        DesktopAccessPolicy.Require(_role, "finance");
        SensitiveDataAccess.Require(_role, "financial", SensitiveDataAccess.Operation.Read);
    }
    private JObject Request(string action)
    {
        Require();
        // The actor and role are sent as expectations so the server can check the same identity
        // the client checked.
        return new JObject { ["companyGuid"] = Almanac.InstitutionId.Read(_company).WireValue, ["action"] = action, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = (int)_role };
    }
    private async Task<JObject> Send(JObject q)
    {
        Require();
        CenterFinanceContract.ValidateInput(q);
        if (q.Value<string>("action") == "center_finance_save")
        {
            // Only the save action needs write permission on top of the read check that every
            // request needs.
            SensitiveDataAccess.Require(_role, "financial", SensitiveDataAccess.Operation.Write);
        }
        // The epoch is read before the await and compared after it, so an Invalidate during the
        // portal call rejects the result.
        int epoch = Volatile.Read(in _epoch);
        JObject result = await _api.PortalAsync(q.Value<string>("action"), q);
        Require();
        if (epoch != Volatile.Read(in _epoch))
        {
            throw new DesktopAccessException();
        }
        return result;
    }
    internal Task<JObject> ReportAsync(string from, string until, long programId = 0, long periodId = 0)
    {
        Require();
        // Reports are narrower than the other reads: a Manager passes Require but is rejected
        // here.
        if (!(_role == User_Role.Direktor || _role == User_Role.Owner))
        {
            throw new DesktopAccessException();
        }
        var q = Request("center_finance_report"); q["from"] = from; q["until"] = until; q["programId"] = programId; q["periodId"] = periodId; return Send(q);
    }
    internal Task<JObject> ExportAsync(string from, string until)
    {
        Require();
        if (!(_role == User_Role.Direktor || _role == User_Role.Owner))
        {
            throw new DesktopAccessException();
        }
        // Export needs its own export permission on top of the role check.
        SensitiveDataAccess.Require(_role, "financial", SensitiveDataAccess.Operation.Export);
        var q = Request("center_finance_export"); q["from"] = from; q["until"] = until; return Send(q);
    }
    /// <summary>The records a staff payout form may link: approved staff rates, or issued staff accruals.</summary>
    internal Task<JObject> ForUpdateAsync(string entity, long before) => PageAsync(entity, entity == "staff_rate" ? "approved" : "issued", before);
    internal Task<JObject> OptionsAsync() => Send(Request("center_finance_options"));
    internal Task<JObject> PageAsync(string entity, string state = "all", long before = 0) { var q = Request("center_finance_page"); q["entity"] = entity; q["state"] = state; q["beforeId"] = before; return Send(q); }
    internal Task<JObject> GetAsync(long id) { var q = Request("center_finance_get"); q["id"] = id; return Send(q); }
    internal Task<JObject> HistoryAsync(long id, long before = 0) { var q = Request("center_finance_history"); q["id"] = id; q["beforeId"] = before; return Send(q); }
    internal Task<JObject> StatusAsync(string request) { var q = Request("center_finance_status"); q["requestId"] = request; return Send(q); }
    /// <summary>
    /// For allocate, reverse, refund, match, unmatch and recover_refund, the field schema is chosen
    /// by command; otherwise it is chosen by entity. For example, ("payment", "refund") is checked
    /// as "refund", and ("payment", "update") is checked as "payment".
    /// </summary>
    internal Task<JObject> PreviewAsync(string entity, string command, JObject fields, long id = 0) { var q = Request("center_finance_preview"); q["entity"] = entity; q["command"] = command; q["id"] = id; q["fields"] = CenterFinanceContract.InputFields(command == "allocate" || command == "reverse" || command == "refund" || command == "match" || command == "unmatch" || command == "recover_refund" ? command : entity, fields); return Send(q); }
    internal async Task<JObject> SaveAsync(JObject preview, string entity, string command, JObject fields, string reason, bool confirmed)
    {
        // The entity and command must match the preview only when the preview carries the preview
        // action; otherwise this check is skipped.
        if (preview.Value<string>("action") == "center_finance_preview" && (preview.Value<string>("entity") != entity || preview.Value<string>("command") != command)) { throw new AlmanacValueException(false); }
        var q = Request("center_finance_save"); var item = preview["item"] as JObject;
        q["expectedCenterFinanceVersion"] = 1;
        // A new GUID is made on every call, so each save has its own request id, which StatusAsync
        // can later query.
        q["requestId"] = Guid.NewGuid().ToString("D");
        q["entity"] = entity; q["command"] = command; q["reason"] = reason; q["confirmed"] = confirmed;
        q["expectedScope"] = preview["sourceScope"].DeepClone();
        // create sends id 0 and revision 0; every other command needs the preview's item and
        // throws AlmanacValueException without it.
        q["id"] = command == "create" ? 0L : (item ?? throw new AlmanacValueException(false)).Value<long>("id"); q["expectedRevision"] = command == "create" ? 0 : item.Value<int>("revision");
        // Only the listed commands send fields, and they must be non-null; commands such as issue
        // and withdraw send none.
        if (command == "create" || command == "update" || command == "refund" || command == "allocate" || command == "reverse" || command == "unmatch" || command == "match" || command == "recover_refund") { q["fields"] = CenterFinanceContract.InputFields(command == "allocate" || command == "reverse" || command == "refund" || command == "match" || command == "unmatch" || command == "recover_refund" ? command : entity, fields ?? throw new AlmanacValueException(false)); }
        var r = await Send(q);
        if (command == "allocate" || command == "reverse" || command == "refund" || command == "match" || command == "unmatch" || command == "recover_refund")
        {
            // For these six commands the server must return the item with exactly the payload that
            // was previewed.
            if (item == null || !JToken.DeepEquals(r["item"]["payload"], item["payload"])) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
            if (command == "allocate" || command == "reverse")
            {
                var charge = preview["proposal"]["charge"]; var changed = r["effects"][0]["item"];
                // The first effect must be the proposal's charge with the same id and payload and
                // a revision one higher; for example, charge id 5 at revision 3 must come back as
                // id 5 at revision 4.
                if (changed.Value<long>("id") != charge.Value<long>("id") || changed.Value<int>("revision") != charge.Value<int>("revision") + 1 || !JToken.DeepEquals(changed["payload"], charge["payload"])) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
            }
            // The refunded amount is compared as a string, so the server must echo the amount in
            // exactly the form that was entered.
            if (command == "refund" && r["effects"][0]["item"]["payload"].Value<string>("amount") != fields.Value<string>("amount")) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
        }
        // When closures and staff entities are issued or withdrawn, only issuedOn and issuedAtUtc
        // may change; those keys are removed from deep clones before the payloads are compared.
        if ((entity == "package_closure" || entity == "contract_closure" || CenterFinanceContract.StaffEntity(entity)) && (command == "issue" || command == "withdraw"))
        {
            var before = (JObject)item["payload"].DeepClone();
            var after = (JObject)r["item"]["payload"].DeepClone();
            before.Remove("issuedOn");
            before.Remove("issuedAtUtc");
            after.Remove("issuedOn");
            after.Remove("issuedAtUtc");
            if (!JToken.DeepEquals(before, after)) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
        }
        // The new recovered total must equal the previewed total plus the entered amount; for
        // example, a preview of 20.00 and an amount of 5.00 must give 25.00.
        if (command == "recover_refund" && CenterFinanceContract.Money(r["balance"].Value<string>("recovered"), true) != CenterFinanceContract.Money(preview["proposal"].Value<string>("recovered"), true) + CenterFinanceContract.Money(fields.Value<string>("amount"), false))
        {
            throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        }
        if (entity == "refund_correction" && (command == "issue" || command == "withdraw") && r["item"].Value<long>("approvedBy") > 0)
        {
            // An issue reads the payment and refund from proposal.source, while a withdraw reads
            // them straight from the proposal.
            JToken source = command == "issue" ? preview["proposal"]["source"] : preview["proposal"];
            foreach (var kind in new[] { "payment", "refund" })
            {
                var before = source[kind];
                // Single throws unless exactly one effect item has this entity.
                var after = System.Linq.Enumerable.Single(System.Linq.Enumerable.Select(System.Linq.Enumerable.OfType<JObject>((JArray)r["effects"]), e => e["item"]), e => e.Value<string>("entity") == kind);
                if (after.Value<long>("id") != before.Value<long>("id") || after.Value<int>("revision") != before.Value<int>("revision") + 1 || !JToken.DeepEquals(after["payload"], before["payload"])) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
            }
        }
        return r;
    }
}
