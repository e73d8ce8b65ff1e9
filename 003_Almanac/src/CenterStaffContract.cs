/*
 * Checks requests and server replies for a centre teacher's day view and for their lesson list,
 * single lesson and attachment-chunk reads. Each ValidateInput rejects a request that has unknown
 * keys, missing keys or out-of-range values. Each Validate first reruns ValidateInput on the
 * request, then checks that the reply matches what was asked. It then builds a new object from the
 * checked fields only, so unlisted reply fields never reach callers. Failed rules raise
 * AlmanacValueException, which Validate rethrows as AlmanacContractException carrying a
 * user-facing message.
 */
using Newtonsoft.Json.Linq;
using System.Globalization;
using root;
namespace Almanac;

internal static class CenterStaffContract
{
    internal static bool Handles(JObject d) => d.Value<string>("action") == "center_staff_read";
    /// <summary>
    /// Every broken rule ends here; Validate converts the exception, so a helper either returns a
    /// checked value or aborts the whole reply.
    /// </summary>
    private static void Check(bool ok) { if (!ok) throw new AlmanacValueException(false); }
    private static long N(JObject o, string key)
    {
        // The token must be a JSON integer that also parses as long, so floats, numeric strings
        // and integers beyond long range are refused before Value<long> reads it; afterwards 0 or
        // -3 fail the positive check.
        Check(o[key] is { Type: JTokenType.Integer } && long.TryParse(o[key]!.ToString(), out _));
        var v = o.Value<long>(key);
        Check(v > 0);
        return v;
    }
    private static string S(JObject o, string key, int max = 500, bool empty = false)
    {
        // Only a real JSON string passes, so numbers or null are not coerced; length counts UTF-16
        // chars, and an empty string passes only when empty is true.
        Check(o[key] is { Type: JTokenType.String });
        var v = o.Value<string>(key)!;
        Check(v.Length <= max && (empty || v.Length > 0));
        return v;
    }
    /// <summary>
    /// Copies just the named keys, as deep clones, into a fresh object; callers list only keys they
    /// have already checked, since a key that is absent would have nothing to clone.
    /// </summary>
    private static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k]!.DeepClone())));
    internal static void ValidateInput(JObject d)
    {
        // At most these five names are allowed; each is also required, because the reads below
        // fail on an absent key.
        Check(Handles(d) && d.Properties().All(p => p.Name is "companyGuid" or "action" or "date" or "expectedActorUserId" or "expectedActorRole"));
        _ = InstitutionId.Read(S(d, "companyGuid", 36));
        // The user id must fit an int, so 3000000000 passes N but fails here; the role must equal
        // the teacher value.
        Check(N(d, "expectedActorUserId") <= int.MaxValue && N(d, "expectedActorRole") == (int)User_Role.Teacher);
        // Needs the exact hyphenated year-month-day shape and a real calendar date, so a 30th of
        // February fails.
        Check(DateOnly.TryParseExact(S(d, "date", 10), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
    }
    /// <summary>
    /// The day's workspace of a centre teacher: the reply must answer the requested date, and is
    /// rebuilt from the checked terms, booked children and progress notes only.
    /// </summary>
    internal static JObject Validate(JObject request, JObject result)
    {
        try
        {
            ValidateInput(request);
            // The reply must name the same date as the request, carry a boolean canWrite and hold
            // at most 1000 terms.
            Check(S(result, "date", 10) == request.Value<string>("date") && result["canWrite"] is { Type: JTokenType.Boolean } && result["terms"] is JArray { Count: <= 1000 });
            // Zero accepts 0, unlike N; List requires every element to be an object, which keeps
            // the foreach casts below from failing.
            long Zero(JObject o, string key) { Check(o[key] is { Type: JTokenType.Integer } && o.Value<long>(key) >= 0); return o.Value<long>(key); }
            JArray List(JObject o, string key) { Check(o[key] is JArray a && a.All(i => i is JObject)); return (JArray)o[key]!; }
            var terms = new JArray(); var termIds = new HashSet<long>();
            foreach (JObject term in List(result, "terms"))
            {
                // Term ids must be unique across the whole reply; the six text fields may be empty
                // but hold at most 200 chars.
                Check(termIds.Add(N(term, "id")));
                foreach (var key in new[] { "name", "programName", "groupName", "room", "startTime", "endTime" }) S(term, key, 200, true);
                // bookings is reset for each term, so one booking id may appear under two terms
                // but not twice within one term.
                var children = new JArray(); var bookings = new HashSet<long>();
                foreach (JObject child in List(term, "children"))
                {
                    Check(bookings.Add(N(child, "bookingId"))); N(child, "childId"); S(child, "name", 200);
                    Check(S(child, "attendanceStatus", 20) is "unrecorded" or "present" or "absent" or "announced");
                    // Id and revision must both be zero (nothing recorded) or both be positive: 0
                    // and 0 pass, 7 and 2 pass, 7 and 0 fail.
                    Check(Zero(child, "attendanceId") == 0 == (Zero(child, "attendanceRevision") == 0));
                    Check(child["canRecordAttendance"] is { Type: JTokenType.Boolean } && child["canRecordProgress"] is { Type: JTokenType.Boolean });
                    var notes = new JArray();
                    foreach (JObject note in List(child, "progress"))
                    {
                        // Note ids and revisions must be positive; uniqueness is not checked for
                        // notes, and each text field allows up to 12000 chars and may be empty.
                        N(note, "id"); N(note, "revision"); Check(note["canEdit"] is { Type: JTokenType.Boolean });
                        foreach (var key in new[] { "achievements", "familyNote", "internalNote" }) S(note, key, 12000, true);
                        notes.Add(Keep(note, "id", "revision", "achievements", "familyNote", "internalNote", "canEdit"));
                    }
                    var kept = Keep(child, "bookingId", "childId", "name", "attendanceStatus", "attendanceId", "attendanceRevision", "canRecordAttendance", "canRecordProgress");
                    kept["progress"] = notes; children.Add(kept);
                }
                var keptTerm = Keep(term, "id", "name", "programName", "groupName", "room", "startTime", "endTime");
                keptTerm["children"] = children; terms.Add(keptTerm);
            }
            // The result holds only date, canWrite and the rebuilt terms, whatever else the server
            // sent.
            var response = Keep(result, "date", "canWrite");
            response["terms"] = terms;
            return response;
        }
        catch (AlmanacValueException) { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
    }
}

internal static class CenterStaffMaterialsContract
{
    internal static bool Handles(JObject d) => d.Value<string>("action") is "center_staff_lessons" or "center_staff_lesson" or "center_staff_material";
    private static void Check(bool value) { if (!value) throw new AlmanacValueException(false); }
    /// <summary>
    /// Same integer rule as above but with an inclusive range, so offsets can start at 0 and
    /// revisions can be capped at int.MaxValue.
    /// </summary>
    private static long N(JObject o, string k, long min = 1, long max = long.MaxValue) { Check(o[k] is { Type: JTokenType.Integer } && long.TryParse(o[k]!.ToString(), out _)); var v = o.Value<long>(k); Check(v >= min && v <= max); return v; }
    private static string S(JObject o, string k, int max = 12000, bool empty = false) { Check(o[k] is { Type: JTokenType.String }); var v = o.Value<string>(k)!; Check(v.Length <= max && (empty || v.Length > 0)); return v; }
    /// <summary>
    /// Exactly 64 hex digits in either letter case, the length of a hex SHA-256 value.
    /// </summary>
    private static string Hash(JObject o, string k) { var v = S(o, k, 64); Check(v.Length == 64 && v.All(Uri.IsHexDigit)); return v; }
    private static JObject Keep(JObject o, params string[] keys) => new(keys.Select(k => new JProperty(k, o[k]!.DeepClone())));
    internal static void ValidateInput(JObject d)
    {
        Check(Handles(d));
        // This scope is passed with each id to EntityId.Read, together with a table name chosen by
        // the field.
        var scope = IdentityScope.For(S(d, "companyGuid", 36), "education_center");
        _ = N(d, "expectedActorUserId", 1, int.MaxValue);
        Check(N(d, "expectedActorRole") == (int)User_Role.Teacher);
        _ = EntityId.Read(scope, "ec_terms", N(d, "termId"));
        Check(DateOnly.TryParseExact(S(d, "date", 10), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
        // Allowed keys grow by action: the list allows these six, a lesson adds the assignment
        // triple, and a material also adds scope, attachment and offset; the final check rejects
        // anything else.
        var keys = new HashSet<string> { "companyGuid", "action", "date", "termId", "expectedActorUserId", "expectedActorRole" };
        // kind chooses the table name given with the assignment id: term lessons for "term",
        // program lessons for "program".
        if (d.Value<string>("action") != "center_staff_lessons") { keys.UnionWith(["kind", "assignmentId", "expectedAssignmentRevision"]); var kind = S(d, "kind", 10); Check(kind is "program" or "term"); _ = EntityId.Read(scope, kind == "term" ? "ec_term_lessons" : "ec_program_lessons", N(d, "assignmentId")); _ = N(d, "expectedAssignmentRevision", 1, int.MaxValue); }
        // Offsets must fall on a 2097152-byte chunk boundary below 104857600: 4194304 passes, 1000
        // fails, and the largest accepted is 102760448.
        if (d.Value<string>("action") == "center_staff_material") { keys.UnionWith(["expectedMaterialsScope", "attachmentId", "offset"]); _ = Hash(d, "expectedMaterialsScope"); _ = Hash(d, "attachmentId"); Check(N(d, "offset", 0, 104857599) % 2097152L == 0); }
        Check(d.Properties().All(p => keys.Contains(p.Name)));
    }
    internal static JObject Validate(JObject request, JObject result)
    {
        // The bare catch below turns every failure, including base64 or JSON parse errors and
        // casts, into the same contract exception.
        try
        {
            ValidateInput(request); Check(AlmanacContract.Supports(result, "centerStaffMaterialsVersion")); AlmanacIdentityContract.RequireSameInstitution(S(result, "companyGuid", 36), request.Value<string>("companyGuid")!);
            // Every reply must echo actor, role, date, term and action, and canWrite must be
            // false, so only read-only replies pass.
            Check(N(result, "actorUserId") == N(request, "expectedActorUserId") && N(result, "actorRole") == (int)User_Role.Teacher && S(result, "date", 10) == request.Value<string>("date") && N(result, "termId") == N(request, "termId") && S(result, "action", 40) == request.Value<string>("action") && result["canWrite"] is { Type: JTokenType.Boolean } && !result.Value<bool>("canWrite"));
            JObject current = Keep(result, "centerStaffMaterialsVersion", "companyGuid", "actorUserId", "actorRole", "date", "termId", "action", "canWrite"); var scope = IdentityScope.For(request.Value<string>("companyGuid")!, "education_center");
            // List branch: up to 1000 rows with unique assignment ids, each id checked under the
            // table for its kind; the result ends here with only the echoed fields and items.
            if (request.Value<string>("action") == "center_staff_lessons") { var items = result["items"] as JArray; Check(items != null && items.Count <= 1000); var rows = new JArray(); var ids = new HashSet<long>(); foreach (var item in items!) { Check(item is JObject); var row = (JObject)item; var id = N(row, "assignmentId"); Check(ids.Add(id)); var kind = S(row, "kind", 10); Check(kind is "program" or "term"); _ = EntityId.Read(scope, kind == "term" ? "ec_term_lessons" : "ec_program_lessons", id); _ = N(row, "revision", 1, int.MaxValue); _ = S(row, "title", empty: true); _ = S(row, "status", 100, true); rows.Add(Keep(row, "assignmentId", "kind", "revision", "title", "status")); } current["items"] = rows; return current; }
            // Lesson and material replies must describe exactly the requested assignment revision
            // and kind, and they carry a 64-hex materialsScope.
            Check(N(result, "assignmentId") == N(request, "assignmentId") && N(result, "revision") == N(request, "expectedAssignmentRevision") && S(result, "kind", 10) == request.Value<string>("kind")); _ = Hash(result, "materialsScope"); current["assignmentId"] = result["assignmentId"]!.DeepClone(); current["revision"] = result["revision"]!.DeepClone(); current["kind"] = result["kind"]!.DeepClone(); current["materialsScope"] = result["materialsScope"]!.DeepClone();
            // Chunk check: with totalBytes 5000000 and offset 4194304, bytes must be 805696 and
            // nextOffset 5000000. The file name must be a bare name with no directory part, and
            // sha256 must match the requested attachment id regardless of case.
            if (request.Value<string>("action") == "center_staff_material") { Check(result.Value<string>("materialsScope") == request.Value<string>("expectedMaterialsScope") && result["file"] is JObject); var file = (JObject)result["file"]!; var total = N(file, "totalBytes", 1, 104857600); var next = N(file, "nextOffset"); Check(N(file, "chunkSize") == 2097152 && string.Equals(Hash(file, "sha256"), request.Value<string>("attachmentId"), StringComparison.OrdinalIgnoreCase)); var name = S(file, "fileName", 500); Check(name == Path.GetFileName(name) && name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0); var bytes = Convert.FromBase64String(S(file, "base64", 3145728)); var offset = N(request, "offset", 0); Check(offset < total && bytes.Length == Math.Min(2097152L, total - offset) && next == offset + bytes.Length); current["file"] = Keep(file, "fileName", "totalBytes", "nextOffset", "chunkSize", "sha256", "base64"); return current; }
            // The lesson needs all seven text fields; document_json may reach 200000 chars and the
            // others 12000. Up to 100 materials are allowed.
            var materials = result["materials"] as JArray; Check(result["lesson"] is JObject && materials != null && materials.Count <= 100); var lesson = (JObject)result["lesson"]!; var doc = new JObject(); foreach (var key in new[] { "title", "goals", "content", "activities", "teacher_notes", "assessment", "document_json" }) { _ = S(lesson, key, key == "document_json" ? 200000 : 12000, true); doc[key] = lesson[key]!.DeepClone(); }
            // The stored document_json is the original string; parsing only checks it. The root
            // must be a doc with a content array, and each image or video node names exactly one
            // of src or attachmentId. A src must be an absolute https URL without user info, and
            // only the listed mark types are allowed.
            var documentJson = doc.Value<string>("document_json"); if (!string.IsNullOrEmpty(documentJson)) using (var reader = new Newtonsoft.Json.JsonTextReader(new StringReader(documentJson)) { DateParseHandling = Newtonsoft.Json.DateParseHandling.None, MaxDepth = 64 }) { var parsed = JObject.Load(reader); Check(parsed.Value<string>("type") == "doc" && parsed["content"] is JArray); foreach (JObject node in NativeDocumentSchema.Walk(parsed)) { var type = node.Value<string>("type"); if (type == "lessonImage" || type == "lessonVideo") { Check(node["attrs"] is JObject); var attrs = (JObject)node["attrs"]!; var source = attrs.Value<string>("src") ?? ""; var id = attrs.Value<string>("attachmentId") ?? ""; Check(source.Length == 0 ^ id.Length == 0); if (id.Length > 0) _ = Hash(attrs, "attachmentId"); else Check(source.Length <= 2048 && Uri.TryCreate(source, UriKind.Absolute, out var uri) && uri.Scheme == Uri.UriSchemeHttps && uri.UserInfo.Length == 0); } if (node["marks"] is JArray marks) Check(marks.OfType<JObject>().All(m => m.Value<string>("type") is "bold" or "italic" or "underline" or "strike" or "textStyle")); } }
            // Material ids must be unique and are checked under the materials table; visibility
            // must be teacher, student or parent, and attachment ids and URLs are checked only
            // when non-empty.
            var rowsOut = new JArray(); var identifiers = new HashSet<long>(); foreach (var item in materials!) { Check(item is JObject); var row = (JObject)item; Check(identifiers.Add(N(row, "id"))); _ = EntityId.Read(scope, "ec_materials", row["id"]); _ = N(row, "revision", 1, int.MaxValue); foreach (var key in new[] { "title", "kind", "visibility", "content", "url", "attachment_id" }) _ = S(row, key, empty: true); Check(row.Value<string>("visibility") is "teacher" or "student" or "parent"); if (row.Value<string>("attachment_id") is { Length: > 0 }) _ = Hash(row, "attachment_id"); if (row.Value<string>("url") is { Length: > 0 } url) Check(Uri.TryCreate(url, UriKind.Absolute, out var uri) && uri.Scheme == Uri.UriSchemeHttps && uri.UserInfo.Length == 0); rowsOut.Add(Keep(row, "id", "revision", "title", "kind", "visibility", "content", "url", "attachment_id")); }
            current["lesson"] = doc; current["materials"] = rowsOut; return current;
        }
        catch { throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); }
    }
}
