/*
 * Sends the server's center resource portal actions (asset lists, terms, reservations, single
 * rows, history, request status and saves) for one user on one school connection. The constructor
 * snapshots the user ID, username, role and company. Each action builds its JSON through Request,
 * which checks that snapshot and stamps the expected actor, role and company into the body, then
 * goes out through Send. Send checks again before and after the awaited call and compares an epoch
 * counter, so a response arriving after Invalidate ends in DesktopAccessException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

// Binds one desktop workspace to the server-owned user/school/role identity.
sealed class CenterResourceService
{
    private readonly root.User _user;
    private readonly root.User_Connection _school;
    private readonly KindergartenService _api;
    /// <summary>
    /// Snapshot values that Require compares against the live user and connection on every call.
    /// </summary>
    private readonly int _actor;
    private readonly root.User_Role _role;
    private readonly string _company;
    private readonly string _username;
    private bool _active;
    /// <summary>
    /// Bumped by Invalidate; Send captures it before awaiting to detect an invalidation that
    /// happened while waiting.
    /// </summary>
    private int _epoch;

    public CenterResourceService(root.User user, root.User_Connection school)
    {
        _user     = user;
        _school   = school;
        _api      = new KindergartenService(_user, _school);
        _actor    = _user.ID;
        _role     = _school.Role;
        _company  = _school.Company_ID;
        _username = _user.Username;
        _active   = true;
    }

    /// <summary>
    /// Nothing here sets _active back to true, so an invalidated instance rejects every later call.
    /// </summary>
    internal void Invalidate()
    {
        _active = false;
        Interlocked.Increment(ref _epoch);
    }

    private void Require()
    {
        // Every call compares the live user and connection against the snapshot taken at
        // construction; any drift, or a role outside Owner, Direktor and Manager, ends the
        // session.
        if (!_active
            || _user.ID != _actor
            || _school.Role != _role
            || !string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase)
            || (_role != root.User_Role.Owner && _role != root.User_Role.Direktor && _role != root.User_Role.Manager))
        {
            throw new DesktopAccessException();
        };

        AlmanacIdentityContract.RequireSameInstitution(_company, _school.Company_ID);
        // Beyond the three roles allowed above, the role must also pass the shared policy for the
        // governance area.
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

    private async Task<JObject> Send(JObject request)
    {
        Require();
        // If Invalidate runs during the network call, the counter moves and the check below throws
        // even though a result came back.
        var epoch = Volatile.Read(ref _epoch);
        var result = await _api.PortalAsync(request.Value<string>("action")!, request);
        Require();
        if (epoch != Volatile.Read(ref _epoch)) throw new DesktopAccessException();
        return result;
    }

    internal Task<JObject> AssetsAsync(int page, string kind = "all",
        long location = 0, string state = "all")
    {
        var request = Request("center_resource_assets");
        request["page"] = page;
        request["kind"] = kind;
        request["locationId"] = location;
        request["state"] = state;
        return Send(request);
    }


    // Fetches every page of active assets, up to a fixed page cap.
    internal async Task<List<JObject>> AllAssetsAsync()
    {
        var items = new List<JObject>();
        // Pages run from 0 to 199; if page 1 reports hasMore false, items from pages 0 and 1 are
        // returned. A server still reporting more after page 199 reaches the throw below.
        for (var page = 0; page < 200; page++)
        {
            var result = await AssetsAsync(page, "all", 0, "active");
            items.AddRange(((JArray)result["items"]!).OfType<JObject>());
            if (!result.Value<bool>("hasMore")) return items;
        }

        throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
    }

    internal Task<JObject> TermsAsync(string? date, int page = 0)
    {
        var request = Request("center_resource_terms");
        request["date"] = date;
        request["page"] = page;
        return Send(request);
    }

    internal Task<JObject> ReservationsAsync(string? date, int page = 0,
        long location = 0)
    {
        var request = Request("center_resource_reservations");
        request["date"] = date;
        request["page"] = page;
        request["locationId"] = location;
        return Send(request);
    }

    internal Task<JObject> GetAsync(string entity, long id)
    {
        var request = Request("center_resource_get");
        request["entity"] = entity;
        request["id"] = id;
        return Send(request);
    }

    internal Task<JObject> HistoryAsync(string entity, JObject row, long before = 0)
    {
        var request = Request("center_resource_history");
        request["entity"]           = entity;
        // The row must carry both id and revision, because a missing key makes DeepClone fail on
        // null.
        request["id"]               = row["id"]!.DeepClone();
        request["expectedRevision"] = row["revision"]!.DeepClone();
        request["beforeId"]         = before;
        return Send(request);
    }

    internal Task<JObject> StatusAsync(string request)
    {
        var value = Request("center_resource_status");
        value["requestId"] = request;
        return Send(value);
    }

    internal async Task<JObject> SaveAsync(string entity, JObject? row,
        JObject? fields, string reason, string? terminal = null)
    {
        Require();
        // The copies keep later caller edits to row or fields out of the request being built.
        var selected = row?.DeepClone() as JObject;
        var values = fields?.DeepClone();
        if (selected is not null)
        {
            // Rechecks the stored row: if it is not writable, or its revision differs (say 5
            // stored against 4 selected), the save stops with revision-conflict before anything is
            // sent.
            var current = await GetAsync(entity, selected.Value<long>("id"));
            if (!current.Value<bool>("canWrite")
                || current["item"]!.Value<long>("revision")
                    != selected.Value<long>("revision"))
            {
                throw new AlmanacEditConflictException("revision-conflict");
            }
        }
        var request = Request("center_resource_save");
        request["expectedCenterResourceVersion"] = 1;
        // A new GUID is made per call; StatusAsync sends a requestId under the same key.
        request["requestId"] = Guid.NewGuid().ToString("D");
        request["entity"]    = entity;
        // With no row this is a create, so id and expected revision both go out as 0.
        request["id"]        = selected?["id"]?.DeepClone() ?? new JValue(0L);
        request["expectedRevision"] = selected?["revision"]?.DeepClone() ?? new JValue(0L);
        // A terminal command replaces create or update and is sent without fields; otherwise
        // missing fields throw AlmanacValueException below.
        request["command"]   =
            terminal ?? (selected is null ? "create" : "update");
        request["reason"]    = reason;
        if (terminal is null)
            request["fields"] = values ?? throw new AlmanacValueException(false);
        CenterResourceContract.ValidateInput(request);
        return await Send(request);
    }

    internal static bool EditableFailure(Exception ex)
    {
        // Only value errors, and API errors that are not Uncertain and carry one of these three
        // codes, return true; uncertain API failures return false.
        return ex is AlmanacValueException
            || (ex is AlmanacApiException api && !api.Uncertain
                && api.Code is "center-resource-fields" or "center-resource-time"
                    or "center-resource-size");
    }
}
