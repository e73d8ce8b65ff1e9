/*
 * Validates finance responses against the requests that produced them and re-derives their
 * figures, mostly by feeding conditions to Check. MoneyPreview checks a refund, allocate or
 * reverse proposal against the posted payment, its allocations and balance, and for allocate and
 * reverse a matching issued charge. Report walks the report rows in order, checks each row's
 * identity, dimensions and per-entity measures, recomputes totals, per-group totals and the CSV
 * with its SHA-256 through ReportNumbers, ReportTotals, ReportGroupKey and ReportCsv, then copies
 * the summary fields into result. StaffAmount prices a staff rate, and StaffInput checks the input
 * fields for each staff record kind.
 */
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static partial class CenterFinanceContract
{
    /// <summary>
    /// The proposal must echo the request fields exactly, and its payment must be posted, carry the
    /// requested id and equal the response's own item. The allocations and balance are normalized
    /// from that payment first, because every command branch reads them.
    /// </summary>
    private static void MoneyPreview(JObject q, JObject r)
    {
        Check(r["proposal"] is JObject && r["item"] is JObject);
        JObject proposal = (JObject)r["proposal"]!;
        Check(proposal["payment"] is JObject && proposal["balance"] is JObject &&
            proposal["allocations"] is JArray && JToken.DeepEquals(proposal["input"], q["fields"]));
        JObject payment = Item((JObject)proposal["payment"]!);
        Check(payment.Value<string>("entity") == "payment" && payment.Value<string>("state") == "posted" &&
            payment.Value<long>("id") == q.Value<long>("id") &&
            JToken.DeepEquals(payment, Item((JObject)r["item"]!)));
        JArray allocations = Allocations((JArray)proposal["allocations"]!, payment.Value<long>("id"));
        JObject summary = Balance((JObject)proposal["balance"]!, payment, allocations);
        JObject fields = (JObject)q["fields"]!;
        string command = q.Value<string>("command")!;
        if (command == "refund")
        {
            // The refund amount must equal the requested amount and fit in the payment's available
            // balance. The date must fall between the payment's own date and the business date,
            // and it is compared as an ordinal string.
            Check(Money(S(proposal, "amount", 12, false), false) == Money(fields.Value<string>("amount"), false) &&
                Money(proposal.Value<string>("amount"), false) <=
                Money(summary.Value<string>("available"), true) &&
                string.CompareOrdinal(fields.Value<string>("date"), payment["payload"]!["input"]!.Value<string>("date")) >= 0 &&
                string.CompareOrdinal(fields.Value<string>("date"), r.Value<string>("businessDate")) <= 0);
            return;
        }
        // Allocate and reverse both need an issued charge belonging to the same payer as the
        // payment.
        Check(proposal["charge"] is JObject);
        JObject charge = Item((JObject)proposal["charge"]!);
        Check(charge.Value<string>("entity") == "charge" && charge.Value<string>("state") == "issued" &&
            payment["payload"]!["input"]!.Value<long>("payerId") == charge["payload"]!["input"]!.Value<long>("payerId"));
        if (command == "allocate")
        {
            // The charge's revision must equal the one the caller expected, so a charge that
            // changed since it was read fails here.
            Check(proposal["chargeBalance"] is JObject && proposal["chargeAllocations"] is JArray &&
                charge.Value<long>("id") == fields.Value<long>("chargeId") &&
                charge.Value<int>("revision") == fields.Value<int>("expectedChargeRevision"));
            JArray chargeAllocations = Allocations((JArray)proposal["chargeAllocations"]!,
                charge.Value<long>("id"));
            JObject chargeSummary = Balance((JObject)proposal["chargeBalance"]!, charge, chargeAllocations);
            long amount = Money(fields.Value<string>("amount"), false);
            // The amount must fit both sides: with 500 available on the payment and 300
            // outstanding on the charge, 300 passes and 400 fails.
            Check(amount <= Money(summary.Value<string>("available"), true) &&
                amount <= Money(chargeSummary.Value<string>("outstanding"), true));
            return;
        }
        // Any command that is neither refund nor allocate must be reverse.
        Check(command == "reverse" && proposal["allocation"] is JObject);
        // SingleOrDefault throws when two allocations share the requested id, so duplicates cannot
        // pass as a single match.
        JObject? allocation = allocations.OfType<JObject>().SingleOrDefault(a =>
            a.Value<long>("id") == fields.Value<long>("allocationId"));
        // The proposal's allocation is wrapped in a one-element array so it goes through the same
        // Allocations normalization before it is compared with the stored one.
        Check(allocation != null && allocation.Value<bool>("active") &&
            allocation.Value<long>("paymentId") == payment.Value<long>("id") &&
            allocation.Value<long>("chargeId") == charge.Value<long>("id") &&
            JToken.DeepEquals(allocation, Allocations(new JArray(proposal["allocation"]!.DeepClone()),
                payment.Value<long>("id"))[0]));
    }

    /// <summary>
    /// Writes a header of ReportColumns, then one line per object row, skipping tokens that are not
    /// objects. Each column is read from the row itself, then from its dimensions, then from its
    /// measures, so a top-level key shadows a nested one of the same name.
    /// </summary>
    internal static string ReportCsv(JArray rows)
    {
        var csv = new System.Text.StringBuilder(string.Join(',', ReportColumns) + "\n");
        foreach (JObject row in rows.OfType<JObject>())
            csv.Append(string.Join(',', ReportColumns.Select(k => ExportCell(
                (row[k] ?? row["dimensions"]?[k] ?? row["measures"]?[k])!.ToString())))).Append('\n');
        return csv.ToString();
    }

    /// <summary>
    /// Keys must match exactly, location is fixed at 0 with basis not_recorded, and an id of 0
    /// requires an empty name: programId 0 with a name "Math" fails. A deep copy is returned.
    /// </summary>
    private static JObject ReportDimensions(JObject value)
    {
        Exact(value, new[] { "programId", "programName", "periodId", "periodName", "locationId", "locationBasis" });
        N(value, "programId", 0, long.MaxValue);
        N(value, "periodId", 0, long.MaxValue);
        Check(N(value, "locationId", 0, long.MaxValue) == 0 && S(value, "locationBasis", 40, false) == "not_recorded");
        S(value, "programName", 250, true);
        S(value, "periodName", 250, true);
        Check(value.Value<long>("programId") > 0 || value.Value<string>("programName") == "");
        Check(value.Value<long>("periodId") > 0 || value.Value<string>("periodName") == "");
        return (JObject)value.DeepClone();
    }

    /// <summary>
    /// Per-row measures cap at 99999999999. Totals cap at 199999999998000, which is 2000 rows times
    /// that cap.
    /// </summary>
    private static JObject ReportNumbers(JObject value, bool total = false)
    {
        Exact(value, ReportMeasures);
        foreach (string field in ReportMeasures)
            N(value, field, 0, total ? 199999999998000 : 99999999999);
        return (JObject)value.DeepClone();
    }

    private static JObject ReportTotals(IEnumerable<JObject> rows)
    {
        var totals = new JObject();
        foreach (string field in ReportMeasures)
        {
            long sum = 0;
            foreach (JObject row in rows)
                sum = checked(sum + row["measures"]!.Value<long>(field));
            totals[field] = sum;
        }
        return totals;
    }

    /// <summary>
    /// The key is programId/periodId/0 with invariant digits. It is later sorted ordinally, so the
    /// group for program 10 comes before the group for program 2.
    /// </summary>
    private static string ReportGroupKey(JObject row) =>
        row["dimensions"]!.Value<long>("programId").ToString(System.Globalization.CultureInfo.InvariantCulture) + "/" +
        row["dimensions"]!.Value<long>("periodId").ToString(System.Globalization.CultureInfo.InvariantCulture) + "/0";

    private static JObject Report(JObject q, JObject r, JObject result, bool filteredParts = false)
    {
        // Only version 1 is accepted, the actor must be Owner or Direktor, and the format string
        // is fixed.
        Check(N(r, "centerFinanceReportsVersion", 1, long.MaxValue) == 1 &&
            r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor && S(r, "format", 50, false) == "almanac.finance.management.v1");
        // The response must echo the requested range and filters, and the range may not end after
        // the business date.
        Check(Date(r, "from") == q.Value<string>("from") && Date(r, "until") == q.Value<string>("until") &&
            string.CompareOrdinal(r.Value<string>("until"), r.Value<string>("businessDate")) <= 0 &&
            N(r, "programId", 0, long.MaxValue) == N(q, "programId", 0, long.MaxValue) &&
            N(r, "periodId", 0, long.MaxValue) == N(q, "periodId", 0, long.MaxValue));
        Check(S(r, "timeZone", 40, false) == "Europe/Skopje" &&
            S(r, "balanceBasis", 50, false) == "current_at_generated_time" &&
            S(r, "dateBasis", 60, false) == "document_business_date_or_service_start" &&
            S(r, "locationBasis", 60, false) == "not_recorded_in_immutable_source" &&
            S(r, "cashAttribution", 80, false) == "unassigned_receipts_and_refunds_not_program_income");
        // generatedAtUtc must parse and carry a zero offset, so a local time such as +02:00 fails.
        Check(DateTimeOffset.TryParse(S(r, "generatedAtUtc", 40, false),
            System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
            out DateTimeOffset generated) && generated.Offset == TimeSpan.Zero);
        // rowCount, capped at 2000, must equal the actual number of rows.
        long rowCount = N(r, "rowCount", 0, 2000);
        Check(r["rows"] is JArray && ((JArray)r["rows"]!).Count == rowCount &&
            r["groups"] is JArray groups && groups.Count <= 2000);
        var rows = new JArray();
        var seen = new Dictionary<long, JObject>();
        // last and lastPart hold the previous row's key. lastPart starts at -1, and since ids are
        // at least 1, the first row always passes the ordering check.
        long last = 0, lastPart = -1;
        foreach (JToken item in (JArray)r["rows"]!)
        {
            Check(item is JObject);
            JObject row = (JObject)item;
            Exact(row, new[] { "recordId", "revision", "part", "entity", "state", "number", "date", "dimensions", "measures", "sourceSha256" });
            // The previous key is saved before it is overwritten because the part-sequence check
            // below needs it.
            long previousId = last, previousPart = lastPart;
            long id = N(row, "recordId", 1, long.MaxValue), part = N(row, "part", 0, 50);
            // Rows must be strictly ascending by (recordId, part): (5,1), (5,2), (6,0) passes, and
            // repeating (5,2) fails.
            Check(id > last || (id == last && part > lastPart));
            last = id;
            lastPart = part;
            N(row, "revision", 1, int.MaxValue);
            Check(S(row, "entity", 20, false) is "charge" or "refund" or "invoice" or "payment" or "credit_note" or "staff_accrual" or "staff_payout");
            string recordState = S(row, "state", 16, false);
            // Payments, refunds and staff payouts must be posted, and every other entity must be
            // issued.
            Check(recordState == ((row.Value<string>("entity") is "payment" or "refund" or "staff_payout") ? "posted" : "issued"));
            S(row, "number", 80, false);
            Digest(row, "sourceSha256");
            string documentDate = Date(row, "date");
            Check(string.CompareOrdinal(documentDate, q.Value<string>("from")) >= 0 &&
                string.CompareOrdinal(documentDate, q.Value<string>("until")) <= 0);
            Check(row["dimensions"] is JObject && row["measures"] is JObject);
            JObject dimensions = ReportDimensions((JObject)row["dimensions"]!);
            JObject measures = ReportNumbers((JObject)row["measures"]!);
            Check((q.Value<long>("programId") == 0 || dimensions.Value<long>("programId") == q.Value<long>("programId")) &&
                (q.Value<long>("periodId") == 0 || dimensions.Value<long>("periodId") == q.Value<long>("periodId")));
            // Invoices, credit notes and staff payouts are split into parts numbered from 1, and
            // every other entity uses part 0 only.
            Check(row.Value<string>("entity") is "invoice" or "credit_note" or "staff_payout"
                ? part > 0 : part == 0);
            // This applies only to an unfiltered report without filteredParts. Each such record's
            // parts must run 1, 2, 3 with no gap, while a filter may drop some parts.
            if (!filteredParts && q.Value<long>("programId") == 0 && q.Value<long>("periodId") == 0 &&
                row.Value<string>("entity") is "invoice" or "credit_note" or "staff_payout")
                Check(part == (id == previousId ? previousPart + 1 : 1));
            // The fallback arm covers staff_payout, the only entity left after the entity check
            // above.
            string[] permitted = row.Value<string>("entity") switch
            {
                "charge" => new[] { "chargedGross", "chargeAllocated", "chargeCredited", "chargeOutstanding" },
                "invoice" => new[] { "invoicedGross", "invoicedNet", "invoicedTax" },
                "credit_note" => new[] { "creditedGross", "creditedNet", "creditedTax" },
                "payment" => new[] { "receivedGross", "receiptAllocated", "receiptAvailable" },
                "refund" => new[] { "refundPaid" },
                "staff_accrual" => new[] { "staffAccrued", "staffPayable" },
                _ => new[] { "staffPaid" }
            };
            // Every measure outside the entity's permitted set must be zero.
            foreach (string field in ReportMeasures.Except(permitted))
                Check(measures.Value<long>(field) == 0);
            // A charge's gross must split exactly, for example 1000 = 600 allocated + 100 credited
            // + 300 outstanding.
            if (row.Value<string>("entity") == "charge")
                Check(measures.Value<long>("chargedGross") == measures.Value<long>("chargeAllocated") +
                    measures.Value<long>("chargeCredited") + measures.Value<long>("chargeOutstanding"));
            if (row.Value<string>("entity") == "invoice")
                Check(measures.Value<long>("invoicedGross") == measures.Value<long>("invoicedNet") + measures.Value<long>("invoicedTax"));
            if (row.Value<string>("entity") == "credit_note")
                Check(measures.Value<long>("creditedGross") == measures.Value<long>("creditedNet") + measures.Value<long>("creditedTax"));
            // A payment's allocated and available amounts together may not exceed what was
            // received.
            if (row.Value<string>("entity") == "payment")
                Check(measures.Value<long>("receiptAllocated") + measures.Value<long>("receiptAvailable") <= measures.Value<long>("receivedGross"));
            // A staff accrual's payable amount is either nothing or the full accrued amount.
            if (row.Value<string>("entity") == "staff_accrual")
                Check(measures.Value<long>("staffAccrued") > 0 && (measures.Value<long>("staffPayable") == 0 ||
                    measures.Value<long>("staffPayable") == measures.Value<long>("staffAccrued")));
            if (row.Value<string>("entity") == "staff_payout")
                Check(measures.Value<long>("staffPaid") > 0);
            if (row.Value<string>("entity") == "payment")
                Check(measures.Value<long>("receivedGross") > 0);
            if (row.Value<string>("entity") == "refund")
                Check(measures.Value<long>("refundPaid") > 0);
            // Payments and refunds carry no program or period, which matches the cashAttribution
            // basis.
            if (row.Value<string>("entity") is "payment" or "refund")
                Check(dimensions.Value<long>("programId") == 0 && dimensions.Value<long>("periodId") == 0);
            // Every part of a record must agree on its identity fields, and seen ends up holding
            // one entry per distinct record.
            JObject recordKey = Keep(row, new[] { "recordId", "revision", "entity", "state", "number", "date", "sourceSha256" });
            if (seen.TryGetValue(id, out JObject? earlier))
                Check(JToken.DeepEquals(earlier, recordKey));
            else
                seen.Add(id, recordKey);
            rows.Add(row.DeepClone());
        }
        // recordCount counts distinct records, capped at 1000, not rows.
        Check(N(r, "recordCount", 0, 1000) == seen.Count);
        // The stated totals must equal the sums recomputed from the accepted rows.
        Check(r["totals"] is JObject && JToken.DeepEquals(ReportNumbers((JObject)r["totals"]!, true), ReportTotals(rows.OfType<JObject>())));
        // The expected groups are ordered by group key. Each group's dimensions are compared with
        // the first row in that group, because the key ignores names.
        var expected = rows.OfType<JObject>().GroupBy(ReportGroupKey).OrderBy(g => g.Key, StringComparer.Ordinal).ToArray();
        var actualGroups = (JArray)r["groups"]!;
        Check(actualGroups.Count == expected.Length);
        for (int i = 0; i < expected.Length; i++)
        {
            Check(actualGroups[i] is JObject);
            JObject group = (JObject)actualGroups[i];
            Exact(group, new[] { "dimensions", "rowCount", "totals" });
            Check(group["dimensions"] is JObject && group["totals"] is JObject);
            Check(JToken.DeepEquals(ReportDimensions((JObject)group["dimensions"]!), expected[i].First()["dimensions"]) &&
                N(group, "rowCount", 1, 2000) == expected[i].Count() &&
                JToken.DeepEquals(ReportNumbers((JObject)group["totals"]!, true), ReportTotals(expected[i])));
        }
        // The CSV is rebuilt from the rows. Its digest must equal the uppercase hex SHA-256 of its
        // UTF-8 bytes, which is what Convert.ToHexString produces.
        string csv = ReportCsv(rows);
        Check(r["csv"]?.Type == JTokenType.String && r.Value<string>("csv") == csv &&
            Digest(r, "csvSha256") == Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(csv))));
        // Only these fields are copied into result. All of them were already checked above.
        string[] summary = { "centerFinanceReportsVersion", "format", "from", "until", "programId", "periodId", "timeZone",
            "generatedAtUtc", "balanceBasis", "dateBasis", "locationBasis", "cashAttribution", "recordCount",
            "rowCount", "csv", "csvSha256", "rows", "groups", "totals" };
        foreach (string field in summary)
            result[field] = r[field]!.DeepClone();
        return result;
    }

    internal static bool StaffEntity(string kind) =>
        kind is "staff_rate" or "staff_accrual" or "staff_payout";

    /// <summary>
    /// per_hour prorates by minutes with midpoint rounding away from zero: rate 101 for 30 minutes
    /// gives 50.5, which becomes 51. The other models pay the flat rate. A result below 1, such as
    /// rate 1 for 20 minutes, fails.
    /// </summary>
    internal static long StaffAmount(string model, long rate, int minutes)
    {
        Check(model is "per_hour" or "per_session" or "per_group_session" &&
            rate is >= 1 and <= 99999999999 && minutes is >= 1 and <= 1440);
        long amount = model == "per_hour"
            ? (long)decimal.Round((decimal)rate * minutes / 60m, 0, MidpointRounding.AwayFromZero)
            : rate;
        Check(amount is >= 1 and <= 99999999999);
        return amount;
    }

    /// <summary>
    /// Any kind other than staff_rate or staff_accrual is validated as a payout. An accrual returns
    /// early and skips the basis checks at the end.
    /// </summary>
    private static void StaffInput(string kind, JObject f)
    {
        if (kind == "staff_rate")
        {
            Exact(f, new[] { "staffId", "programId", "model", "amount", "validFrom", "validUntil",
                "basisReference", "basisSha256" });
            N(f, "staffId", 1, long.MaxValue);
            N(f, "programId", 1, long.MaxValue);
            // StaffAmount is called with 60 minutes only to validate the model and amount, and its
            // result is discarded.
            StaffAmount(S(f, "model", 24, false), Money(S(f, "amount", 12, false), false), 60);
            Check(string.CompareOrdinal(Date(f, "validFrom"), Date(f, "validUntil")) <= 0);
        }
        else if (kind == "staff_accrual")
        {
            Exact(f, new[] { "staffRateId", "termId" });
            N(f, "staffRateId", 1, long.MaxValue);
            N(f, "termId", 1, long.MaxValue);
            return;
        }
        else
        {
            Exact(f, new[] { "staffId", "accrualIds", "date", "method", "bankAccount", "reference",
                "basisReference", "basisSha256", "fundsPaid" });
            N(f, "staffId", 1, long.MaxValue);
            // The accrual ids, 1 to 50 of them, must be strictly ascending integers, so they are
            // positive and distinct: [3,3] fails.
            Check(f["accrualIds"] is JArray accruals && accruals.Count is >= 1 and <= 50);
            long last = 0;
            foreach (JToken item in (JArray)f["accrualIds"]!)
            {
                Check(item.Type == JTokenType.Integer && item.Value<long>() > last);
                last = item.Value<long>();
            }
            Date(f, "date");
            string method = S(f, "method", 16, false);
            string account = S(f, "bankAccount", 80, true);
            S(f, "reference", 120, false);
            // A bank payout needs an account and a cash payout must leave it empty. fundsPaid must
            // be true.
            Check((method == "bank" || method == "cash") &&
                (method == "bank" ? account.Length > 0 : account.Length == 0) &&
                B(f, "fundsPaid"));
        }
        // These basis checks are shared by staff rates and payouts.
        S(f, "basisReference", 250, false);
        Digest(f, "basisSha256");
    }
}
