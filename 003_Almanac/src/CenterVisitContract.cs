/*
 * Validates center-visit requests and the server's JSON responses to them, field by field, and
 * returns deep-cloned copies of only the checked data. ValidateInput checks the shape of a
 * request. Validate runs ValidateInput first and then dispatches by action to Receipt, Header,
 * View, Item or the paging checks, all built on the small N, S, B, Date, Digest and Uuid readers.
 * Every reader fails through Check. Validate catches any exception and rethrows it as one
 * AlmanacContractException carrying the caller's uncertain flag. Many response fields are compared
 * back against the request, so the request must pass validation before the response is read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

/// <summary>
/// Stateless set of static checks. Nothing is cached between calls, so each method depends only on
/// the JSON objects passed in.
/// </summary>
internal static class CenterVisitContract
{
    /// <summary>
    /// Read-only actions this contract accepts. The only write action, center_visit_save, is
    /// matched separately in Handles and in Validate.
    /// </summary>
    internal static readonly string[] Reads =
    {
        "center_visit_sources","center_visit_page","center_visit_get","center_visit_preview",
        "center_visit_history","center_visit_status"
    };

    /// <summary>
    /// True for any action in Reads and for center_visit_save. ValidateInput relies on this as its
    /// first gate, so an unknown action is rejected before any other field is read.
    /// </summary>
    internal static bool Handles(JObject q)
        => Reads.Contains(q.Value<string>("action")!) || q.Value<string>("action") == "center_visit_save";

    /// <summary>
    /// Single failure point for every validation rule. Validate converts the exception thrown here
    /// into the contract exception.
    /// </summary>
    private static void Check(bool valid)
    {
        if (!valid) { throw new AlmanacValueException(false); }
    }

    /// <summary>
    /// Requires the object to have exactly the named properties: same count, and every property
    /// name listed. A missing key or an extra key both fail, because JSON property names are unique
    /// within an object.
    /// </summary>
    private static void Exact(JObject o, params string[] keys)
    {
        Check(o.Properties().Count() == keys.Length
            && o.Properties().All(p => keys.Contains(p.Name)));
    }

    /// <summary>
    /// Reads an integer that must be a JSON integer token, so 5.0 or "5" is rejected. It must also
    /// lie in [min, max]. The default min of 1 makes ids positive unless a caller passes 0.
    /// </summary>
    private static long N(JObject o, string k, long min = 1, long max = long.MaxValue)
    {
        Check(o[k] is { Type: JTokenType.Integer });
        var v = o.Value<long>(k);
        Check(v >= min && v <= max);
        return v;
    }

    /// <summary>
    /// Reads a JSON string of at most max UTF-16 characters. Blank or whitespace-only text is
    /// rejected unless empty is true. No caller in this class passes true.
    /// </summary>
    private static string S(JObject o, string k, int max, bool empty = false)
    {
        Check(o[k] is { Type: JTokenType.String });
        var v = o.Value<string>(k)!;
        Check(v.Length <= max && (empty || !string.IsNullOrWhiteSpace(v)));
        return v;
    }

    /// <summary>
    /// Requires a real JSON boolean, so 0 or "true" fails.
    /// </summary>
    private static bool B(JObject o, string k)
    {
        Check(o[k] is { Type: JTokenType.Boolean });
        return o.Value<bool>(k);
    }

    /// <summary>
    /// A date is a string of at most 10 characters that AlmanacValues.TryWireDate accepts. The
    /// original string is returned, and callers compare it as text.
    /// </summary>
    private static string Date(JObject o, string k)
    {
        var v = S(o, k, 10);
        Check(AlmanacValues.TryWireDate(v, out _));
        return v;
    }

    /// <summary>
    /// A digest must be exactly 64 uppercase hex characters. This matches what Convert.ToHexString
    /// produces for a SHA-256 hash in Receipt.
    /// </summary>
    private static string Digest(JObject o, string k)
    {
        var v = S(o, k, 64);
        Check(System.Text.RegularExpressions.Regex.IsMatch(v, "^[A-F0-9]{64}$", RegexOptions.CultureInvariant));
        return v;
    }

    /// <summary>
    /// requestId must round-trip through Guid "D" formatting unchanged. That means the lowercase
    /// hyphenated form only: braces or uppercase letters fail the equality, and the all-zero Guid
    /// is refused.
    /// </summary>
    private static string Uuid(JObject o)
    {
        var v = S(o, "requestId", 36);
        Check(System.Guid.TryParseExact(v, "D", out var g) && g != System.Guid.Empty && v == g.ToString("D"));
        return v;
    }

    /// <summary>
    /// Copies only the listed keys into a new object. A key that is absent becomes a null property,
    /// so callers pass keys they have already checked.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys)
        => new(keys.Select(k => new JProperty(k, o[k]?.DeepClone())));

    /// <summary>
    /// Returns the nested object itself, not a copy. Callers that keep it must clone it, which the
    /// validators do on their way out.
    /// </summary>
    private static JObject Object(JObject o, string k)
    {
        Check(o[k] is JObject);
        return (JObject)o[k]!;
    }

    /// <summary>
    /// Pattern precedence reads as (Owner through Manager) or Teacher. Callers first bound the
    /// value to Owner through Teacher with N, so this excludes any role between Manager and
    /// Teacher.
    /// </summary>
    private static bool Role(long role)
        => role is >= (int)User_Role.Owner and <= (int)User_Role.Manager or (int)User_Role.Teacher;

    /// <summary>
    /// Validates the command-specific fields object and returns a deep clone. Any unknown command
    /// throws through the default arm.
    /// </summary>
    internal static JObject Fields(string command, JObject f)
    {
        var keys = command switch
        {
            "arrive" => new[] { "bookingId", "childId", "expectedBookingRevision", "expectedChildRevision" },
            "depart" => new[]
            {
                "guardianId", "expectedGuardianRevision", "expectedPolicyRevision", "identityConfirmed"
            },
            "correct_departure" => new[]
            {
                "guardianId", "expectedGuardianRevision", "expectedPolicyRevision", "identityConfirmed",
                "basisReference", "basisSha256"
            },
            "void_closed" => new[] { "basisReference", "basisSha256" },
            _ => throw new AlmanacValueException(false)
        };
        // The exact key set means a depart request cannot carry basis fields. Only
        // correct_departure and void_closed carry them.
        Exact(f, keys);
        foreach (var k in keys)
        {
            // identityConfirmed must be present and true. A false value fails just like a missing
            // one.
            if (k == "identityConfirmed") { Check(B(f, k)); continue; }
            if (k == "basisReference") { S(f, k, 250); continue; }
            if (k == "basisSha256") { Digest(f, k); continue; }
            // Revision fields are limited to int.MaxValue - 1 so that the next revision still fits in
            // int. Plain ids may use the full long range.
            N(f, k, 1, k.EndsWith("Revision", StringComparison.Ordinal) ? int.MaxValue - 1 : long.MaxValue);
        }
        // The clone is what ValidateInput discards and what the preview check compares with
        // JToken.DeepEquals.
        return (JObject)f.DeepClone();
    }

    /// <summary>
    /// Checks the request alone. Each reader enforces its field's type and range, and the keys set
    /// collects the names allowed for this action, so the final line can reject anything extra.
    /// </summary>
    internal static void ValidateInput(JObject q)
    {
        Check(Handles(q));
        // The raw companyGuid string is read here; Header later compares the response's
        // institution against it.
        InstitutionId.Read(S(q, "companyGuid", 36));
        N(q, "expectedActorUserId", 1, int.MaxValue);
        var role = N(q, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Teacher);
        // N bounds the role to Owner through Teacher, and Role then removes values between Manager
        // and Teacher.
        Check(Role(role));
        var a = S(q, "action", 30);
        var keys = new HashSet<string> { "companyGuid", "action", "expectedActorUserId", "expectedActorRole" };
        // Save and status both carry a requestId. A status query reuses it to look up the outcome
        // of an earlier save.
        if (a is "center_visit_save" or "center_visit_status") { keys.Add("requestId"); Uuid(q); }
        if (a is "center_visit_get" or "center_visit_history") { keys.Add("id"); N(q, "id"); }
        // beforeId 0 means start from the newest entry. Validate maps it to long.MaxValue when
        // paging.
        if (a is "center_visit_sources" or "center_visit_page" or "center_visit_history")
        { keys.Add("beforeId"); N(q, "beforeId", 0); }
        // Page mode "open" lists open visits and mode "day" lists the visits of one arrival date.
        // The date is required in both modes.
        if (a == "center_visit_page")
        {
            keys.UnionWith(["mode", "date"]);
            var mode = S(q, "mode", 8);
            Check(mode is "open" or "day");
            Date(q, "date");
        }
        // Preview and save share the command, target id, revision and fields, so a preview can be
        // replayed as a save.
        if (a is "center_visit_preview" or "center_visit_save")
        {
            keys.UnionWith(["command", "id", "expectedRevision", "fields"]);
            var c = S(q, "command", 24);
            // Fields is run only for its checks here. The command is read first because it selects
            // the required field set.
            Fields(c, Object(q, "fields"));
            var id = N(q, "id", 0);
            // int.MaxValue - 1 is the highest revision the request may expect, because the saved item
            // must then have revision + 1, which still fits in int.
            var rev = N(q, "expectedRevision", 0, int.MaxValue - 1);
            // Arrive creates a visit, so it must name id 0 and revision 0. Every other command
            // targets an existing visit with positive id and revision.
            Check(c == "arrive" ? id == 0 && rev == 0 : id > 0 && rev > 0);
            // Corrections and voids are limited to Owner or Direktor, a narrower set than the
            // roles Role accepts.
            if (c is "correct_departure" or "void_closed")
            {
                Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
            }
        }
        // A save also pins the contract version to 1, a 64-hex scope digest, a non-blank reason of
        // up to 1000 characters, and confirmed = true.
        if (a == "center_visit_save")
        {
            keys.UnionWith(["expectedCenterVisitVersion", "expectedScope", "reason", "confirmed"]);
            Check(N(q, "expectedCenterVisitVersion") == 1);
            Digest(q, "expectedScope");
            S(q, "reason", 1000);
            Check(B(q, "confirmed"));
        }
        // Missing keys have already failed in the readers above, so this only rejects keys not
        // allowed for the action.
        Check(q.Properties().All(p => keys.Contains(p.Name)));
    }

    /// <summary>
    /// A reference is an id, a revision in [1, int.MaxValue] and a non-blank name no longer than
    /// max. The default limit is 500; Source passes 150 for period, room and location.
    /// </summary>
    private static JObject Reference(JObject r, int max = 500)
    {
        Exact(r, "id", "revision", "name");
        N(r, "id");
        N(r, "revision", 1, int.MaxValue);
        S(r, "name", max);
        return (JObject)r.DeepClone();
    }

    /// <summary>
    /// Validates the booking snapshot stored with a visit.
    /// </summary>
    private static JObject Source(JObject s)
    {
        Exact(s, "child", "booking", "term", "enrollment", "program", "group", "period", "room",
            "location", "reservationId", "reservationRevision", "contractId", "contractRevision",
            "contractSourceSha256");
        // The child, booking, enrollment, program, group and term ids are added to one set, so
        // these six must all differ. Period, room and location ids stay outside the set and may
        // repeat them.
        var ids = new HashSet<long>();
        foreach (var p in new[] { "child", "booking", "enrollment", "program", "group" })
        {
            var r = Reference(Object(s, p));
            Check(ids.Add(r.Value<long>("id")));
        }
        Reference(Object(s, "period"), 150);
        Reference(Object(s, "room"), 150);
        Reference(Object(s, "location"), 150);
        var term = Object(s, "term");
        Exact(term, "id", "revision", "name", "date", "startTime", "endTime", "staffId");
        Check(ids.Add(N(term, "id")));
        N(term, "revision", 1, int.MaxValue);
        S(term, "name", 500);
        Date(term, "date");
        // Times must be exact HH:mm in 24-hour form, and the end must come strictly after the
        // start. For example, 08:00 to 08:00 fails.
        Check(TimeOnly.TryParseExact(S(term, "startTime", 5), "HH:mm",
                System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
                out var start)
            && TimeOnly.TryParseExact(S(term, "endTime", 5), "HH:mm",
                System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
                out var end)
            && end > start);
        N(term, "staffId");
        N(s, "reservationId");
        N(s, "reservationRevision", 1, int.MaxValue);
        N(s, "contractId");
        N(s, "contractRevision", 1, int.MaxValue);
        Digest(s, "contractSourceSha256");
        return (JObject)s.DeepClone();
    }

    /// <summary>
    /// Attendance comes in two shapes. With id 0 there is no record: revision 0, state none, status
    /// unrecorded or conflict. With a positive id there is a stored record: revision &gt; 0, state
    /// draft or final, status present, absent or announced.
    /// </summary>
    private static JObject Attendance(JObject o)
    {
        Exact(o, "id", "revision", "state", "status");
        var id = N(o, "id", 0);
        var rev = N(o, "revision", 0, int.MaxValue);
        var state = S(o, "state", 16);
        var status = S(o, "status", 16);
        Check(id == 0
            ? rev == 0 && state == "none" && status is "unrecorded" or "conflict"
            : rev > 0 && state is "draft" or "final" && status is "present" or "absent" or "announced");
        return (JObject)o.DeepClone();
    }

    /// <summary>
    /// Validates a guardian who may collect the child on day. The validFrom..validUntil window is
    /// compared ordinally against the day string and must contain it, including both ends.
    /// </summary>
    private static JObject Recipient(JObject o, string day)
    {
        Exact(o, "id", "revision", "name", "policyRevision", "validFrom", "validUntil", "basisSha256");
        N(o, "id");
        N(o, "revision", 1, int.MaxValue);
        S(o, "name", 500);
        N(o, "policyRevision", 1, int.MaxValue);
        // Ordinal comparison orders these strings by date only while both sides use the same
        // fixed-width yyyy-MM-dd text. Stamp and the callers pass the day in that form.
        Check(string.CompareOrdinal(Date(o, "validFrom"), day) <= 0 && string.CompareOrdinal(Date(o, "validUntil"), day) >= 0);
        Digest(o, "basisSha256");
        return (JObject)o.DeepClone();
    }

    /// <summary>
    /// Validates one event stamp for the given command kind and returns its UTC instant. Item uses
    /// the instant to check that events run in order.
    /// </summary>
    private static DateTimeOffset Stamp(JObject stamp, string kind)
    {
        var required = new List<string> { "atUtc", "localTime", "actorUserId", "actorRole" };
        // Departures and corrections also record the guardian who collected the child, the
        // identity check, and the attendance seen at that time.
        if (kind is "depart" or "correct_departure") { required.AddRange(["recipient", "identityConfirmed", "attendance"]); }
        if (kind is "correct_departure" or "void_closed") { required.AddRange(["basisReference", "basisSha256"]); }
        Exact(stamp, required.ToArray());
        // atUtc must parse with a zero offset, so a local offset such as +02:00 is rejected even
        // when it names the same instant.
        Check(DateTimeOffset.TryParse(S(stamp, "atUtc", 40), System.Globalization.CultureInfo.InvariantCulture,
                System.Globalization.DateTimeStyles.None, out var utc)
            && utc.Offset == TimeSpan.Zero);
        // localTime must be the exact local wall-clock time of atUtc in the Europe/Skopje zone, to
        // the tick, in seven-digit-fraction form. ConvertTimeBySystemTimeZoneId throws if that
        // zone id is not installed, and Validate turns this into the contract exception.
        Check(DateTime.TryParseExact(S(stamp, "localTime", 27), "yyyy-MM-ddTHH:mm:ss.fffffff",
                System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
                out var local)
            && TimeZoneInfo.ConvertTimeBySystemTimeZoneId(utc.UtcDateTime, "Europe/Skopje").Ticks == local.Ticks);
        N(stamp, "actorUserId", 1, int.MaxValue);
        var role = N(stamp, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher);
        Check(Role(role));
        if (kind is "correct_departure" or "void_closed")
        {
            Check(role is (int)User_Role.Owner or (int)User_Role.Direktor);
            S(stamp, "basisReference", 250);
            Digest(stamp, "basisSha256");
        }
        if (kind is "depart" or "correct_departure")
        {
            Check(B(stamp, "identityConfirmed"));
            // Guardian validity is checked against the stamp's local date, not the business date.
            // A departure recorded at 00:30 local time is checked against that new day.
            Recipient(Object(stamp, "recipient"), local.ToString("yyyy-MM-dd",
                System.Globalization.CultureInfo.InvariantCulture));
            Attendance(Object(stamp, "attendance"));
        }
        return utc;
    }

    /// <summary>
    /// Validates one stored visit record and returns a clone. The record's revision must equal the
    /// number of events implied by its state.
    /// </summary>
    internal static JObject Item(JObject r)
    {
        Exact(r, "id", "revision", "state", "childId", "bookingId", "termId", "arrivalDate", "payload");
        N(r, "id");
        var revision = N(r, "revision", 1, int.MaxValue);
        var state = S(r, "state", 16);
        Check(state is "open" or "closed" or "voided");
        var date = Date(r, "arrivalDate");
        var payload = Object(r, "payload");
        Exact(payload, "source", "arrival", "departure", "lastCorrection", "correctionCount", "voidBasis");
        var source = Source(Object(payload, "source"));
        // The top-level ids and the arrival date duplicate the stored source, so any disagreement
        // between them fails.
        Check(N(r, "childId") == source["child"]!.Value<long>("id")
            && N(r, "bookingId") == source["booking"]!.Value<long>("id")
            && N(r, "termId") == source["term"]!.Value<long>("id")
            && source["term"]!.Value<string>("date") == date);
        var arrival = Stamp(Object(payload, "arrival"), "arrive");
        // The first ten characters of the local arrival time are its yyyy-MM-dd date, which must
        // equal arrivalDate.
        Check(payload["arrival"]!.Value<string>("localTime")![..10] == date);
        // The upper bound 2,147,483,644 keeps correctionCount + 3 at or below int.MaxValue for a
        // voided visit.
        var correctionCount = N(payload, "correctionCount", 0, 2_147_483_644);
        // lastCorrection is an object exactly when at least one correction exists. Otherwise it
        // must be an explicit JSON null, not absent, since Exact already required the key.
        Check(correctionCount != 0 ? payload["lastCorrection"] is JObject
            : payload["lastCorrection"] is { Type: JTokenType.Null });
        // An open visit has only its arrival event, so its revision is 1 and it has no departure,
        // correction or void.
        if (state == "open")
        {
            Check(revision == 1 && correctionCount == 0 && payload["departure"] is { Type: JTokenType.Null }
                && payload["voidBasis"] is { Type: JTokenType.Null });
        }
        else
        {
            var departure = Stamp(Object(payload, "departure"), "depart");
            // Events must not go back in time: arrival ≤ departure ≤ last correction ≤ void.
            Check(departure >= arrival);
            var latest = departure;
            if (correctionCount > 0)
            {
                latest = Stamp(Object(payload, "lastCorrection"), "correct_departure");
                Check(latest >= departure);
            }
            // Revision counts events: arrival 1, departure 2, plus one per correction. A closed
            // visit with one correction is revision 3, and voiding it makes revision 4.
            if (state == "closed")
            {
                Check(revision == correctionCount + 2 && payload["voidBasis"] is { Type: JTokenType.Null });
            }
            else
            {
                Check(revision == correctionCount + 3 && Stamp(Object(payload, "voidBasis"), "void_closed") >= latest);
            }
        }
        return (JObject)r.DeepClone();
    }

    /// <summary>
    /// Checks the common response header against the request and returns a copy of just the header
    /// fields. Actor id and role must echo the request's expected actor, and canWrite must be the
    /// exact opposite of licenseReadOnly.
    /// </summary>
    private static JObject Header(JObject q, JObject r, string action)
    {
        Check(N(r, "centerVisitVersion") == 1 && N(r, "actorUserId", 1, int.MaxValue) == q.Value<int>("expectedActorUserId")
            && N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher) == q.Value<int>("expectedActorRole") && Role(r.Value<int>("actorRole"))
            && S(r, "action", 30) == action && S(r, "timeZone", 30) == "Europe/Skopje");
        // The institution check is delegated to AlmanacIdentityContract with the response value
        // first and the request value second.
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid")!);
        Date(r, "businessDate");
        Check(B(r, "canWrite") == !B(r, "licenseReadOnly"));
        return Keep(r, "centerVisitVersion", "companyGuid", "actorUserId", "actorRole", "action",
            "canWrite", "licenseReadOnly", "businessDate", "timeZone");
    }

    /// <summary>
    /// Validates a visit detail. The returned view carries the checked item, guardians and
    /// attendance, along with the flags recomputed from them.
    /// </summary>
    private static JObject View(JObject r, JObject header)
    {
        var item = Item(Object(r, "item"));
        var child = Object(r, "currentChild");
        Exact(child, "id", "revision", "name", "archived");
        Check(N(child, "id") == item.Value<long>("childId"));
        N(child, "revision", 1, int.MaxValue);
        S(child, "name", 500);
        var archived = B(child, "archived");
        // At most 250 guardians. The loop then requires strictly increasing ids, which also rules
        // out duplicates, and each guardian must be valid on the header's business date.
        Check(r["guardians"] is JArray guardiansList && guardiansList.Count <= 250);
        var guardians = new JArray();
        long last = 0;
        foreach (var t in (JArray)r["guardians"]!)
        {
            Check(t is JObject);
            var recipient = Recipient((JObject)t, header.Value<string>("businessDate")!);
            Check(recipient.Value<long>("id") > last);
            last = recipient.Value<long>("id");
            guardians.Add(recipient);
        }
        // An archived child must come with an empty guardian list.
        Check(!archived || guardians.Count == 0);
        var open = N(r, "openVisitId", 0);
        var isOpen = item.Value<string>("state") == "open";
        // openVisitId must point at this item exactly when it is open. For a closed item it may be
        // 0 or another open visit's id.
        Check(isOpen ? open == item.Value<long>("id") : open != item.Value<long>("id"));
        var canWrite = header.Value<bool>("canWrite");
        var actorRole = header.Value<int>("actorRole");
        // The response's permission flags must match what these rules derive. For example, an open
        // visit for an archived child with canWrite true still gives canDepart false.
        var canDepart = canWrite && isOpen && !archived && guardians.Count > 0;
        var canManageClosed = canWrite && (actorRole is (int)User_Role.Owner or (int)User_Role.Direktor)
            && item.Value<string>("state") == "closed";
        Check(B(r, "canDepart") == canDepart && B(r, "canCorrectDeparture") == (canManageClosed && !archived && guardians.Count > 0)
            && B(r, "canVoidClosed") == canManageClosed);
        // currentChild is copied as received after the checks above. item, guardians and
        // attendance are replaced with their validated clones.
        var view = Keep(r, "currentChild", "openVisitId", "canDepart", "canCorrectDeparture", "canVoidClosed");
        view["item"] = item;
        view["guardians"] = guardians;
        view["attendance"] = Attendance(Object(r, "attendance"));
        return view;
    }

    /// <summary>
    /// Describes the item state a command must leave behind. Depart expects revision 2 because
    /// corrections only come after it, while a correction only needs correctionCount &gt; 0.
    /// </summary>
    private static bool CommandItem(string command, JObject item) => command switch
    {
        "arrive" => item.Value<string>("state") == "open" && item.Value<int>("revision") == 1,
        "depart" => item.Value<string>("state") == "closed" && item.Value<int>("revision") == 2,
        "correct_departure" => item.Value<string>("state") == "closed"
            && item["payload"]!.Value<int>("correctionCount") > 0,
        "void_closed" => item.Value<string>("state") == "voided",
        _ => false
    };

    /// <summary>
    /// Validates the receipt for a save. It is used both for a direct save response and for the
    /// receipt nested in a completed status response.
    /// </summary>
    private static JObject Receipt(JObject q, JObject r)
    {
        var queryRecord = (JObject)q.DeepClone();
        // A status query has no role that can be compared, so the record copy takes the receipt's
        // own actorRole. The request object itself is left unchanged, and Header then compares
        // everything else.
        var statusReceipt = q.Value<string>("action") == "center_visit_status";
        if (statusReceipt) { queryRecord["expectedActorRole"] = N(r, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher); }
        var receipt = Header(queryRecord, r, "center_visit_save");
        Check(B(r, "canWrite") && S(r, "operation", 30) == "almanac.kindergarten"
            && Uuid(q) == Uuid(r));
        Digest(r, "requestHash");
        N(r, "eventId");
        var item = Item(Object(r, "item"));
        var command = S(r, "command", 24);
        Check(CommandItem(command, item));
        // Picks the stamp written by this command. The actor who made the save must be the one
        // recorded in that stamp.
        var history = command switch
        {
            "arrive" => item["payload"]![("arrival")],
            "depart" => item["payload"]![("departure")],
            "correct_departure" => item["payload"]![("lastCorrection")],
            _ => item["payload"]![("voidBasis")]
        };
        Check(history!.Value<int>("actorUserId") == r.Value<int>("actorUserId")
            && history.Value<int>("actorRole") == r.Value<int>("actorRole"));
        // The request-specific checks need the original save request. A status query lacks command
        // and fields, so status receipts skip them.
        if (!statusReceipt)
        {
            // The saved revision must be one above the expected one, since each command adds one
            // event. requestHash must equal the uppercase hex SHA-256 of "almanac.kindergarten", a
            // newline, and the request serialized without indentation, so any change to the
            // request object alters the expected hash.
            Check(command == q.Value<string>("command") && item.Value<int>("revision") == q.Value<int>("expectedRevision") + 1
                && Digest(r, "requestHash") == Convert.ToHexString(SHA256.HashData(
                    Encoding.UTF8.GetBytes("almanac.kindergarten" + "\n" + q.ToString(Newtonsoft.Json.Formatting.None)))));
            var fields = (JObject)q["fields"]!;
            if (command == "arrive")
            {
                // Arrive has no visit id yet, so the new item is matched through the booking, the
                // child and their expected revisions instead.
                Check(item.Value<long>("bookingId") == fields.Value<long>("bookingId")
                    && item.Value<long>("childId") == fields.Value<long>("childId")
                    && item["payload"]![("source")]![("booking")]!.Value<int>("revision") == fields.Value<int>("expectedBookingRevision")
                    && item["payload"]![("source")]![("child")]!.Value<int>("revision") == fields.Value<int>("expectedChildRevision"));
            }
            else
            {
                Check(item.Value<long>("id") == q.Value<long>("id"));
            }
            if (command is "depart" or "correct_departure")
            {
                Check(history[("recipient")]!.Value<long>("id") == fields.Value<long>("guardianId")
                    && history[("recipient")]!.Value<int>("revision") == fields.Value<int>("expectedGuardianRevision")
                    && history[("recipient")]!.Value<int>("policyRevision") == fields.Value<int>("expectedPolicyRevision"));
            }
            if (command is "correct_departure" or "void_closed")
            {
                Check(history.Value<string>("basisReference") == fields.Value<string>("basisReference")
                    && history.Value<string>("basisSha256") == fields.Value<string>("basisSha256"));
            }
        }
        // These keys were all checked above, so copying them directly cannot add unchecked data.
        foreach (var k in new[] { "operation", "requestId", "requestHash", "command", "eventId" })
        {
            receipt[k] = r[k]!.DeepClone();
        }
        receipt["item"] = item;
        return receipt;
    }

    /// <summary>
    /// Entry point. It validates q and then the response r for q's action, and returns a new object
    /// built only from checked values. Any failure, including a cast or null dereference, surfaces
    /// as AlmanacContractException with the given uncertain flag.
    /// </summary>
    internal static JObject Validate(JObject q, JObject r, bool uncertain)
    {
        try
        {
            ValidateInput(q);
            var action = q.Value<string>("action")!;
            if (action == "center_visit_save") { return Receipt(q, r); }
            var result = Header(q, r, action);
            // status is unknown when the server has no outcome for this requestId. In that case
            // receipt must be an explicit null.
            if (action == "center_visit_status")
            {
                Check(Uuid(q) == Uuid(r));
                var status = S(r, "status", 16);
                Check(status is "unknown" or "completed");
                result["requestId"] = r["requestId"]!.DeepClone();
                result["status"] = status;
                if (status == "completed")
                { result["receipt"] = Receipt(q, Object(r, "receipt")); }
                else
                {
                    Check(r["receipt"] is { Type: JTokenType.Null });
                    result["receipt"] = JValue.CreateNull();
                }
                return result;
            }
            switch (action)
            {
                case "center_visit_get":
                {
                    // The detail must be the requested visit. Its validated properties are copied
                    // onto the header-based result.
                    var detail = View(r, result);
                    Check(detail["item"]!.Value<long>("id") == q.Value<long>("id"));
                    foreach (var p in detail.Properties()) { result[p.Name] = p.Value.DeepClone(); }
                    result["sourceScope"] = Digest(r, "sourceScope");
                    return result;
                }
                case "center_visit_preview":
                    var c = S(r, "command", 24);
                    // The preview must echo the request's command, id, revision and fields
                    // exactly. Fields is re-run on the response copy before the deep comparison.
                    Check(c == q.Value<string>("command") && N(r, "id", 0) == q.Value<long>("id")
                        && N(r, "expectedRevision", 0, int.MaxValue - 1) == q.Value<int>("expectedRevision")
                        && JToken.DeepEquals(Fields(c, Object(r, "fields")), q["fields"]));
                    var proposedRecord = Object(r, "proposal");
                    JObject proposal;
                    // An arrive preview shows the booking source that would be recorded. Its term
                    // date must be today's business date.
                    if (c == "arrive")
                    {
                        Exact(proposedRecord, "source", "attendance");
                        var source = Source(Object(proposedRecord, "source"));
                        Check(source["booking"]!.Value<long>("id") == q["fields"]!.Value<long>("bookingId")
                            && source["child"]!.Value<long>("id") == q["fields"]!.Value<long>("childId")
                            && source["booking"]!.Value<int>("revision") == q["fields"]!.Value<int>("expectedBookingRevision")
                            && source["child"]!.Value<int>("revision") == q["fields"]!.Value<int>("expectedChildRevision")
                            && source["term"]!.Value<string>("date") == r.Value<string>("businessDate"));
                        proposal = new JObject { ["source"] = source,
                            ["attendance"] = Attendance(Object(proposedRecord, "attendance")) };
                    }
                    else
                    {
                        // For other commands the proposal is the current visit view, so the item
                        // is still at the request's expected revision. It is still open before a
                        // depart and closed before a correction or void.
                        proposal = View(proposedRecord, result);
                        var proposedItem = proposal["item"]!;
                        Check(proposedItem.Value<long>("id") == q.Value<long>("id")
                            && proposedItem.Value<int>("revision") == q.Value<int>("expectedRevision")
                            && proposedItem.Value<string>("state") == (c == "depart" ? "open" : "closed"));
                        if (c is "depart" or "correct_departure")
                        {
                            // The chosen guardian must match the requested one and appear,
                            // identical, in the validated guardian list.
                            var recipient = Recipient(Object(proposedRecord, "recipient"), r.Value<string>("businessDate")!);
                            Check(recipient.Value<long>("id") == q["fields"]!.Value<long>("guardianId")
                                && recipient.Value<int>("revision") == q["fields"]!.Value<int>("expectedGuardianRevision")
                                && recipient.Value<int>("policyRevision") == q["fields"]!.Value<int>("expectedPolicyRevision")
                                && ((JArray)proposal["guardians"]!).Any(g => JToken.DeepEquals(g, recipient)));
                            proposal["recipient"] = recipient;
                        }
                    }
                    foreach (var k in new[] { "command", "id", "expectedRevision", "fields" })
                    { result[k] = r[k]!.DeepClone(); }
                    result["proposal"] = proposal;
                    result["sourceScope"] = Digest(r, "sourceScope");
                    return result;
                default:
                    // Shared paging checks. At most 50 items, with ids strictly decreasing and all
                    // below beforeId. Sources page by bookingId and the other lists by visit or
                    // entry id.
                    Check(r["items"] is JArray itemsList && itemsList.Count <= 50);
                    var items = new JArray();
                    // beforeId 0 means no upper bound, so long.MaxValue is used. Each accepted id
                    // then becomes the bound for the next item.
                    long beforeId = q.Value<long>("beforeId") == 0 ? long.MaxValue : q.Value<long>("beforeId");
                    foreach (var token in (JArray)r["items"]!)
                    {
                        Check(token is JObject);
                        var pair = (JObject)token;
                        var id = N(pair, action == "center_visit_sources" ? "bookingId" : "id");
                        Check(id < beforeId);
                        beforeId = id;
                        switch (action)
                        {
                            case "center_visit_sources":
                                Exact(pair, "bookingId", "bookingRevision", "childId", "childRevision", "childName",
                                    "termId", "termName", "startTime", "endTime");
                                N(pair, "bookingRevision", 1, int.MaxValue);
                                N(pair, "childId");
                                N(pair, "childRevision", 1, int.MaxValue);
                                S(pair, "childName", 500);
                                N(pair, "termId");
                                S(pair, "termName", 500);
                                Check(TimeOnly.TryParseExact(S(pair, "startTime", 5), "HH:mm",
                                        System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
                                        out var opens)
                                    && TimeOnly.TryParseExact(S(pair, "endTime", 5), "HH:mm",
                                        System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None,
                                        out var closes)
                                    && closes > opens);
                                items.Add(pair.DeepClone());
                                break;
                            case "center_visit_page":
                                // In open mode every item must be open. In day mode every item
                                // must have arrived on the requested date.
                                var page = Item(pair);
                                Check(q.Value<string>("mode") == "open"
                                    ? page.Value<string>("state") == "open" : page.Value<string>("arrivalDate") == q.Value<string>("date"));
                                items.Add(page);
                                break;
                            default:
                                // A history entry pairs an actor and reason with a snapshot of the
                                // visit at that revision. The snapshot must belong to the
                                // requested visit and match the entry's revision.
                                Exact(pair, "id", "revision", "actorUserId", "actorRole", "command", "reason", "snapshot", "createdAtUtc");
                                N(pair, "actorUserId", 1, int.MaxValue);
                                Check(Role(N(pair, "actorRole", (int)User_Role.Owner, (int)User_Role.Teacher)));
                                S(pair, "reason", 1000);
                                Check(DateTimeOffset.TryParse(S(pair, "createdAtUtc", 40), System.Globalization.CultureInfo.InvariantCulture,
                                        System.Globalization.DateTimeStyles.None, out var created)
                                    && created.Offset == TimeSpan.Zero);
                                var snapshot = Item(Object(pair, "snapshot"));
                                Check(snapshot.Value<long>("id") == q.Value<long>("id")
                                    && snapshot.Value<int>("revision") == N(pair, "revision", 1, int.MaxValue));
                                var command = S(pair, "command", 24);
                                Check(CommandItem(command, snapshot));
                                // As in Receipt, the stamp written by the entry's command must
                                // name the entry's actor and role.
                                var state = command switch
                                {
                                    "arrive" => snapshot["payload"]![("arrival")],
                                    "depart" => snapshot["payload"]![("departure")],
                                    "correct_departure" => snapshot["payload"]![("lastCorrection")],
                                    _ => snapshot["payload"]![("voidBasis")]
                                };
                                Check(state!.Value<int>("actorUserId") == pair.Value<int>("actorUserId")
                                    && state.Value<int>("actorRole") == pair.Value<int>("actorRole"));
                                items.Add(pair.DeepClone());
                                break;
                        }
                    }
                    var hasMore = B(r, "hasMore");
                    // hasMore may be true only on a full page of 50 items.
                    Check(!hasMore || items.Count == 50);
                    // nextBeforeId is the last item's paging id, or 0 for an empty page. A client
                    // passes it back as beforeId for the next page.
                    Check(N(r, "nextBeforeId", 0) == (items.Count == 0 ? 0
                        : items.Last!.Value<long>(action == "center_visit_sources" ? "bookingId" : "id")));
                    result["items"] = items;
                    result["hasMore"] = hasMore;
                    result["nextBeforeId"] = r["nextBeforeId"]!.DeepClone();
                    if (action == "center_visit_history")
                    {
                        Check(N(r, "visitId") == q.Value<long>("id"));
                        result["visitId"] = r["visitId"]!.DeepClone();
                    }
                    if (action == "center_visit_page")
                    {
                        // The listed date must echo the request and must not be after the business
                        // date when compared ordinally.
                        Check(S(r, "mode", 8) == q.Value<string>("mode") && Date(r, "date") == q.Value<string>("date")
                            && string.CompareOrdinal(r.Value<string>("date"), r.Value<string>("businessDate")) <= 0);
                        foreach (var k in new[] { "mode", "date" }) { result[k] = r[k]!.DeepClone(); }
                    }
                    return result;
            }
        }
        catch
        {
            // All failures are reported with one fixed user-facing message. Only the uncertain
            // flag passed in by the caller varies.
            throw new AlmanacContractException(
                "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                uncertain);
        }
    }
}
