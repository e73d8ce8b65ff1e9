/*
 * Checks Center resource requests before they are sent, then checks each server response against
 * that same request and returns a rebuilt copy that holds only the checked fields. ValidateInput
 * builds an allowed-key list for each action and rejects any request that carries another key.
 * Validate runs ValidateInput first, then goes by action to Receipt, Header, Asset or Reservation.
 * Every helper reports a failure through Check, and Validate turns any exception into one
 * AlmanacContractException that carries the caller's uncertain flag.
 */
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;
using System.Text;
using root;

namespace Almanac;

/// <summary>
/// Request, response, receipt and lost-response contracts for Center-owned resources. Mutation responses are
/// proven against the same trusted request.
/// </summary>
internal static class CenterResourceContract
{
	/// <summary>
	/// The read-only actions; "center_resource_save" is the one mutating action, and Handles
	/// accepts it alongside these.
	/// </summary>
	internal static readonly string[] Reads =
	[
		"center_resource_assets", "center_resource_terms", "center_resource_reservations",
		"center_resource_get", "center_resource_history", "center_resource_status"
	];
	internal static bool Handles(JObject q) => Reads.Contains(q.Value<string>("action")) || q.Value<string>("action") == "center_resource_save";

	/// <summary>
	/// The single failure path for all the helpers below; Validate catches it and replaces it with
	/// a contract exception.
	/// </summary>
	private static void Check(bool condition)
	{
		if (!condition) throw new AlmanacValueException(false);
	}

	/// <summary>
	/// Requires a real JSON string, not a number or null, of at most max characters;
	/// whitespace-only or empty values pass only when empty is true.
	/// </summary>
	private static string S(JObject o, string k, int max, bool empty = false)
	{
		Check(o[k] is { Type: JTokenType.String });
		var v = o.Value<string>(k);
		Check(v.Length <= max && (empty || !string.IsNullOrWhiteSpace(v)));
		return v;
	}

	/// <summary>
	/// Requires an integer token that also parses as a long, so an integer outside the long range
	/// fails here instead of converting; the default min of 1 makes ids positive unless a caller
	/// passes 0.
	/// </summary>
	private static long N(JObject o, string k, long min = 1, long max = long.MaxValue)
	{
		Check(o[k] is { Type: JTokenType.Integer } && long.TryParse(o[k]!.ToString(), out _));
		var v = o.Value<long>(k);
		Check(v >= min && v <= max);
		return v;
	}

	private static bool B(JObject o, string k)
	{
		Check(o[k] is { Type: JTokenType.Boolean });
		return o.Value<bool>(k);
	}

	/// <summary>
	/// Length 10 plus the exact invariant pattern, so "2024-1-5" or a value with a time part fails.
	/// </summary>
	private static string Date(JObject o, string k)
	{
		var v = S(o, k, 10);
		Check(DateOnly.TryParseExact(v, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out _));
		return v;
	}

	/// <summary>
	/// Minute-precision local timestamps with a literal T; reservation start and end and term times
	/// are checked in this shape.
	/// </summary>
	private static void Time(string wire) => Check(DateTime.TryParseExact(wire, "yyyy-MM-dd'T'HH:mm", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out _));

	/// <summary>
	/// Comparing with the "D" round-trip accepts only the lowercase hyphenated form, so an
	/// uppercase or braced GUID fails even though it parses.
	/// </summary>
	private static string Uuid(JObject o)
	{
		var v = S(o, "requestId", 36);
		Check(Guid.TryParseExact(v, "D", out var g) && g != Guid.Empty && v == g.ToString("D"));
		return v;
	}

	/// <summary>
	/// Copies only the named keys into a fresh object, so the returned values share no tokens with
	/// the input; every key named must already have been checked as present.
	/// </summary>
	private static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k]!.DeepClone())));

	/// <summary>
	/// Fails on any property outside keys, but does not require each key to be present; the
	/// per-field helpers enforce presence.
	/// </summary>
	private static void Keys(JObject o, IEnumerable<string> keys) => Check(o.Properties().All(p => keys.Contains(p.Name)));

	/// <summary>
	/// Shared by request input (input true) and stored rows (input false). Only input mode rejects
	/// extra keys and requires expectedLocationRevision; in row mode extra keys are just dropped by
	/// Keep.
	/// </summary>
	private static JObject Fields(JObject f, bool input)
	{
		var kind = S(f, "kind", 16);
		var allowed = new List<string> { "kind", "name", "notes" };
		S(f, "name", 150);
		S(f, "notes", 1000, true);
		if (kind == "location")
		{
			allowed.AddRange(["address", "city", "contact", "phone", "email"]);
			S(f, "address", 250);
			S(f, "city", 100);
			S(f, "contact", 150, true);
			S(f, "phone", 40, true);
			S(f, "email", 150, true);
		}
		else
		{
			Check(kind == "room" || kind == "equipment");
			allowed.Add("locationId");
			N(f, "locationId");
			// Optimistic-concurrency token for the parent location, bounded to int range like the
			// other revisions.
			if (input) { allowed.Add("expectedLocationRevision"); N(f, "expectedLocationRevision", 1, int.MaxValue); }
			if (kind == "room") { allowed.Add("capacity"); N(f, "capacity", 1, 10000); }
			else
			{
				allowed.AddRange(["quantity", "unit", "condition"]);
				N(f, "quantity", 1, 100000);
				S(f, "unit", 40);
				var condition = S(f, "condition", 16);
				Check(condition == "available" || condition == "maintenance");
			}
		}
		if (input) Keys(f, allowed);
		return Keep(f, allowed.ToArray());
	}

	/// <summary>
	/// A location must carry locationId 0 on the row, while a room or equipment row must repeat the
	/// locationId found inside its fields, and the row kind must equal fields.kind.
	/// </summary>
	private static JObject Asset(JObject row)
	{
		N(row, "id"); N(row, "revision", 1, int.MaxValue);
		var state = S(row, "state", 16);
		Check(state == "active" || state == "archived");
		var kind = S(row, "kind", 16);
		var locationId = N(row, "locationId", 0);
		Check(row["fields"] is JObject);
		var f = Fields((JObject)row["fields"]!, false);
		Check(f.Value<string>("kind") == kind && (kind == "location" ? locationId == 0 : locationId == f.Value<long>("locationId")));
		var o = Keep(row, "id", "revision", "state", "kind", "locationId");
		o["fields"] = f;
		return o;
	}

	/// <summary>
	/// history is true for past snapshots, which carry no effective or holdsStock flags.
	/// </summary>
	private static JObject Reservation(JObject row, bool history = false)
	{
		N(row, "id"); N(row, "revision", 1, int.MaxValue);
		var state = S(row, "state", 16);
		Check(state == "reserved" || state == "released");
		N(row, "termId"); N(row, "termRevision", 1, int.MaxValue); N(row, "roomId");
		var start = S(row, "start", 16); var end = S(row, "end", 16);
		Time(start); Time(end);
		// Both values have a fixed width, so an ordinal compare is chronological; the first 10
		// characters must match, so a reservation cannot cross midnight.
		Check(start[..10] == end[..10] && string.CompareOrdinal(start, end) < 0);
		Check(row["snapshot"] is JObject);
		var s = (JObject)row["snapshot"]!;
		var location = N(s, "locationId");
		S(s, "termTitle", 500, true);
		Check(s["assets"] is JArray && s["equipment"] is JArray);
		var assets = ((JArray)s["assets"]!).OfType<JObject>().Select(Asset).ToList();
		// Two to 22 distinct assets: one location, one room and up to 20 equipment items, the same
		// cap the save request puts on equipment.
		Check(assets.Count == ((JArray)s["assets"]!).Count && assets.Count is >= 2 and <= 22 && assets.Select(a => a.Value<long>("id")).Distinct().Count() == assets.Count);
		Check(assets.Count(a => a.Value<string>("kind") == "location" && a.Value<long>("id") == location) == 1 &&
			assets.Count(a => a.Value<string>("kind") == "room" && a.Value<long>("id") == row.Value<long>("roomId") && a.Value<long>("locationId") == location) == 1);
		var equipment = new JArray(); var ids = new HashSet<long>();
		foreach (var token in (JArray)s["equipment"]!)
		{
			Check(token is JObject);
			var item = (JObject)token;
			var id = N(item, "id"); var quantity = N(item, "quantity", 1, 100000);
			// Each equipment line names a distinct equipment asset in the same location whose
			// stocked quantity covers the reserved amount, e.g. quantity 3 against a stock of 5
			// passes.
			Check(ids.Add(id) && assets.Any(a => a.Value<long>("id") == id && a.Value<string>("kind") == "equipment" && a.Value<long>("locationId") == location && a["fields"]!.Value<long>("quantity") >= quantity));
			equipment.Add(Keep(item, "id", "quantity"));
		}
		// With one location, one room and distinct equipment ids already matched, this count
		// leaves no room for stray assets: three equipment lines require exactly five assets.
		Check(assets.Count == equipment.Count + 2);
		var o = Keep(row, "id", "revision", "state", "termId", "termRevision", "start", "end", "roomId");
		o["snapshot"] = new JObject { ["locationId"] = location, ["termTitle"] = s["termTitle"]!.DeepClone(), ["assets"] = new JArray(assets), ["equipment"] = equipment };
		if (!history)
		{
			var effective = B(row, "effective");
			var holds = B(row, "holdsStock");
			// Stock is held exactly while the state is reserved, and a reservation can be
			// effective only if it holds stock.
			Check(holds == (state == "reserved") && (!effective || holds));
			o["effective"] = effective;
			o["holdsStock"] = holds;
		}
		return o;
	}

	internal static void ValidateInput(JObject q)
	{
		Check(Handles(q));
		InstitutionId.Read(S(q, "companyGuid", 36));
		N(q, "expectedActorUserId", 1, int.MaxValue);
		// The range check covers the numeric span and the next line narrows it to the three roles,
		// rejecting any other enum value that falls inside that span.
		var role = N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Manager);
		Check(role is (int)User_Role.Owner or (int)User_Role.Direktor or (int)User_Role.Manager);
		var action = S(q, "action", 40);
		var keys = new List<string> { "companyGuid", "action", "expectedActorUserId", "expectedActorRole" };
		if (action == "center_resource_status") { keys.Add("requestId"); Uuid(q); }
		else if (action is "center_resource_get" or "center_resource_history" or "center_resource_save")
		{
			keys.AddRange(["entity", "id"]);
			var entity = S(q, "entity", 16);
			Check(entity == "asset" || entity == "reservation");
			// An id of 0 is allowed only when a save creates a record; the command is read here
			// before it is checked further down.
			N(q, "id", action == "center_resource_save" && q.Value<string>("command") == "create" ? 0 : 1, long.MaxValue);
			if (action == "center_resource_history")
			{
				keys.AddRange(["expectedRevision", "beforeId"]);
				N(q, "expectedRevision", 1, int.MaxValue);
				// beforeId 0 asks for the newest history page; Validate treats it as an upper
				// bound of long.MaxValue.
				N(q, "beforeId", 0, long.MaxValue);
			}
			if (action == "center_resource_save")
			{
				keys.AddRange(["expectedCenterResourceVersion", "requestId", "expectedRevision", "command", "reason"]);
				Check(AlmanacContract.Supports(q, "expectedCenterResourceVersion"));
				Uuid(q);
				var command = S(q, "command", 16);
				Check(command == "create" || command == "update" || (entity == "asset" && command == "archive") || (entity == "reservation" && command == "release"));
				// The cap is one below int.MaxValue, so the receipt's expectedRevision + 1 still
				// fits in int range.
				var expected = N(q, "expectedRevision", command == "create" ? 0 : 1, int.MaxValue - 1);
				if (command == "create") Check(q.Value<long>("id") == 0 && expected == 0);
				S(q, "reason", 1000);
				if (command is "create" or "update")
				{
					keys.Add("fields");
					Check(q["fields"] is JObject);
					var f = (JObject)q["fields"]!;
					if (entity == "asset") Fields(f, true);
					else
					{
						// Reservation fields must name every referenced term, location and room
						// together with the revision each was read at.
						Keys(f, ["termId", "expectedTermRevision", "locationId", "expectedLocationRevision", "roomId", "expectedRoomRevision", "equipment"]);
						foreach (var k in new[] { "termId", "expectedTermRevision", "locationId", "expectedLocationRevision", "roomId", "expectedRoomRevision" })
							N(f, k, 1, k.StartsWith("expected", StringComparison.Ordinal) ? int.MaxValue : long.MaxValue);
						Check(f["equipment"] is JArray && ((JArray)f["equipment"]!).Count <= 20);
						var equipmentIds = new HashSet<long>();
						foreach (var t in (JArray)f["equipment"]!)
						{
							Check(t is JObject);
							var item = (JObject)t;
							Keys(item, ["id", "expectedRevision", "quantity"]);
							Check(equipmentIds.Add(N(item, "id")));
							N(item, "expectedRevision", 1, int.MaxValue);
							N(item, "quantity", 1, 100000);
						}
					}
				}
			}
		}
		else
		{
			// List actions page by number; page stays within 0..100000 whatever the filter.
			keys.Add("page"); N(q, "page", 0, 100000);
			if (action == "center_resource_assets")
			{
				keys.AddRange(["kind", "locationId", "state"]);
				var kind = S(q, "kind", 16);
				Check(kind == "all" || kind == "location" || kind == "room" || kind == "equipment");
				var state = S(q, "state", 16);
				Check(state == "active" || state == "all");
				N(q, "locationId", 0);
			}
			else
			{
				keys.Add("date");
				Date(q, "date");
				if (action == "center_resource_reservations") { keys.Add("locationId"); N(q, "locationId", 0); }
			}
		}
		Keys(q, keys);
	}

	/// <summary>
	/// Every response must echo the caller's institution, actor, role and action, which binds the
	/// response to the request that was checked.
	/// </summary>
	private static JObject Header(JObject q, JObject r, string action)
	{
		Check(AlmanacContract.Supports(r, "centerResourceVersion"));
		AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid")!);
		Check(N(r, "actorUserId", 1, int.MaxValue) == q.Value<long>("expectedActorUserId") &&
			N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager) == q.Value<long>("expectedActorRole") && S(r, "action", 40) == action);
		B(r, "canWrite");
		Date(r, "businessDate");
		return Keep(r, "centerResourceVersion", "companyGuid", "actorUserId", "actorRole", "action", "canWrite", "businessDate");
	}

	private static JObject Receipt(JObject q, JObject r, bool status)
	{
		var o = Header(q, r, "center_resource_save");
		// The operation must be the fixed tag that is also used as the hash prefix below.
		Check(Uuid(r) == q.Value<string>("requestId") && S(r, "operation", 40) == "almanac.kindergarten");
		var hash = S(r, "requestHash", 64);
		// Exactly 64 hex digits, the length of a SHA-256 digest in hex.
		Check(hash.Length == 64 && hash.All(Uri.IsHexDigit));
		N(r, "id"); N(r, "revision", 1, int.MaxValue); N(r, "eventId");
		var entity = S(r, "entity", 16); var command = S(r, "command", 16);
		Check(entity == "asset" || entity == "reservation");
		Check(command == "create" || command == "update" || (entity == "asset" && command == "archive") || (entity == "reservation" && command == "release"));
		if (!status)
		{
			// Proves the receipt belongs to this request: the new revision is expected + 1 (update
			// at 4 gives 5, create at 0 gives 1), and the hash must equal the uppercase hex
			// SHA-256 of the tag, a newline and the compact request JSON. Status lookups skip this
			// because the status request does not carry the original save.
			Check(entity == q.Value<string>("entity") && command == q.Value<string>("command") && r.Value<long>("revision") == q.Value<long>("expectedRevision") + 1 &&
				(q.Value<long>("id") == 0 || q.Value<long>("id") == r.Value<long>("id")) && hash == Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes("almanac.kindergarten\n" + q.ToString(Newtonsoft.Json.Formatting.None)))));
		}
		foreach (var key in new[] { "requestId", "requestHash", "operation", "entity", "id", "revision", "eventId", "command" }) o[key] = r[key]!.DeepClone();
		return o;
	}

	/// <summary>
	/// uncertain is passed through unchanged so the caller can tell whether a failed save may still
	/// have been applied.
	/// </summary>
	internal static JObject Validate(JObject q, JObject r, bool uncertain)
	{
		try
		{
			ValidateInput(q);
			var action = q.Value<string>("action")!;
			if (action == "center_resource_save") return Receipt(q, r, false);
			var o = Header(q, r, action);
			if (action == "center_resource_status")
			{
				Check(Uuid(r) == q.Value<string>("requestId"));
				var status = S(r, "status", 16);
				// unknown must come with a null receipt and completed with a full receipt, so a
				// lost save response is reported either as not found or as proven.
				Check(status == "unknown" || status == "completed");
				o["requestId"] = q["requestId"]!.DeepClone(); o["status"] = status;
				if (status == "completed") { Check(r["receipt"] is JObject); o["receipt"] = Receipt(q, (JObject)r["receipt"]!, true); }
				else { Check(r["receipt"] is { Type: JTokenType.Null }); o["receipt"] = null; }
				return o;
			}
			if (action is "center_resource_get" or "center_resource_history")
			{
				Check(S(r, "entity", 16) == q.Value<string>("entity") && r["item"] is JObject);
				var item = q.Value<string>("entity") == "asset" ? Asset((JObject)r["item"]!) : Reservation((JObject)r["item"]!);
				Check(item.Value<long>("id") == q.Value<long>("id"));
				o["entity"] = q["entity"]!.DeepClone(); o["item"] = item;
				if (action == "center_resource_get") return o;
				// The returned item must still be at the revision the caller paged against, and a
				// page holds at most 20 events.
				Check(item.Value<long>("revision") == q.Value<long>("expectedRevision") && r["items"] is JArray && ((JArray)r["items"]!).Count <= 20);
				var items = new JArray(); var previous = q.Value<long>("beforeId") == 0 ? long.MaxValue : q.Value<long>("beforeId");
				foreach (var token in (JArray)r["items"]!)
				{
					Check(token is JObject);
					var e = (JObject)token;
					// Ids must fall strictly below beforeId and keep decreasing, e.g. beforeId 100
					// then 97, 80, 12.
					var id = N(e, "id"); Check(id < previous); previous = id;
					N(e, "actorUserId", 1, int.MaxValue); N(e, "actorRole", (int)User_Role.Owner, (int)User_Role.Manager);
					// No event may be newer than the item's current revision.
					var revision = N(e, "revision", 1, item.Value<long>("revision"));
					var command = S(e, "command", 16);
					Check(command is "create" or "update" or "archive" or "release");
					S(e, "reason", 1000);
					// Only timestamps with a zero offset pass, so every createdAt is in UTC.
					Check(DateTimeOffset.TryParse(S(e, "createdAt", 50), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out var timestamp) && timestamp.Offset == TimeSpan.Zero && e["snapshot"] is JObject);
					var snapshot = q.Value<string>("entity") == "asset" ? Asset((JObject)e["snapshot"]!) : Reservation((JObject)e["snapshot"]!, true);
					Check(snapshot.Value<long>("id") == q.Value<long>("id") && snapshot.Value<long>("revision") == revision);
					var revisionItem = Keep(e, "id", "actorUserId", "actorRole", "revision", "command", "reason", "createdAt");
					revisionItem["snapshot"] = snapshot;
					items.Add(revisionItem);
				}
				var next = N(r, "nextBeforeId", 0);
				// A continuation cursor appears only after a full page of 20 and must equal the
				// last id returned; 0 means there is no next page.
				Check(next == 0 || (items.Count == 20 && next == previous));
				o["items"] = items; o["nextBeforeId"] = next;
				return o;
			}
			Check(r["items"] is JArray && ((JArray)r["items"]!).Count <= 25 && N(r, "page", 0) == q.Value<long>("page"));
			var hasMore = B(r, "hasMore");
			// hasMore is valid only with a full page of 25 items.
			Check(!hasMore || ((JArray)r["items"]!).Count == 25);
			o["page"] = q["page"]!.DeepClone(); o["hasMore"] = hasMore;
			var rows = new JArray(); long prior = 0;
			var filters = action == "center_resource_assets" ? new[] { "kind", "locationId", "state" } : action == "center_resource_terms" ? ["date"] : ["date", "locationId"];
			// The filters must come back exactly as sent, so a response built for other filters is
			// rejected.
			foreach (var key in filters) { Check(JToken.DeepEquals(q[key], r[key])); o[key] = r[key]!.DeepClone(); }
			foreach (var token in (JArray)r["items"]!)
			{
				Check(token is JObject);
				var row = (JObject)token;
				// List rows must come in strictly ascending id order; prior starts at 0 and ids
				// are at least 1.
				var id = N(row, "id"); Check(id > prior); prior = id;
				JObject item;
				if (action == "center_resource_assets")
				{
					item = Asset(row);
					// Every row must match the requested state, kind and location, and a location
					// filter also admits that location's own row, whose locationId is 0.
					Check((q.Value<string>("state") == "all" || item.Value<string>("state") == "active") && (q.Value<string>("kind") == "all" || item.Value<string>("kind") == q.Value<string>("kind")) &&
						(q.Value<long>("locationId") == 0 || item.Value<long>("locationId") == q.Value<long>("locationId") ||
							item.Value<string>("kind") == "location" && id == q.Value<long>("locationId")));
				}
				else if (action == "center_resource_reservations")
				{
					item = Reservation(row);
					// A reservation belongs to the requested date when its start date matches, and
					// a location filter is checked against the location in its snapshot.
					Check(item.Value<string>("start")[..10] == q.Value<string>("date") &&
						(q.Value<long>("locationId") == 0 || item["snapshot"]!.Value<long>("locationId") == q.Value<long>("locationId")));
				}
				else
				{
					N(row, "revision", 1, int.MaxValue); Check(Date(row, "date") == q.Value<string>("date")); S(row, "state", 16); S(row, "title", 500, true);
					var start = S(row, "startTime", 5); var end = S(row, "endTime", 5);
					// startTime and endTime are HH:mm values, validated by joining them to the row
					// date; their order is not compared.
					Time(row.Value<string>("date") + "T" + start); Time(row.Value<string>("date") + "T" + end);
					S(row, "status", 30); S(row, "legacyRoom", 500, true);
					item = Keep(row, "id", "revision", "state", "title", "date", "startTime", "endTime", "status", "legacyRoom");
				}
				rows.Add(item);
			}
			o["items"] = rows;
			return o;
		}
		catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
	}
}
