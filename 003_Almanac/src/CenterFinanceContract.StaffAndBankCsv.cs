/*
 * Validates finance payloads and receipts for staff rates, staff accruals and staff payouts, and
 * turns a bank statement CSV into a checked statement input. StaffSource checks the staff snapshot
 * in a payload's source, then branches on kind. A rate must point at its program period. An
 * accrual must agree with an approved rate and a term. Any other kind is checked as a payout over
 * issued accruals, guarded by a reference hash. StaffPayoutEffects decides when a payout command
 * touches accruals, and StaffPayoutReceipt then checks each returned accrual against the payout's
 * source list.
 */
using Microsoft.VisualBasic.FileIO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using root;

namespace Almanac
{
    internal static partial class CenterFinanceContract
    {
        private static void StaffSource(JObject payload, string kind)
        {
            // Both the source object and its staff snapshot must be JSON objects before the casts
            // below; every branch reads this same snapshot.
            Check(payload["source"] is JObject && payload["source"]["staff"] is JObject);
            var source = (JObject)payload["source"];
            var staff = (JObject)source["staff"];
            var expected = N(staff, "id", 1, long.MaxValue);
            N(staff, "revision", 1, int.MaxValue);
            S(staff, "name", 250, false);
            Check(S(staff, "state", 20, false) != "archived");
            var input = (JObject)payload["input"];
            if (kind == "staff_rate")
            {
                // A rate carries no money of its own, so its amount must be exactly the text
                // "0.00".
                Check(expected == input.Value<long>("staffId") && (string)payload["amount"] == "0.00");
                ProgramPeriodSource(source, input);
                return;
            }
            if (kind == "staff_accrual")
            {
                Check(source["staffRate"] is JObject && source["staffRate"].Value<string>("entity") == "staff_rate" && source["term"] is JObject);
                var rate = Item((JObject)source["staffRate"]);
                var basis = (JObject)rate["payload"]["input"];
                // The staff snapshot stored in the approved rate must deep-equal the current one,
                // so an accrual cannot pair a rate with a staff record whose id, revision, name or
                // state has changed since.
                Check(rate.Value<string>("state") == "approved" && rate.Value<long>("id") == input.Value<long>("staffRateId") &&
                    basis.Value<long>("staffId") == expected && JToken.DeepEquals(staff, rate["payload"]["source"]["staff"]));
                var t = (JObject)source["term"];
                Check(N(t, "id", 1, long.MaxValue) == input.Value<long>("termId") && N(t, "staffId", 1, long.MaxValue) == expected &&
                    N(t, "programId", 1, long.MaxValue) == basis.Value<long>("programId"));
                N(t, "revision", 2, int.MaxValue);
                var date = Date(t, "date");
                // Dates compare ordinally as text; the term date must lie within the rate's
                // validFrom to validUntil, both ends inclusive.
                Check(string.CompareOrdinal(date, basis.Value<string>("validFrom")) >= 0 && !(string.CompareOrdinal(date, basis.Value<string>("validUntil")) > 0));
                Check(TimeOnly.TryParseExact(S(t, "startTime", 5, false), "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out var started) &&
                    TimeOnly.TryParseExact(S(t, "endTime", 5, false), "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out var ended) && ended > started);
                var parsedEnd = TimeOnly.ParseExact(t.Value<string>("endTime")!, "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None);
                // Whole minutes between start and end. For example, 09:00 to 10:30 gives 90, and
                // because end must be later than start, the value is at most 1439.
                var minutes = (int)(parsedEnd.ToTimeSpan() - started.ToTimeSpan()).TotalMinutes;
                // The claimed minutes must equal the computed span, and the amount must equal what
                // StaffAmount gives for the rate's model and amount over those minutes.
                Check(N(payload, "minutes", 1, 1440) == minutes && Money((string)payload["amount"], false) ==
                    StaffAmount(basis.Value<string>("model"), Money(basis.Value<string>("amount"), false), minutes));
                N(source, "reportRevision", 1, int.MaxValue);
                Digest(source, "reportHash");
                return;
            }
            // Any kind other than the two above reaches this point and is checked as a payout
            // listing 1 to 50 accruals.
            var accruals = source["accruals"] as JArray;
            Check(expected == input.Value<long>("staffId") && accruals is { Count: >= 1 and <= 50 });
            var ids = new List<long>();
            long total = 0;
            foreach (var r in (JArray)source["accruals"])
            {
                Check(r is JObject && r.Value<string>("entity") == "staff_accrual");
                var a = Item((JObject)r);
                // Each accrual must be issued, belong to the same staff id, and have an issuedOn
                // date no later than the payout's input date.
                Check(a.Value<string>("state") == "issued" && a["payload"]["source"]["staff"].Value<long>("id") == expected &&
                    string.CompareOrdinal(input.Value<string>("date"), a["payload"].Value<string>("issuedOn")) >= 0);
                ids.Add(a.Value<long>("id"));
                // checked makes an overflowing sum throw instead of wrapping.
                total = checked(total + Money(a["payload"].Value<string>("amount"), false));
            }
            // SequenceEqual also compares order, so accrualIds must list exactly these accruals in
            // the same order as the source array.
            Check(ids.SequenceEqual(((JArray)input["accrualIds"]).Values<long>()) &&
                Money((string)payload["amount"], false) == total);
            var correctionSource = payload.ContainsKey("referenceScheme");
            Check(!correctionSource || S(payload, "referenceScheme", 16, false) == "shared_v1");
            // Without referenceScheme, the hashed text starts with "staff\n". With shared_v1 it
            // has no prefix, so the hash depends only on method, account and reference.
            var referenceScope = correctionSource ? "" : "staff\n";
            // The hashed text is the prefix, the method, a newline, the upper-cased account, a
            // newline and the upper-cased reference. Convert.ToHexString yields upper-case hex,
            // which Digest's result must equal.
            Check(Digest(payload, "referenceHash") == Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(referenceScope +
                input.Value<string>("method") + "\n" + input.Value<string>("bankAccount")!.ToUpperInvariant() + "\n" + input.Value<string>("reference")!.ToUpperInvariant()))));
        }

        /// <summary>
        /// &amp;&amp; binds tighter than ||, so an issue on a staff payout always has effects,
        /// while a withdraw has them only when approvedBy is above 0.
        /// </summary>
        private static bool StaffPayoutEffects(JObject item, string command) =>
            item.Value<string>("entity") == "staff_payout" && (command == "issue" || command == "withdraw" && item.Value<long>("approvedBy") > 0);

        private static void StaffPayoutReceipt(JObject q, JObject r, JObject item, JArray effects)
        {
            var voiding = r.Value<string>("command") == "withdraw";
            // The expected role and the reporting role must both be Owner or Direktor, and the
            // payout must be voided after a withdraw or posted after an issue.
            Check(q.Value<int>("expectedActorRole") is (int)User_Role.Owner or (int)User_Role.Direktor && r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor &&
                item.Value<string>("state") == (voiding ? "voided" : "posted") && r["details"] is JObject);
            Check(N((JObject)r["details"], "staffId", 1, long.MaxValue) == item["payload"]["source"]["staff"].Value<long>("id"));
            var expected = ((JArray)item["payload"]["source"]["accruals"]).OfType<JObject>().ToArray();
            Check(effects.Count == expected.Length);
            var ids = new HashSet<long>();
            var events = new HashSet<long>();
            foreach (JObject effect in effects)
            {
                var e = effect["item"];
                var s = expected.SingleOrDefault(x => x.Value<long>("id") == e.Value<long>("id"));
                // Each effect must match a source accrual by id and appear once, with a distinct
                // event id. It must stay issued with an unchanged payload and move one revision on
                // issue or two on withdraw; for example, revision 3 becomes 4 or 5.
                Check(s is not null && ids.Add(e.Value<long>("id")) && events.Add(N(effect, "eventId", 1, long.MaxValue)) &&
                    e.Value<string>("entity") == "staff_accrual" && e.Value<string>("state") == "issued" &&
                    e.Value<int>("revision") == s.Value<int>("revision") + (voiding ? 2 : 1) &&
                    JToken.DeepEquals(e["payload"], s["payload"]));
            }
        }
    }

    internal static class CenterBankCsv
    {
        internal static JObject Parse(byte[] bytes, string delimiter)
        {
            if (!(bytes.Length is > 0 and <= 2 * 1024 * 1024 && delimiter is "," or ";" or "\t")) throw new AlmanacValueException(false);
            // Strict UTF-8 decoding throws on invalid bytes. A leading byte order mark is stripped
            // from the text, while the hash below still covers the raw bytes.
            var text = new System.Text.UTF8Encoding(false, true).GetString(bytes).TrimStart('\uFEFF');
            // Whitespace is kept so that the row check below rejects padded values instead of
            // trimming them.
            using var parser = new TextFieldParser(new StringReader(text)) { HasFieldsEnclosedInQuotes = true, TrimWhiteSpace = false };
            parser.SetDelimiters(delimiter);
            var header = parser.ReadFields();
            if (!(header is not null && header.AsSpan().SequenceEqual(new[] { "transaction_id", "date", "direction", "amount", "currency", "reference" })))
                throw new AlmanacValueException(false);
            var rows = new JArray();
            string? first = null, last = null;
            while (!parser.EndOfData)
            {
                var row = parser.ReadFields();
                // rows.Count is checked before each add, so at most 1000 data rows pass. The
                // currency must be MKD, and no value may carry surrounding whitespace.
                if (!(row is { Length: 6 } && rows.Count < 1000 && !row.Any(v => v != v.Trim())
                    && row[4] == "MKD" && AlmanacValues.TryWireDate(row[1], out _) && row[2] is "credit" or "debit"))
                    throw new AlmanacValueException(false);
                // The return value is discarded; the call validates the amount text, and the row
                // keeps the string as written.
                CenterFinanceContract.Money(row[3], false);
                // first and last end as the earliest and latest dates by ordinal order, whatever
                // order the rows appear in.
                if (first is null || string.CompareOrdinal(row[1], first) < 0) first = row[1];
                if (last is null || string.CompareOrdinal(row[1], last) > 0) last = row[1];
                rows.Add(new JObject { ["lineId"] = rows.Count + 1, ["transactionId"] = row[0], ["date"] = row[1],
                    ["direction"] = row[2], ["amount"] = row[3], ["reference"] = row[5] });
            }
            if (rows.Count == 0) throw new AlmanacValueException(false);
            // bankAccount and statementReference hold fixed text; the dates, rows and hash come
            // from the file, and InputFields checks the whole object as a bank_statement.
            var result = new JObject
            {
                ["bankAccount"] = "VALIDATION", ["statementReference"] = "VALIDATION",
                ["fileSha256"] = Convert.ToHexString(SHA256.HashData(bytes)), ["from"] = first, ["until"] = last, ["rows"] = rows
            };
            CenterFinanceContract.InputFields("bank_statement", result);
            return result;
        }
    }
}
