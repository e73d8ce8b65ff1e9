/*
 * Checks kindergarten daily-attendance server replies and outgoing save requests against a fixed
 * JSON shape, and trims listings down to the keys a staff or guardian view keeps. Validate handles
 * either a portal_save reply or a daily scope listing. Minimize copies a checked listing into
 * whitelisted keys. RequireTarget, RequireRevision and ValidateInput gate a save request against a
 * scope object. Shape faults surface as AlmanacContractException, bad input as
 * AlmanacValueException, and targets outside the scope as KindergartenScopeException.
 */
using System.Globalization;
using Newtonsoft.Json.Linq;

namespace Almanac;

internal static class KindergartenDailyScope {
    /// <summary>
    /// Full field set used for staff rows and for allowed request keys; ParentFields is the same
    /// list without internal_note, so guardian checks and copies never touch that key.
    /// </summary>
    internal static readonly string[] Fields = [
        "status","arrival_time","departure_time","breakfast","snack","lunch","sleep_start","sleep_end",
        "activities","note","internal_note"];
    internal static readonly string[] ParentFields = [
        "status","arrival_time","departure_time","breakfast","snack","lunch","sleep_start","sleep_end",
        "activities","note"];
    internal const string Unavailable = "Доделувањето за избраниот датум не е потврдено. Освежете ги групите и децата пред нов внес.";

    /// <summary>
    /// Accepts only a JSON integer token, parsed with NumberStyles.None so no sign is allowed, and
    /// at least 1, or at least 0 when zero is set. A missing token, a string such as "5", a
    /// negative value or a value beyond long range all throw.
    /// </summary>
    private static long Number(JToken token, bool zero = false) {
        if (token?.Type != JTokenType.Integer || !long.TryParse(token.ToString(), NumberStyles.None, CultureInfo.InvariantCulture, out var value) || value < (zero ? 0 : 1)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        return value;
    }

    /// <summary>
    /// Keys absent from value are skipped rather than written as null, and each kept value is
    /// deep-cloned, so the new object shares no tokens with the input.
    /// </summary>
    private static JObject Pick(JObject value, params string[] keys) => new(keys.Where(k => value[k] != null).Select(k => new JProperty(k, value[k]!.DeepClone())));

    /// <summary>
    /// Turns a JSON array of objects into a map keyed by each row's positive id. More than 10000
    /// rows, a non-object row or a repeated id is rejected.
    /// </summary>
    private static Dictionary<long, JObject> Rows(JObject result, string key) {
        if (result[key] is not JArray array || array.Count > 10000 || array.Any(row => row is not JObject)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        Dictionary<long, JObject> rows = [];
        foreach (JObject row in array.Cast<JObject>()) if (!rows.TryAdd(Number(row["id"]), row)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        return rows;
    }

    internal static void Validate(JObject request, JObject result, bool uncertain) {
        // Every contract failure in this block, including those thrown by Number and Rows with
        // false, is caught below and rethrown with the caller's uncertain flag instead.
        try {
            if (request.Value<string>("action") == "portal_save") {
                Number(result["id"]); Number(result["attendanceId"]);
                // A save must advance the revision by exactly one and echo the requested published
                // flag. For example, a request with revision 3 and published true needs a reply
                // with revision 4 and published true. A request revision of 0 is allowed; reply
                // ids must be positive.
                if (Number(result["revision"]) != Number(request["revision"], true) + 1
                    || result["published"] is not JValue { Type: JTokenType.Boolean, Value: bool published }
                    || request["published"] is not JValue { Type: JTokenType.Boolean, Value: bool requested }
                    || published != requested) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                return;
            }
            if (!AlmanacValues.TryWireDate(request.Value<string>("date"), out _)
                || result["date"] is not JValue { Type: JTokenType.String } date || date.Value<string>() != request.Value<string>("date")
                || result["kind"] is not JValue { Type: JTokenType.String } kind
                || kind.Value<string>() is not ("staff" or "guardian" or "admin")
                || result["canWrite"] is not JValue { Type: JTokenType.Boolean }) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            bool guardian = kind.Value<string>() == "guardian";
            bool hasScope = result["portalScope"] is not null || result["portalScopeVersion"] is not null;
            // Either scope key implies both: the version must be the integer 1 and the scope
            // exactly 64 hex digits.
            if (hasScope && (result["portalScopeVersion"] is not JValue { Type: JTokenType.Integer, Value: 1L } || result["portalScope"] is not JValue { Type: JTokenType.String, Value: string scope } || scope.Length != 64 || !scope.All(Uri.IsHexDigit))) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            if (guardian && (result.Value<int?>("publicPortalVersion") != 1 || result["guardianRightsVersion"] is not JValue { Type: JTokenType.Integer, Value: 1L })) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // Admin listings stop here, so their groups, children and items go unchecked.
            if (kind.Value<string>() == "admin") return;
            if (guardian && result.Value<bool>("canWrite")) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            var groups = Rows(result, "groups");
            var children = Rows(result, "children");
            var items = Rows(result, "items");
            HashSet<long> itemChildren = [];
            foreach (JObject group in groups.Values) if (group["name"] is not (null or JValue { Type: JTokenType.String or JTokenType.Null })) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // Because && binds tighter than ||, the group lookup runs only when groupId is
            // nonzero. Only guardians may have 0, which skips the lookup; for staff, Number
            // already rejects 0. A name or groupName that is not a string fails for every kind.
            foreach (JObject child in children.Values) if (Number(child["groupId"], guardian) != 0 && !groups.ContainsKey(Number(child["groupId"])) || child["name"] is not JValue { Type: JTokenType.String } || child["groupName"] is not JValue { Type: JTokenType.String }) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // For guardians, every listed group must be referenced by at least one child.
            if (guardian && groups.Keys.Any(id => !children.Values.Any(c => Number(c["groupId"], true) == id))) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            foreach (JObject row in items.Values) {
                long childId = Number(row["childId"]);
                // Each item must name a known child, at most once per child, carry a positive
                // groupId and a revision from 1 up to int.MaxValue. For non-guardians, the item's
                // groupId must also match its child's groupId.
                if (!children.TryGetValue(childId, out var child) || !itemChildren.Add(childId) || Number(row["groupId"]) < 1 || !guardian && Number(row["groupId"]) != Number(child["groupId"])
                    || Number(row["revision"]) > int.MaxValue || row["published"] is not JValue { Type: JTokenType.Boolean }
                    || row["fields"] is not JObject fields) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                if (guardian && row.Value<bool>("published") is false) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                // Only the listed field names are checked, and a present value must be a string of
                // at most 4000 characters. Unlisted keys are left alone here and dropped later by
                // Minimize.
                foreach (string field in guardian ? ParentFields : Fields) if (fields[field] is JToken value && (value.Type != JTokenType.String || value.Value<string>()!.Length > 4000)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            }
        } catch (AlmanacContractException) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
    }

    internal static JObject Minimize(JObject result) {
        // Any kind other than staff or guardian, including admin, comes back as a full deep copy.
        if (result.Value<string>("kind") is not ("staff" or "guardian")) return (JObject)result.DeepClone();
        bool guardian = result.Value<string>("kind") == "guardian";
        if (guardian && (result.Value<int?>("publicPortalVersion") != 1 || result["guardianRightsVersion"] is not JValue { Type: JTokenType.Integer, Value: 1L })) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        JObject value = Pick(result, "kindergartenPortalVersion", "publicPortalVersion", "guardianRightsVersion", "kind", "date", "canWrite", "portalScopeVersion", "portalScope");
        // These casts rely on groups, children and items being arrays of objects, as Validate
        // checks; otherwise they throw.
        value["groups"] = new JArray(((JArray)result["groups"]!).Cast<JObject>().Select(r => Pick(r, "id", "name")));
        value["children"] = new JArray(((JArray)result["children"]!).Cast<JObject>().Select(r => Pick(r, "id", "name", "groupId", "groupName")));
        value["items"] = new JArray(((JArray)result["items"]!).Cast<JObject>().Select(r => {
            // Guardian items lose id, groupId and revision and keep only childId, published and
            // the parent fields.
            JObject item = guardian ? Pick(r, "childId", "published") : Pick(r, "id", "childId", "groupId", "revision", "published");
            item["fields"] = Pick((JObject)r["fields"]!, guardian ? ParentFields : Fields); return item;
        }));
        return value;
    }

    /// <summary>
    /// Passes only when the scope is writable, has the request's date, and lists a child whose id
    /// and groupId both match the request. A null scope or a missing children array fails.
    /// </summary>
    internal static void RequireTarget(JObject? scope, JObject request) { if (scope?.Value<bool?>("canWrite") != true || scope.Value<string>("date") != request.Value<string>("date") || !((scope["children"] as JArray ?? []).OfType<JObject>().Any(c => c.Value<long>("id") == request.Value<long>("childId") && c.Value<long>("groupId") == request.Value<long>("groupId")))) throw new KindergartenScopeException(); }
    /// <summary>
    /// A missing item counts as revision 0, so the first save for a child must send 0.
    /// SingleOrDefault relies on Validate allowing one item per child. A stale revision raises an
    /// edit conflict; an item in another group raises the scope error.
    /// </summary>
    internal static void RequireRevision(JObject scope, JObject request) { var item = ((JArray)scope["items"]!).OfType<JObject>().SingleOrDefault(r => r.Value<long>("childId") == request.Value<long>("childId")); if (item is not null && item.Value<long>("groupId") != request.Value<long>("groupId")) throw new KindergartenScopeException(); if ((item?.Value<int>("revision") ?? 0) != request.Value<int>("revision")) throw new AlmanacEditConflictException("client-daily-revision-conflict"); }
    internal static void ValidateInput(JObject request) {
        // Contract failures from Number are turned into the same AlmanacValueException as the
        // checks themselves.
        try {
            _ = Number(request["childId"]); _ = Number(request["groupId"]);
            // Keeping revision below int.MaxValue lets the expected reply revision, request plus
            // one, stay within the cap Validate puts on item revisions.
            if (Number(request["revision"], true) >= int.MaxValue || request["published"] is not JValue { Type: JTokenType.Boolean } || request["requestId"] is not JValue { Type: JTokenType.String } || !Guid.TryParse(request.Value<string>("requestId"), out var requestId) || requestId == Guid.Empty) throw new AlmanacValueException(false);
        } catch (AlmanacContractException) { throw new AlmanacValueException(false); }
        // Field names are matched case-sensitively against the full list, so internal_note may be
        // sent, and every value must be a string of at most 4000 characters.
        if (request["fields"] is not JObject fields || fields.Properties().Any(p => !Fields.Contains(p.Name, StringComparer.Ordinal) || p.Value.Type != JTokenType.String || p.Value.Value<string>()!.Length > 4000)) throw new AlmanacValueException(false);
        AlmanacValueContract.ValidateRequest("almanac.kindergarten", request);
    }
}

/// <summary>
/// Carries the fixed code client-daily-scope and the Unavailable message.
/// </summary>
internal sealed class KindergartenScopeException() : AlmanacApiException("client-daily-scope", KindergartenDailyScope.Unavailable, false);
