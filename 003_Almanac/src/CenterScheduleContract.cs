/*
 * Checks center schedule requests (plan, status, history, save) and the server's responses to them
 * against a strict contract, and builds a new JObject from only the checked fields. ValidateInput
 * checks the outgoing query's fields, types and ranges, and rejects any extra keys. Validate
 * repeats that check, then compares the response to the query for the requested action. The
 * helpers N, S, Digest and Uuid each read one field and fail through Check. Save responses and
 * completed status receipts both go through Receipt, which binds a save receipt to the exact
 * request by a SHA-256 hash.
 */
using System.Globalization;
using System.Text.Json.Nodes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;
using root;

namespace Almanac;
internal static class CenterScheduleContract
{
    /// <summary>
    /// Read-only actions; Handles also accepts the one write action, center_schedule_save.
    /// </summary>
    internal static readonly string[] Reads = new[] { "center_schedule_plan", "center_schedule_status", "center_schedule_history" };
    /// <summary>
    /// A missing or non-matching action yields null, which matches none of the four names, so the
    /// result is false.
    /// </summary>
    internal static bool Handles(JObject q) => Reads.Contains(q.Value<string>("action")) || q.Value<string>("action") == "center_schedule_save";
    /// <summary>
    /// Every validation failure passes through here as AlmanacValueException(false); Validate turns
    /// any exception into AlmanacContractException.
    /// </summary>
    private static void Check(bool value) { if (!value) throw new AlmanacValueException(false); }
    /// <summary>
    /// The value must be a JSON integer token, so numeric strings and floats fail, and it must lie
    /// in [min, max]. The default min of 1 means ids read without a min must be positive.
    /// </summary>
    private static long N(JObject o, string key, long min = 1, long max = long.MaxValue) { Check(o[key]?.Type == JTokenType.Integer); var v = o.Value<long>(key); Check(v >= min && v <= max); return v; }
    /// <summary>
    /// The value must be a string token that is not blank and has at most max characters.
    /// </summary>
    private static string S(JObject o, string key, int max) { Check(o[key]?.Type == JTokenType.String); var v = o.Value<string>(key); Check(!string.IsNullOrWhiteSpace(v) && v.Length <= max); return v; }
    /// <summary>
    /// Convert.ToHexString gives uppercase hex, which matches the only alphabet Digest accepts.
    /// </summary>
    private static string Hash(string text) => Convert.ToHexString(SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(text)));
    /// <summary>
    /// A digest must be exactly 64 uppercase hex characters, so lowercase hex is rejected.
    /// </summary>
    private static string Digest(JObject o, string key) { var v = S(o, key, 64); Check(v.Length == 64 && v.All(c => c is >= '0' and <= '9' or >= 'A' and <= 'F')); return v; }
    /// <summary>
    /// ToString("D") yields lowercase, so an uppercase GUID parses but fails the round-trip
    /// comparison; the all-zero GUID is also rejected.
    /// </summary>
    private static string Uuid(JObject o) { var v = S(o, "requestId", 36); Check(Guid.TryParseExact(v, "D", out var g) && g != Guid.Empty && v == g.ToString("D")); return v; }
    /// <summary>
    /// Copies only the listed keys as deep clones; a key absent from o still appears in the result,
    /// holding null.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys) => new JObject(keys.Select(k => new JProperty(k, o[k]?.DeepClone())));
    internal static void ValidateInput(JObject q)
    {
        // The role is capped at Manager's numeric value, and companyGuid must be accepted by
        // InstitutionId.Read.
        Check(Handles(q)); InstitutionId.Read(S(q, "companyGuid", 36)); N(q, "expectedActorUserId", max: int.MaxValue); N(q, "expectedActorRole", max: (int)User_Role.Manager);
        // Collects the allowed property names; the final check rejects any other name, so each
        // branch adds its names here.
        var keys = new HashSet<string> { "companyGuid", "action", "expectedActorUserId", "expectedActorRole" };
        var action = q.Value<string>("action");
        // Status needs only requestId on top of the common fields.
        if (action == "center_schedule_status") { keys.Add("requestId"); Uuid(q); }
        else
        {
            keys.Add("sourceTermId"); N(q, "sourceTermId");
            // A beforeId of 0 is allowed and means "start from the newest event".
            if (action == "center_schedule_history") { keys.Add("beforeId"); N(q, "beforeId", 0); }
            else
            {
                keys.UnionWith(new[] { "targetTermId", "command" }); var target = N(q, "targetTermId", 0); var command = S(q, "command", 16);
                // Cancel needs target 0; reschedule needs a positive target that differs from the
                // source. For example, source 7 with target 7 fails.
                Check(command == "cancel" && target == 0 || command == "reschedule" && target > 0 && target != q.Value<long>("sourceTermId"));
                // The planned-absence version is optional; when it is present on a save,
                // expectedPreservedAnnouncedCount in 0..250 becomes required.
                if (q.Property("expectedCenterPlannedAbsenceVersion") != null) { keys.Add("expectedCenterPlannedAbsenceVersion"); Check(AlmanacContract.Supports(q, "expectedCenterPlannedAbsenceVersion")); if (action == "center_schedule_save") { keys.Add("expectedPreservedAnnouncedCount"); N(q, "expectedPreservedAnnouncedCount", 0, 250); } }
                // expectedSourceRevision stops at int.MaxValue-1 because Receipt expects
                // revision+1. The preserved count may not exceed the affected count.
                if (action == "center_schedule_save") { keys.UnionWith(new[] { "requestId", "expectedCenterScheduleChangeVersion", "expectedPlanHash", "expectedSourceRevision", "expectedAffectedCount", "reason" }); Uuid(q); Check(AlmanacContract.Supports(q, "expectedCenterScheduleChangeVersion")); Digest(q, "expectedPlanHash"); N(q, "expectedSourceRevision", 1, int.MaxValue - 1); N(q, "expectedAffectedCount", 0, 250); S(q, "reason", 1000); if (q.Property("expectedCenterPlannedAbsenceVersion") != null) Check(q.Value<long>("expectedPreservedAnnouncedCount") <= q.Value<long>("expectedAffectedCount")); }
            }
        }
        // Rejects any property not added to keys above.
        Check(q.Properties().All(p => keys.Contains(p.Name)));
    }
    /// <summary>
    /// The response must echo the action, the institution and the expected actor id and role, and
    /// must carry a boolean canWrite; the output starts from these fields.
    /// </summary>
    private static JObject Header(JObject q, JObject r, string action)
    {
        Check(AlmanacContract.Supports(r, "centerScheduleChangeVersion") && r.Value<string>("action") == action);
        AlmanacIdentityContract.RequireSameInstitution(S(r, "companyGuid", 36), q.Value<string>("companyGuid"));
        Check(N(r, "actorUserId", max: int.MaxValue) == q.Value<long>("expectedActorUserId") && N(r, "actorRole", max: 3) == q.Value<long>("expectedActorRole") && r["canWrite"]?.Type == JTokenType.Boolean);
        var result = Keep(r, "centerScheduleChangeVersion", "companyGuid", "actorUserId", "actorRole", "action", "canWrite");
        // The server's planned-absence version is copied to the output whenever it is sent.
        if(r.Property("centerPlannedAbsenceVersion")!=null){Check(AlmanacContract.Supports(r,"centerPlannedAbsenceVersion"));result["centerPlannedAbsenceVersion"]=r["centerPlannedAbsenceVersion"].DeepClone();}
        // If the query sent an expected planned-absence version, the response must also pass
        // Supports for it.
        if(q.Property("expectedCenterPlannedAbsenceVersion")!=null) Check(AlmanacContract.Supports(r,"centerPlannedAbsenceVersion"));
        return result;
    }
    /// <summary>
    /// Checks one module record: module name, a positive id (equal to id when given), revision, one
    /// of three states, and an object under fields.
    /// </summary>
    private static void Record(JObject r, string module, long? id = null) { Check(S(r, "module", 40) == module && (!id.HasValue || N(r, "id") == id)); N(r, "id"); N(r, "revision", max: int.MaxValue); var state = S(r, "state", 20); Check((state == "draft" || state == "final" || state == "archived") && r["fields"] is JObject); }
    private static DateOnly AnnouncedDay(JObject value)
    {
        // Only yyyy-MM-dd is accepted, with a year from 1900 to 2100.
        Check(DateOnly.TryParseExact(S(value, "preservedBusinessDate", 10), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var day) && day.Year is >= 1900 and <= 2100);
        return day;
    }
    /// <summary>
    /// The preserve flag must be literally true. The row count must equal preservedAnnouncedCount,
    /// and each row needs a unique id and a unique bookingId that is in bookings. Returns trimmed
    /// copies.
    /// </summary>
    private static JArray AnnouncedMetadata(JObject value, HashSet<long> bookings)
    {
        Check(value["preserveAnnouncedAbsences"]?.Type==JTokenType.Boolean && value.Value<bool>("preserveAnnouncedAbsences"));
        AnnouncedDay(value);
        Check(value["preservedAnnouncedAbsences"] is JArray);
        var rows = (JArray)value["preservedAnnouncedAbsences"];
        Check(rows.Count <= 250 && N(value, "preservedAnnouncedCount", 0, 250) == rows.Count);
        var ids = new HashSet<long>(); var sourceBookings = new HashSet<long>(); var result = new JArray();
        // Two rows with the same bookingId fail, as does a row for a booking not in the caller's
        // set.
        foreach(var item in rows){Check(item is JObject);var row=(JObject)item;Check(ids.Add(N(row,"id")) && sourceBookings.Add(N(row,"bookingId")) && bookings.Contains(row.Value<long>("bookingId")));N(row,"revision",max:int.MaxValue);Check(S(row,"state",16)=="draft"&&S(row,"status",16)=="announced");result.Add(Keep(row,"id","revision","bookingId","state","status"));}
        return result;
    }
    /// <summary>
    /// Each referenced term must be a draft, scheduled term dated strictly after
    /// preservedBusinessDate. A term on that same day fails.
    /// </summary>
    private static void AnnouncedPlan(JObject plan)
    {
        var day=AnnouncedDay(plan);
        void Future(JObject term)
        {Check(term.Value<string>("state")=="draft"&&term["fields"] is JObject&&term["fields"].Value<string>("status")=="scheduled"&&DateOnly.TryParseExact(term["fields"].Value<string>("date"),"yyyy-MM-dd",CultureInfo.InvariantCulture,DateTimeStyles.None,out var date)&&date>day);} 
        Check(plan["source"] is JObject&&plan["bookings"] is JArray);Future((JObject)plan["source"]);
        if(plan["target"] is JObject target)Future(target);
        // Preserved rows may name only bookings that have an enrollment, are drafts and have the
        // status booked.
        var bookings=((JArray)plan["bookings"]).OfType<JObject>().Where(b=>b["enrollment"] is JObject&&b.Value<string>("state")=="draft"&&b["fields"].Value<string>("status")=="booked").Select(b=>b.Value<long>("id")).ToHashSet();
        // Replaces the plan's list with the trimmed copies, so the returned plan keeps only those
        // five keys per row.
        plan["preservedAnnouncedAbsences"]=AnnouncedMetadata(plan,bookings);
    }
    /// <summary>
    /// When status is true the receipt is nested in a status response whose query lacks the save
    /// fields, so the comparisons against the query are skipped.
    /// </summary>
    private static JObject Receipt(JObject q, JObject r, bool status)
    {
        var result=Header(q,r,"center_schedule_save");Check(Uuid(r)==q.Value<string>("requestId") && S(r,"operation",40)=="almanac.kindergarten");var requestHash=Digest(r,"requestHash");
        // The hash covers the operation name, a newline and the compact query JSON, so it depends
        // on the query's exact property order.
        if(!status) Check(requestHash==Hash("almanac.kindergarten\n"+q.ToString(Formatting.None)));
        N(r,"eventId");N(r,"sourceTermId");N(r,"sourceTermRevision",2,int.MaxValue);N(r,"targetTermId",0);Digest(r,"planHash");
        var command=S(r,"command",16);Check(command=="cancel"&&r.Value<long>("targetTermId")==0||command=="reschedule"&&r.Value<long>("targetTermId")>0&&r.Value<long>("sourceTermId")!=r.Value<long>("targetTermId"));
        // The revision must equal the expected one plus 1: an expectedSourceRevision of 4 needs a
        // sourceTermRevision of 5.
        if(!status)Check(r.Value<long>("sourceTermId")==q.Value<long>("sourceTermId")&&r.Value<long>("sourceTermRevision")==q.Value<long>("expectedSourceRevision")+1&&r.Value<long>("targetTermId")==q.Value<long>("targetTermId")&&command==q.Value<string>("command")&&r.Value<string>("planHash")==q.Value<string>("expectedPlanHash")&&N(r,"affectedCount",0,250)==q.Value<long>("expectedAffectedCount"));
        Check(r.Value<string>("notificationState")=="pending"&&r.Value<string>("financialState")=="review_required"&& r["mappings"] is JArray m && m.Count<=250);
        var sourceIds=new HashSet<long>();var targetIds=new HashSet<long>();var safe=new JArray();
        // A cancel mapping needs target 0 and makeupState pending. A reschedule mapping needs a
        // unique positive target that is not an earlier source, and makeupState replaced.
        foreach(var item in(JArray)r["mappings"]){Check(item is JObject);var mapping=(JObject)item;Check(sourceIds.Add(N(mapping,"sourceBookingId")));N(mapping,"sourceBookingRevision",2,int.MaxValue);N(mapping,"enrollmentId");var target=N(mapping,"targetBookingId",command=="cancel"?0:1);Check(command=="cancel"?target==0&&mapping.Value<string>("makeupState")=="pending":targetIds.Add(target)&&!sourceIds.Contains(target)&&mapping.Value<string>("makeupState")=="replaced");safe.Add(Keep(mapping,"sourceBookingId","sourceBookingRevision","enrollmentId","targetBookingId","makeupState"));}
        // The overlap test also catches a target that appears as a source in a later mapping.
        Check(!sourceIds.Overlaps(targetIds) && N(r,"affectedCount",0,250)==safe.Count);
        // On a save, preserve data must be present exactly when the query asked for it.
        var preserved=r.Property("preserveAnnouncedAbsences")!=null;if(!status)Check(preserved==(q.Property("expectedCenterPlannedAbsenceVersion")!=null));
        // Preserved rows are limited to the bookings that appear in the mappings.
        if(preserved){Check(AlmanacContract.Supports(r,"centerPlannedAbsenceVersion"));var metadata=AnnouncedMetadata(r,sourceIds);if(!status)Check(metadata.Count==q.Value<long>("expectedPreservedAnnouncedCount"));result["preserveAnnouncedAbsences"]=true;result["preservedBusinessDate"]=r["preservedBusinessDate"].DeepClone();result["preservedAnnouncedCount"]=metadata.Count;result["preservedAnnouncedAbsences"]=metadata;}
        // The remaining fields have already been checked and are copied as they are.
        foreach(var key in new[]{"requestId","requestHash","operation","eventId","sourceTermId","sourceTermRevision","targetTermId","command","planHash","affectedCount","notificationState","financialState"})result[key]=r[key].DeepClone();
        result["mappings"]=safe;return result;
    }
    internal static JObject Validate(JObject q, JObject r, bool uncertain)
    {
        // Any failure in the block, including invalid casts, becomes an AlmanacContractException
        // with a fixed message and the caller's uncertain flag.
        try
        {
            ValidateInput(q);
            var action=q.Value<string>("action");
            if(action=="center_schedule_save")return Receipt(q,r,false);
            var output=Header(q,r,action);
            if(action=="center_schedule_status")
            {
                Check(Uuid(r)==q.Value<string>("requestId"));var status=S(r,"status",16);Check(status=="unknown"||status=="completed");
                output["requestId"]=q["requestId"].DeepClone();output["status"]=status;
                if(status=="completed"){Check(r["receipt"] is JObject);output["receipt"]=Receipt(q,(JObject)r["receipt"],true);}
                else{Check(r["receipt"]?.Type==JTokenType.Null);output["receipt"]=null;}
                return output;
            }
            if(action=="center_schedule_plan")
            {
                Check(r["plan"] is JObject);var plan=(JObject)r["plan"];var digest=Digest(r,"planHash");
                // The hash is taken over the plan re-serialized by System.Text.Json, so the
                // escaping follows that library's defaults rather than Newtonsoft's.
                Check(digest==Hash(JsonNode.Parse(plan.ToString(Formatting.None))!.ToJsonString()));
                Check(plan.Value<string>("command")==q.Value<string>("command") && plan["source"] is JObject);Record((JObject)plan["source"],"ec_terms",q.Value<long>("sourceTermId"));
                // targetRoomCapacity in 1..10000 is required only when there is a target term.
                if(q.Value<long>("targetTermId")==0)Check(plan["target"]?.Type==JTokenType.Null);else {Check(plan["target"] is JObject);Record((JObject)plan["target"],"ec_terms",q.Value<long>("targetTermId"));N(plan,"targetRoomCapacity",1,10000);}
                Check(plan["bookings"] is JArray bookings && bookings.Count<=250 && plan["releaseBindings"] is JArray releases && releases.Count<=1);
                // roster counts the bookings that have an enrollment. For example, 3 bookings of
                // which 2 are enrolled need an affectedCount of 2.
                var ids=new HashSet<long>();int roster=0;
                foreach(var item in (JArray)plan["bookings"])
                {
                    Check(item is JObject);var booking=(JObject)item;Record(booking,"ec_bookings");Check(ids.Add(booking.Value<long>("id")));
                    if(booking["enrollment"] is JObject){Record((JObject)booking["enrollment"],"ec_enrollments");Check(booking["child"] is JObject);Record((JObject)booking["child"],"ec_children");roster++;}
                }
                Check(N(plan,"affectedCount",0,250)==roster);
                var preserved=q.Property("expectedCenterPlannedAbsenceVersion")!=null;Check(preserved==(plan.Property("preserveAnnouncedAbsences")!=null));
                if(preserved)AnnouncedPlan(plan);
                // The plan is cloned after AnnouncedPlan has trimmed its preserved rows.
                output["planHash"]=digest;output["plan"]=plan.DeepClone();return output;
            }
            Check(N(r,"sourceTermId")==q.Value<long>("sourceTermId") && r["items"] is JArray rows && rows.Count<=25 && r["hasMore"]?.Type==JTokenType.Boolean);
            // Event ids must strictly descend below beforeId; before ends as the last id seen.
            var before=q.Value<long>("beforeId")==0?long.MaxValue:q.Value<long>("beforeId");var items=new JArray();
            foreach(var item in (JArray)r["items"])
            {
                Check(item is JObject);var event_=(JObject)item;var id=N(event_,"id");Check(id<before);before=id;
                N(event_,"actorUserId",max:int.MaxValue);N(event_,"actorRole",max:3);var command=S(event_,"command",16);Check(command=="cancel"||command=="reschedule");Check(event_["payload"] is JObject);S(event_,"reason",1000);S(event_,"createdAtUtc",50);items.Add(event_.DeepClone());
            }
            var hasMore=r.Value<bool>("hasMore");
            // With hasMore, nextBeforeId must equal the last id and the page must be full; for
            // example, ids 90 down to 66 give 66. Without hasMore it must be 0.
            Check(N(r,"nextBeforeId",0,long.MaxValue)==(hasMore?before:0) && (!hasMore || items.Count==25));
            output["sourceTermId"]=q["sourceTermId"].DeepClone();output["items"]=items;output["hasMore"]=hasMore;output["nextBeforeId"]=r["nextBeforeId"].DeepClone();return output;
        }
        catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",uncertain); }
    }
}
