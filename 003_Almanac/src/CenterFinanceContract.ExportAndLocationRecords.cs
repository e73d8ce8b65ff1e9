/*
 * Validates kindergarten center-finance transport objects against the request that produced them:
 * credit-note receipts, journal exports with their CSV and control totals, and location
 * approve/withdraw requests and receipts. Every check goes through Check, which throws
 * AlmanacValueException on the first failed condition, so a method either completes or throws.
 * Responses are compared against their query for date window, actor, request id and request hash.
 * Returned objects are built from deep clones or fresh JObjects rather than handed back from the
 * raw response. For locations, LocationInput validates the outgoing query, and LocationReceipt
 * validates the reply through LocationHeader and LocationItem, which in turn uses LocationFields
 * and LocationSource.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;
using root;

namespace Almanac;

/// <summary>Kindergarten center-finance UI transport contracts at version 1.</summary>
internal static partial class CenterFinanceContract
{
    /// <summary>Require a credited head after an executed issue or cancel.</summary>
    private static void CreditReceipt(JObject r, JObject item, JArray effects)
    {
        var command = r.Value<string>("command");
        // Only Owner or Direktor may act, and the item's final state follows the command: "issue"
        // needs "issued", any other command needs "cancelled"; details must be an object before
        // the cast below.
        Check(r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor
            && item.Value<string>("state") == (command == "issue" ? "issued" : "cancelled")
            && r["details"] is JObject);
        var d = (JObject)r["details"]!;
        // details must name this very credit note and the invoice id stored in its payload input.
        Check(N(d, "creditNoteId", 1, long.MaxValue) == item.Value<long>("id")
            && N(d, "invoiceId", 1, long.MaxValue) == item["payload"]!["input"]!.Value<long>("invoiceId"));
        var source = (JObject)item["payload"]!["source"]!;
        // The heads are the invoice snapshot followed by each object in source.charges; non-object
        // entries in charges are skipped.
        var heads = new List<JObject> { (JObject)source["invoice"]! };
        heads.AddRange(((JArray)source["charges"]!).OfType<JObject>());
        // Equal counts plus the uniqueness of involved ids below mean each head gets exactly one
        // effect, with none left over.
        Check(effects.Count == heads.Count);
        var involved = new HashSet<long>();
        var credited = new HashSet<long>();
        foreach (JToken token in effects)
        {
            Check(token is JObject && credited.Add(N((JObject)token, "eventId", 1, long.MaxValue)));
            var effect = (JObject)token["item"]!;
            // SingleOrDefault throws InvalidOperationException instead of returning null if two
            // heads share an id.
            var before = heads.SingleOrDefault(o => o.Value<long>("id") == effect.Value<long>("id"));
            // An effect keeps its head's entity and payload, stays "issued", and advances revision
            // by one on issue or two otherwise; a head at revision 3 must show 4 after issue and 5
            // after cancel.
            Check(before is not null && involved.Add(effect.Value<long>("id"))
                && effect.Value<string>("entity") == before.Value<string>("entity")
                && effect.Value<string>("state") == "issued"
                && effect.Value<int>("revision") == before.Value<int>("revision") + (command == "issue" ? 1 : 2)
                && JToken.DeepEquals(effect["payload"], before["payload"]));
        }
    }

    internal static void ExportRange(string from, string until)
    {
        // The strings are wrapped in a JObject so the shared Date check (a string of at most ten
        // characters that is a valid wire date) can validate them.
        var q = new JObject { ["from"] = from, ["until"] = until };
        var first = DateOnly.ParseExact(Date(q, "from"), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
        var last = DateOnly.ParseExact(Date(q, "until"), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
        // A DayNumber difference of at most 365 is allowed, so from and until exactly 365 days
        // apart pass; keeping until below DateOnly.MaxValue means adding one day to it, as Export
        // does, cannot overflow.
        Check(first <= last && last != DateOnly.MaxValue && last.DayNumber - first.DayNumber <= 365);
    }

    private static string ExportCell(string text)
    {
        var trimmed = text.TrimStart();
        // A leading apostrophe makes spreadsheet programs show the cell as text instead of
        // evaluating it; " =SUM(A1)" trims to start with '=' and becomes "' =SUM(A1)".
        if (trimmed.Length > 0 && "=+-@\t\r\n".Contains(trimmed[0]) ||
            (text.Length > 0 && "\t\r\n".Contains(text[0]))) text = "'" + text;
        // Every cell is quoted and inner quotes are doubled, so a"b is written as "a""b".
        return "\"" + text.Replace("\"", "\"\"") + "\"";
    }

    internal static string ExportCsv(JArray rows)
    {
        // The header is unquoted, cells follow ExportColumns order, and lines end with LF only;
        // non-object rows are skipped, and each row must hold every column, which Export ensures
        // with Exact.
        var text = new System.Text.StringBuilder(string.Join(',', ExportColumns) + "\n");
        foreach (JObject row in rows.OfType<JObject>())
            text.Append(string.Join(',', ExportColumns.Select(k => ExportCell(row[k]!.ToString())))).Append('\n');
        return text.ToString();
    }

    private static JObject Export(JObject q, JObject r, JObject result)
    {
        // The header must echo the query's window and carry the fixed format and time zone, and
        // only Owner or Direktor may export.
        Check(N(r, "centerFinanceExportVersion", 1, long.MaxValue) == 1
            && r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor
            && S(r, "format", 40, false) == "almanac.finance.journal.v1"
            && Date(r, "from") == q.Value<string>("from") && Date(r, "until") == q.Value<string>("until")
            && S(r, "timeZone", 40, false) == "Europe/Skopje");
        Check(DateTimeOffset.TryParse(S(r, "generatedAtUtc", 40, false), System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.None, out var generatedAt) && generatedAt.Offset == TimeSpan.Zero);
        // There can be at most one control per distinct entity/command/state key and at most one
        // key per row, hence the shared 2,000 limit.
        var count = N(r, "eventCount", 0, 2_000);
        Check(r["rows"] is JArray { Count: var actualCount } && actualCount == count
            && r["controls"] is JArray { Count: <= 2_000 });
        var rows = new JArray();
        // Rows are tallied into count and cent sum per entity/command/state key, ordered
        // ordinally.
        var rebuilt = new SortedDictionary<string, (int Count, long Amount)>(StringComparer.Ordinal);
        // Starting from 0 means the first event id only has to be positive.
        long previous = 0;
        // FindSystemTimeZoneById throws if the id is unknown on the machine.
        var tz = TimeZoneInfo.FindSystemTimeZoneById("Europe/Skopje");
        // The window runs from local midnight of from to local midnight after until, both
        // converted to UTC and treated as half-open, so it covers whole local days; in a zone one
        // hour ahead of UTC, local midnight becomes 23:00 UTC the day before.
        var fromUtc = TimeZoneInfo.ConvertTimeToUtc(DateOnly.ParseExact(q.Value<string>("from")!, "yyyy-MM-dd",
            System.Globalization.CultureInfo.InvariantCulture).ToDateTime(TimeOnly.MinValue), tz);
        var untilUtc = TimeZoneInfo.ConvertTimeToUtc(DateOnly.ParseExact(q.Value<string>("until")!, "yyyy-MM-dd",
            System.Globalization.CultureInfo.InvariantCulture).AddDays(1).ToDateTime(TimeOnly.MinValue), tz);
        foreach (JToken token in (JArray)r["rows"]!)
        {
            Check(token is JObject);
            var row = (JObject)token;
            Exact(row, ExportColumns);
            var eventId = N(row, "event_id", 1, long.MaxValue);
            // Strictly increasing ids rule out duplicates and fix rows in event order.
            Check(eventId > previous);
            previous = eventId;
            N(row, "record_id", 1, long.MaxValue); N(row, "revision", 1, int.MaxValue);
            var entity = S(row, "entity", 20, false);
            Check(Entities.Contains(entity));
            var state = S(row, "state", 20, false);
            Check(state is "draft" or "withdrawn" or "cancelled" or "approved" or "issued" or "posted" or "voided");
            S(row, "number", 80, true);
            var command = S(row, "command", 20, false);
            Check(command is "create" or "credit" or "update" or "refund" or "approve" or "reverse" or "unmatch"
                or "issue" or "match" or "withdraw" or "allocate" or "credit_reverse" or "refund_correct"
                or "refund_restore" or "recover_refund" or "package_reopen" or "contract_close"
                or "recovery_void" or "package_close" or "contract_reopen" or "staff_pay" or "staff_pay_reverse");
            // actor_role accepts any value from Owner to Manager inclusive, a wider set than the
            // header's Owner-or-Direktor rule.
            N(row, "actor_id", 1, int.MaxValue); N(row, "actor_role", (int)User_Role.Owner, (int)User_Role.Manager);
            // Each row must fall inside the window and not after generatedAtUtc.
            Check(DateTimeOffset.TryParse(S(row, "created_at_utc", 40, false), System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None, out var created) && created.Offset == TimeSpan.Zero
                && created.UtcDateTime >= fromUtc && created.UtcDateTime < untilUtc && created <= generatedAt);
            // The amount may be zero and is in cents, so "12.34" adds 1234.
            long amount = Money(S(row, "amount_mkd", 12, false), true);
            N(row, "payer_id", 0, long.MaxValue); S(row, "reason", 1_000, false); Digest(row, "snapshot_sha256");
            rows.Add(row.DeepClone());
            // A row for entity charge, command issue and state issued tallies under
            // "charge/issue/issued".
            var key = entity + '/' + command + '/' + state;
            var tally = rebuilt.TryGetValue(key, out var prior) ? prior : (Count: 0, Amount: 0L);
            // checked makes an overflowing sum throw OverflowException instead of wrapping.
            rebuilt[key] = (tally.Count + 1, checked(tally.Amount + amount));
        }
        // Because ids increase, the first and last rows hold the smallest and largest ids; an
        // empty export must report 0 for both.
        Check(N(r, "firstEventId", 0, long.MaxValue) == (count == 0 ? 0 : rows.First!.Value<long>("event_id"))
            && N(r, "lastEventId", 0, long.MaxValue) == (count == 0 ? 0 : rows.Last!.Value<long>("event_id")));
        var controls = (JArray)r["controls"]!;
        // Equal counts, unique keys and every key found in rebuilt together mean the controls are
        // exactly the rebuilt tallies, in any order.
        Check(controls.Count == rebuilt.Count);
        var derived = new HashSet<string>();
        foreach (JToken token in controls)
        {
            Check(token is JObject);
            var row = (JObject)token;
            Exact(row, "entity", "command", "state", "count", "amountMinor");
            var key = S(row, "entity", 20, false) + '/' + S(row, "command", 20, false) + '/' + S(row, "state", 20, false);
            // The amountMinor ceiling is 2,000 rows times 99,999,999,999 cents, the largest amount
            // Money accepts.
            Check(derived.Add(key) && rebuilt.ContainsKey(key) && N(row, "count", 1, 2_000) == rebuilt[key].Count
                && N(row, "amountMinor", 0, 199_999_999_998_000) == rebuilt[key].Amount);
        }
        // The CSV is regenerated from the validated rows and must match the sent text byte for
        // byte.
        var csv = ExportCsv(rows);
        // Convert.ToHexString yields uppercase hex, which matches the pattern Digest enforces.
        Check(r["csv"] is JToken { Type: JTokenType.String } && r.Value<string>("csv") == csv
            && Digest(r, "csvSha256") == Convert.ToHexString(SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(csv))));
        foreach (string key in new[] { "centerFinanceExportVersion", "format", "from", "until", "timeZone",
                "generatedAtUtc", "eventCount", "firstEventId", "lastEventId", "csvSha256", "csv" }) result[key] = r[key]!.DeepClone();
        // rows holds the validated clones, not the response's own tokens.
        result["rows"] = rows; result["controls"] = controls.DeepClone();
        return result;
    }

    internal static JObject LocationFields(JObject f)
    {
        // Only the listed keys may appear, with positive ids and revisions capped one below
        // int.MaxValue.
        Exact(f, LocationFieldKeys);
        N(f, "recordId", 1, long.MaxValue); N(f, "locationId", 1, long.MaxValue);
        N(f, "expectedRecordRevision", 1, int.MaxValue - 1); N(f, "expectedLocationRevision", 1, int.MaxValue - 1);
        S(f, "basisReference", 250, false); Digest(f, "basisSha256");
        return (JObject)f.DeepClone();
    }

    internal static void LocationInput(JObject q)
    {
        Check(CenterFinanceLocationContract.Handles(q));
        InstitutionId.Read(S(q, "companyGuid", 36, false));
        N(q, "expectedActorUserId", 1, int.MaxValue);
        // The range alone could admit role values between Owner and Direktor, so the exact pair is
        // checked again.
        long role = N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Direktor);
        Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
        var action = S(q, "action", 50, false);
        // Each branch below adds its allowed keys, and the final check rejects any other property;
        // an action matching no branch may carry only these four keys.
        var keys = new HashSet<string>(["companyGuid", "action", "expectedActorUserId", "expectedActorRole"]);
        if (action is "center_finance_location_save" or "center_finance_location_status")
        {
            keys.Add("requestId"); Uuid(q);
        }
        if (action is "center_finance_location_get" or "center_finance_location_history")
        {
            keys.Add("id"); N(q, "id", 1, long.MaxValue);
        }
        // History needs both id and beforeId; beforeId may be 0.
        if (action is "center_finance_location_sources" or "center_finance_location_page" or "center_finance_location_history")
        {
            keys.Add("beforeId"); N(q, "beforeId", 0, long.MaxValue);
        }
        if (action == "center_finance_location_report")
        {
            keys.UnionWith(["from", "until", "programId", "periodId", "locationId"]);
            // The report window is limited by ExportRange, and its three filters may be 0.
            ExportRange(Date(q, "from"), Date(q, "until"));
            N(q, "programId", 0, long.MaxValue); N(q, "periodId", 0, long.MaxValue); N(q, "locationId", 0, long.MaxValue);
        }
        // Fields are required only for previews and approve saves; a withdraw that carries fields
        // fails the final key check because "fields" is never allowed for it.
        if (action == "center_finance_location_preview" || (action == "center_finance_location_save" && q.Value<string>("command") == "approve"))
        {
            keys.Add("fields");
            Check(q["fields"] is JObject);
            LocationFields((JObject)q["fields"]!);
        }
        if (action == "center_finance_location_save")
        {
            keys.UnionWith(["expectedCenterFinanceLocationVersion", "id", "expectedRevision", "expectedScope", "command", "reason", "confirmed"]);
            Check(N(q, "expectedCenterFinanceLocationVersion", 1, long.MaxValue) == 1);
            // Requests must be explicitly confirmed, and the reason must be non-blank.
            Digest(q, "expectedScope"); S(q, "reason", 1_000, false); Check(B(q, "confirmed"));
            var command = S(q, "command", 16, false);
            Check(command is "approve" or "withdraw");
            // Approve creates a new row, so id and revision are both 0; withdraw targets an
            // existing one. The cap of int.MaxValue - 1 keeps LocationReceipt's expectedRevision +
            // 1 within int.
            long id = N(q, "id", 0, long.MaxValue), revision = N(q, "expectedRevision", 0, int.MaxValue - 1);
            Check(command == "approve" ? id == 0 && revision == 0 : id > 0 && revision > 0);
        }
        Check(q.Properties().All(p => keys.Contains(p.Name)));
    }

    private static JObject LocationRecord(JObject r)
    {
        Exact(r, "id", "revision", "entity", "state", "number", "date", "amount", "sourceSha256");
        N(r, "id", 1, long.MaxValue); N(r, "revision", 1, int.MaxValue - 1);
        var entity = S(r, "entity", 20, false);
        Check(entity is "charge" or "payment" or "refund" or "staff_accrual");
        // Payments and refunds must be "posted", charges and staff accruals "issued"; the amount
        // must be positive.
        Check(S(r, "state", 16, false) == (entity is "payment" or "refund" ? "posted" : "issued"));
        S(r, "number", 80, false); Date(r, "date"); Money(S(r, "amount", 12, false), false); Digest(r, "sourceSha256");
        return (JObject)r.DeepClone();
    }

    private static JObject LocationDirectory(JObject r)
    {
        Exact(r, "id", "revision", "name");
        N(r, "id", 1, long.MaxValue); N(r, "revision", 1, int.MaxValue - 1); S(r, "name", 150, false);
        return (JObject)r.DeepClone();
    }

    private static JObject LocationSource(JObject r, JObject fields)
    {
        Exact(r, "record", "location");
        Check(r["record"] is JObject && r["location"] is JObject);
        var record = LocationRecord((JObject)r["record"]!);
        var location = LocationDirectory((JObject)r["location"]!);
        // The source must snapshot exactly the record and location revisions that fields name.
        Check(record.Value<long>("id") == fields.Value<long>("recordId")
            && record.Value<int>("revision") == fields.Value<int>("expectedRecordRevision")
            && location.Value<long>("id") == fields.Value<long>("locationId")
            && location.Value<int>("revision") == fields.Value<int>("expectedLocationRevision"));
        return new JObject { ["record"] = record, ["location"] = location };
    }

    private static JObject LocationItem(JObject r)
    {
        Exact(r, "id", "revision", "state", "approvedBy", "approvedAtUtc", "fields", "source");
        // Revision 1 means approved and 2 means withdrawn, so a location can be withdrawn only
        // once.
        N(r, "id", 1, long.MaxValue); long revision = N(r, "revision", 1, 2);
        Check(S(r, "state", 16, false) == (revision == 1 ? "approved" : "withdrawn"));
        N(r, "approvedBy", 1, int.MaxValue);
        Check(DateTimeOffset.TryParse(S(r, "approvedAtUtc", 40, false),
            System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
            out var at) && at.Offset == TimeSpan.Zero);
        Check(r["fields"] is JObject && r["source"] is JObject);
        var fields = LocationFields((JObject)r["fields"]!);
        // The result is discarded; the call only checks that source agrees with fields.
        LocationSource((JObject)r["source"]!, fields);
        return (JObject)r.DeepClone();
    }

    private static JObject LocationHeader(JObject q, JObject r, string action)
    {
        // The reply must echo the expected actor and role from the query, and the currency is
        // fixed to MKD.
        Check(N(r, "centerFinanceLocationVersion", 1, long.MaxValue) == 1 && N(r, "actorUserId", 1, int.MaxValue) == q.Value<int>("expectedActorUserId")
            && N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Direktor) == q.Value<int>("expectedActorRole") && S(r, "action", 50, false) == action
            && S(r, "currency", 3, false) == "MKD");
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36, false), q.Value<string>("companyGuid")!);
        // canWrite must be the exact negation of licenseReadOnly.
        Date(r, "businessDate"); Check(B(r, "canWrite") == !B(r, "licenseReadOnly"));
        return Keep(r, "centerFinanceLocationVersion", "companyGuid", "actorUserId", "actorRole", "action",
            "businessDate", "currency", "canWrite", "licenseReadOnly");
    }

    private static JObject LocationReceipt(JObject q, JObject r)
    {
        var status = (JObject)q.DeepClone();
        // For status lookups the role is taken from the reply, so the header's role comparison
        // does not pin it to the query's role.
        if (q.Value<string>("action") == "center_finance_location_status") status["expectedActorRole"] = N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Direktor);
        // Receipts report the save action even when answering a status query.
        var result = LocationHeader(status, r, "center_finance_location_save");
        Check(S(r, "operation", 40, false) == "almanac.kindergarten" && Uuid(q) == Uuid(r));
        Digest(r, "requestHash"); N(r, "eventId", 1, long.MaxValue);
        Check(r["item"] is JObject);
        var item = LocationItem((JObject)r["item"]!);
        var command = S(r, "command", 16, false);
        Check(command is "approve" or "withdraw");
        Check(item.Value<string>("state") == (command == "approve" ? "approved" : "withdrawn") && r.Value<bool>("canWrite"));
        if (q.Value<string>("action") == "center_finance_location_save")
        {
            // Approve moves revision 0 to 1 and withdraw 1 to 2. The hash is recomputed over the
            // compact query JSON, so it depends on the query's property order.
            Check(command == q.Value<string>("command") && item.Value<int>("revision") == q.Value<int>("expectedRevision") + 1
                && Digest(r, "requestHash") == Convert.ToHexString(SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(
                    "almanac.kindergarten\n" + q.ToString(Formatting.None)))));
            // An approval must be recorded for the requesting user with the same fields that were
            // sent; a withdraw must hit the requested id.
            if (command == "approve")
                Check(item.Value<int>("approvedBy") == q.Value<int>("expectedActorUserId") &&
                    JToken.DeepEquals(item["fields"], q["fields"]));
            else Check(item.Value<long>("id") == q.Value<long>("id"));
        }
        foreach (string key in new[] { "operation", "requestId", "requestHash", "eventId", "command" })
            result[key] = r[key]!.DeepClone();
        result["item"] = item;
        return result;
    }
}
