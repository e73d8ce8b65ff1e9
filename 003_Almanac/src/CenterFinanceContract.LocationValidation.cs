/*
 * Validates a server response r against the request q for each center finance location action and
 * returns a rebuilt result object; any exception raised inside the validation surfaces as one
 * AlmanacContractException. The report path checks location annotations and report rows. It then
 * strips the location data to rebuild a plain management report, hands that to Report, and
 * separately re-derives the location groups, CSV and digest and compares them with the server's.
 * The package closure helpers check closure input, verify that the source package and its usages
 * add up, and check that a receipt restores the package with the expected revision.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static partial class CenterFinanceContract {
	internal static JObject LocationValidate(JObject q, JObject r, bool uncertain) {
		// Any exception thrown in this block, from a failed check, a bad cast or a missing key, is
		// replaced by AlmanacContractException, which carries the caller's uncertain flag.
		try {
			LocationInput(q);
			var action = q.Value<string>("action")!;
			// A save returns the receipt on its own, without the header built for the other
			// actions.
			if (action == "center_finance_location_save") { return LocationReceipt(q, r); }
			var result = LocationHeader(q, r, action);
			if (action == "center_finance_location_report") { return LocationReport(q, r, result); }
			if (action == "center_finance_location_status") {
				Check(Uuid(q) == Uuid(r));
				var status = S(r, "status", 16);
				Check(status is "unknown" or "completed");
				result["requestId"] = r["requestId"]!.DeepClone();
				result["status"] = status;
				// A completed status needs an object receipt, which is validated as a save
				// receipt. An unknown status needs an explicit JSON null, so a response with no
				// receipt key at all fails the pattern.
				if (status == "completed") {
					Check(r["receipt"] is JObject);
					result["receipt"] = LocationReceipt(q, (JObject)r["receipt"]!);
				} else { Check(r["receipt"] is { Type: JTokenType.Null });
					result["receipt"] = JValue.CreateNull(); }
			} else {
			if (action == "center_finance_location_preview") {
				// The response fields, passed through LocationFields, must deep-equal the request
				// fields, and the source is validated against those fields.
				Check(r["fields"] is JObject && r["source"] is JObject && JToken.DeepEquals(LocationFields((JObject)r["fields"]!), q["fields"]));
				result["fields"] = r["fields"]!.DeepClone();
				result["source"] = LocationSource((JObject)r["source"]!, (JObject)r["fields"]!);
				result["sourceScope"] = Digest(r, "sourceScope");
			} else if (action == "center_finance_location_get") {
				Check(r["item"] is JObject);
				var item = LocationItem((JObject)r["item"]!);
				Check(item.Value<long>("id") == q.Value<long>("id"));
				result["item"] = item;
				result["sourceScope"] = Digest(r, "sourceScope");
			} else {
				// This branch covers sources, page and history. Each is a newest-first page of at
				// most 50 rows.
				Check(r["items"] is JArray && ((JArray)r["items"]!).Count <= 50);
				var items = new JArray();
				// A beforeId of 0 starts from long.MaxValue. With beforeId 120, ids 119 then 80
				// pass, while 80 then 90 fails. Because the ids strictly decrease, a page cannot
				// contain duplicates.
				var previous = q.Value<long>("beforeId") == 0 ? long.MaxValue : q.Value<long>("beforeId");
				foreach (var token in (JArray)r["items"]!) {
					Check(token is JObject);
					var row = (JObject)token;
					var id = N(row, "id", 1, long.MaxValue);
					Check(id < previous);
					previous = id;
					if (action == "center_finance_location_sources") { items.Add(LocationRecord(row)); continue; }
					if (action == "center_finance_location_page") { items.Add(LocationItem(row)); continue; }
					// History rows keep their raw shape, so their keys, actor, reason and
					// timestamp are checked here rather than by a normaliser.
					Exact(row, ["id", "revision", "actorUserId", "actorRole", "command", "reason", "snapshot", "createdAtUtc"]);
					N(row, "actorUserId", 1, int.MaxValue);
					N(row, "actorRole", (int)User_Role.Owner, (int)User_Role.Direktor);
					S(row, "reason", 1000);
					// createdAtUtc must parse invariantly with a zero offset, so "+02:00" is
					// rejected.
					Check(DateTimeOffset.TryParse(S(row, "createdAtUtc", 40), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var created) && created.Offset == TimeSpan.Zero);
					Check(row["snapshot"] is JObject);
					var snapshot = LocationItem((JObject)row["snapshot"]!);
					// Each snapshot must belong to the requested annotation. Revision 1 pairs with
					// "approve" and revision 2 with "withdraw".
					Check(snapshot.Value<long>("id") == q.Value<long>("id") && snapshot.Value<int>("revision") == N(row, "revision", 1, 2) && S(row, "command", 16) == (snapshot.Value<int>("revision") == 1 ? "approve" : "withdraw"));
					items.Add(row.DeepClone());
				}
				// hasMore may be true only on a full page of 50.
				Check(!B(r, "hasMore") || items.Count == 50);
				// nextBeforeId must equal the last, and therefore smallest, id on the page, or 0
				// on an empty page. For ids 119 and 80 it must be 80.
				Check(N(r, "nextBeforeId", 0, long.MaxValue) == (items.Count == 0 ? 0 : (long)items.Last!["id"]!));
				foreach (var f in new[] { "hasMore", "nextBeforeId" }) { result[f] = r[f]!.DeepClone(); }
				result["items"] = items;
				if (action == "center_finance_location_history") {
					Check(N(r, "annotationId", 1, long.MaxValue) == q.Value<long>("id"));
					result["annotationId"] = r["annotationId"]!.DeepClone();
				}
				if (action == "center_finance_location_sources") {
					// The location directory is limited to 1000 entries, with ids strictly
					// ascending from above 0.
					Check(r["locations"] is JArray && ((JArray)r["locations"]!).Count <= 1000);
					var locations = new JArray();
					long location = 0;
					foreach (var token in (JArray)r["locations"]!) {
						Check(token is JObject);
						var item = LocationDirectory((JObject)token);
						Check(item.Value<long>("id") > location);
						location = item.Value<long>("id");
						locations.Add(item);
					}
					result["locations"] = locations;
				}
			}
			}
			return result;
		} catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
	}

	/// <summary>
	/// Headers follow a fixed order, with ReportMeasures inserted before sourceSha256. Each cell is
	/// looked up at the top level, then under dimensions, then under measures, so locationName
	/// comes from dimensions. A name missing from all three makes ToString throw.
	/// </summary>
	internal static string LocationCsv(JArray rows) {
		var names = new[]{"recordId","revision","part","entity","state","number","date","programId","programName",
			"periodId","periodName","locationId","locationName","locationBasis","locationSourceRecordId","locationAssignmentId"}
			.Concat(ReportMeasures).Append("sourceSha256").ToArray();
		var csv = new System.Text.StringBuilder(string.Join(',', names) + "\n");
		foreach (var row in rows.OfType<JObject>()) {
			csv.Append(string.Join(',', names.Select(k => ExportCell((row[k] ?? row["dimensions"]?[k] ?? row["measures"]?[k])!.ToString()!)))).Append('\n');
		}
		return csv.ToString();
	}

	static JObject LocationReport(JObject q, JObject r, JObject result) {
		Check(S(r, "format", 60) == "almanac.finance.management.locations.v1" &&
			S(r, "locationBasis", 60) == "approved_financial_annotation_or_not_recorded" &&
			N(r, "locationId", 0, long.MaxValue) == q.Value<long>("locationId"));
		Check((r["annotations"] is JArray && ((JArray)r["annotations"]!).Count <= 2000) &&
			(r["rows"] is JArray && ((JArray)r["rows"]!).Count <= 2000));
		// Annotations must be approved and strictly ascending by id, and they are keyed by id so
		// that rows can find them.
		var annotations = new System.Collections.Generic.Dictionary<long, JObject>();
		long previous = 0;
		foreach (var token in (JArray)r["annotations"]!) {
			Check(token is JObject);
			var item = LocationItem((JObject)token);
			var id = item.Value<long>("id");
			Check(id > previous && item.Value<string>("state") == "approved");
			previous = id;
			annotations.Add(id, item);
		}
		var used = new System.Collections.Generic.HashSet<long>();
		// The copy of the whole response is overwritten field by field below until it becomes the
		// location-free base report.
		var locations = (JObject)r.DeepClone();
		var rows = new JArray();
		foreach (var entry in (JArray)r["rows"]!) {
			Check(entry is JObject);
			var row = (JObject)entry;
			Check(row["dimensions"] is JObject);
			var chosen = (JObject)row["dimensions"]!;
			Exact(chosen, ["programId","programName","periodId","periodName","locationId","locationName","locationBasis"]);
			var locationId = N(chosen, "locationId", 0, long.MaxValue);
			var assignment = N(row, "locationAssignmentId", 0, long.MaxValue);
			var sourceRecord = N(row, "locationSourceRecordId", 1, long.MaxValue);
			var entity = S(row, "entity", 20);
			Check(q.Value<long>("locationId") == 0 || locationId == q.Value<long>("locationId"));
			// Assignment 0 marks an unassigned row, which must have location 0, an empty name and
			// the basis not_recorded.
			if (assignment == 0) {
				Check(locationId == 0 && S(chosen, "locationName", 150, true) == "" &&
					S(chosen, "locationBasis", 40) == "not_recorded");
			} else {
				Check(annotations.TryGetValue(assignment, out var annotation));
				used.Add(assignment);
				var origin = annotation!["source"]!;
				Check(annotation["fields"]!.Value<long>("recordId") == sourceRecord &&
					origin["location"]!.Value<long>("id") == locationId &&
					origin["location"]!.Value<string>("name") == S(chosen, "locationName", 150) &&
					S(chosen, "locationBasis", 40) == "approved_financial_annotation");
				var src = origin["record"]!;
				var sourceEntity = src.Value<string>("entity");
				// Invoices and credit notes derive from a charge record and staff payouts from a
				// staff accrual, so a credit_note row must point to a source of entity charge.
				Check(sourceEntity == (entity is "invoice" or "credit_note" ? "charge" : entity == "staff_payout" ? "staff_accrual" : entity));
				// The measure comes from the row entity. Any unlisted entity, such as
				// staff_accrual, falls through to staffAccrued.
				var measure = entity switch { "invoice" => "invoicedGross", "credit_note" => "creditedGross",
					"staff_payout" => "staffPaid", "charge" => "chargedGross", "payment" => "receivedGross",
					"refund" => "refundPaid", _ => "staffAccrued" };
				Check(row["measures"]!.Value<long>(measure) == Money(src.Value<string>("amount"), false));
				// Source digests are compared only when the row entity is the source's own entity.
				if (entity != "invoice" && entity != "credit_note" && entity != "staff_payout") {
					Check(src.Value<string>("sourceSha256") == row.Value<string>("sourceSha256"));
				}
			}
			// Derived entities may carry their own recordId, while every other row's recordId must
			// equal the source record.
			Check(entity is "invoice" or "credit_note" or "staff_payout" || sourceRecord == row.Value<long>("recordId"));
			// The projection removes the location fields so the row looks like one from a report
			// without recorded locations.
			var projected = (JObject)row.DeepClone();
			projected.Remove("locationSourceRecordId");
			projected.Remove("locationAssignmentId");
			projected["dimensions"]!["locationId"] = 0;
			projected["dimensions"]!["locationBasis"] = "not_recorded";
			((JObject)projected["dimensions"]!).Remove("locationName");
			rows.Add(projected);
		}
		// Every supplied annotation must be used by at least one row.
		Check(used.SetEquals(annotations.Keys));
		locations["centerFinanceReportsVersion"] = 1; locations["format"] = "almanac.finance.management.v1";
		locations["locationBasis"] = "not_recorded_in_immutable_source"; locations["rows"] = rows;
		locations["groups"] = new JArray(rows.OfType<JObject>().GroupBy(ReportGroupKey).OrderBy(g => g.Key, StringComparer.Ordinal)
			.Select(g => new JObject { ["dimensions"] = g.First()["dimensions"]!.DeepClone(), ["rowCount"] = g.Count(), ["totals"] = ReportTotals(g) }));
		locations["csv"] = ReportCsv(rows);
		// Convert.ToHexString produces uppercase hex.
		locations["csvSha256"] = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(locations.Value<string>("csv")!)));
		// The last argument is true only when the request filters on a location.
		Report(q, locations, new JObject(), q.Value<long>("locationId") > 0);
		// Keys such as "1/2/10" are compared as ordinal strings, so "1/2/0" < "1/2/10" < "1/2/3".
		// The server's groups must appear in exactly this order.
		var source = ((JArray)r["rows"]!).OfType<JObject>().GroupBy(row => row["dimensions"]!.Value<long>("programId") + "/" + row["dimensions"]!.Value<long>("periodId") + "/" + row["dimensions"]!.Value<long>("locationId")).OrderBy(g => g.Key, StringComparer.Ordinal).ToArray();
		Check(r["groups"] is JArray && ((JArray)r["groups"]!).Count == source.Length);
		for (var i = 0; i < source.Length; i++) {
			var group = r["groups"]![i] as JObject;
			Check(group != null);
			Exact(group!, ["dimensions","rowCount","totals"]);
			var expected = (JObject)source[i].First()["dimensions"]!.DeepClone();
			// Distinct location names in a group are sorted ordinally and joined, so "North" and
			// "Annex" give "Annex / North".
			expected["locationName"] = string.Join(" / ", source[i].Select(row => row["dimensions"]!.Value<string>("locationName")!).Distinct().OrderBy(n => n, StringComparer.Ordinal));
			Check(JToken.DeepEquals(group!["dimensions"], expected) && N(group, "rowCount", 1, 2000) == source[i].Count() &&
				JToken.DeepEquals(group["totals"], ReportTotals(source[i])));
		}
		// The CSV text and its uppercase-hex SHA-256 are both recomputed from the raw rows and
		// must match the response.
		var csv = LocationCsv((JArray)r["rows"]!);
		Check(r["csv"] is { Type: JTokenType.String } && r.Value<string>("csv") == csv && Digest(r, "csvSha256") == Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(csv))));
		// Only these fields reach the caller, and each is copied as a clone.
		foreach (var f in new[]{"format","from","until","programId","periodId","locationId","timeZone","generatedAtUtc",
				"balanceBasis","dateBasis","locationBasis","cashAttribution","recordCount","rowCount",
				"csv","csvSha256","rows","groups","totals","annotations"}) { result[f] = r[f]!.DeepClone(); }
		return result;
	}

	static void PackageClosureInput(JObject f) {
		Exact(f, ["packageId", "expectedPackageRevision", "date", "forfeitRemaining", "basisReference", "basisSha256"]);
		N(f, "packageId", 1, long.MaxValue);
		// The upper bound leaves room for the revision + 2 checked on withdraw without overflowing
		// int.
		N(f, "expectedPackageRevision", 1, int.MaxValue - 2);
		Date(f, "date");
		// A closure is accepted only when forfeitRemaining is true.
		Check(B(f, "forfeitRemaining"));
		S(f, "basisReference", 250);
		Digest(f, "basisSha256");
	}

	static void PackageClosureSource(JObject payload) {
		Check(payload["source"] is JObject && payload["source"]!["package"] is JObject &&
			payload["source"]!["usages"] is JArray usages && usages.Count <= 1000);
		var source = (JObject)payload["source"]!;
		Check(source["package"]!.Value<string>("entity") == "package");
		var package = Item((JObject)source["package"]!);
		var input = (JObject)payload["input"]!;
		// Dates are compared as ordinal strings, so the closure date may not precede the package's
		// issuedOn.
		Check(package.Value<string>("state") == "approved" && package.Value<long>("id") == input.Value<long>("packageId") &&
			package.Value<int>("revision") == input.Value<int>("expectedPackageRevision") &&
			string.CompareOrdinal(input.Value<string>("date"), package["payload"]!.Value<string>("issuedOn")) >= 0);
		var used = N(source, "usedUnits", 0, 100000000);
		var remaining = N(source, "remainingUnits", 0, 100000000);
		// Used and remaining units must account for every initial unit. For example, 10 initial
		// units split as 7 used and 3 remaining.
		Check(used + remaining == package["payload"]!.Value<long>("initialUnits"));
		long sum = 0;
		var ids = new System.Collections.Generic.HashSet<long>();
		foreach (var token in (JArray)source["usages"]!) {
			Check(token is JObject && token.Value<string>("entity") == "usage");
			var row = Item((JObject)token);
			// Usages must have unique ids, be approved, belong to this package and fall on or
			// before the closure date. Their consumedUnits must sum to usedUnits.
			Check(ids.Add(row.Value<long>("id")) && row.Value<string>("state") == "approved" &&
				row["payload"]!["input"]!.Value<long>("packageId") == package.Value<long>("id") &&
				string.CompareOrdinal(row["payload"]!["source"]!["term"]!.Value<string>("date"), input.Value<string>("date")) <= 0);
			sum += row["payload"]!.Value<long>("consumedUnits");
		}
		Check(sum == used && payload.Value<string>("amount") == "0.00");
	}

	/// <summary>
	/// Because &amp;&amp; binds tighter than ||, an issue always has effects, while a withdraw has
	/// effects only if the closure had been approved.
	/// </summary>
	static bool PackageClosureEffects(JObject item, string command)
		=> item.Value<string>("entity") == "package_closure" &&
			(command == "issue" || command == "withdraw" && item.Value<long>("approvedBy") > 0);

	static void PackageClosureReceipt(JObject r, JObject item, JArray effects) {
		var withdrawn = r.Value<string>("command") == "withdraw";
		// The actor must be Owner or Direktor. A withdraw leaves the closure cancelled and an
		// issue leaves it issued, and in both cases there is exactly one effect.
		Check((r.Value<int>("actorRole") is (int)User_Role.Owner or (int)User_Role.Direktor) && item.Value<string>("state") == (withdrawn ? "cancelled" : "issued") && effects.Count == 1 && r["details"] is JObject);
		var d = (JObject)r["details"]!;
		var source = item["payload"]!["source"]!["package"]!;
		Check(N(d, "closureId", 1, long.MaxValue) == item.Value<long>("id") && N(d, "packageId", 1, long.MaxValue) == source.Value<long>("id"));
		var restored = effects[0]!["item"]!;
		// The restored package keeps its payload. Its revision rises by 1 on issue and by 2 on
		// withdraw, so revision 4 becomes 5 or 6.
		Check(restored.Value<string>("entity") == "package" && restored.Value<string>("state") == "approved" &&
			restored.Value<long>("id") == source.Value<long>("id") &&
			restored.Value<int>("revision") == source.Value<int>("revision") + (withdrawn ? 2 : 1) &&
			JToken.DeepEquals(restored["payload"], source["payload"]));
	}
}
