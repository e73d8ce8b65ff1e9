/*
 * Reads a centre teacher's lesson list, single lessons and attachment chunks for one fixed date
 * and term, and assembles file downloads from those chunks. Identity values are captured at
 * construction, and Require compares the live user and connection against them around each
 * request; Invalidate makes every later call fail. Lesson and file requests copy kind,
 * assignmentId and revision from an earlier list row or lesson reply. So the list must be read
 * before a lesson, and a lesson before its files.
 */
using Newtonsoft.Json.Linq;
using root;
using System.Security.Cryptography;
namespace Almanac;

/// <summary>
/// Read-only access for a center teacher to one date and term. Each call rechecks the session
/// before and after the network round trip.
/// </summary>
internal sealed class CenterStaffMaterialsService(User user, User_Connection school, string date, long term)
{
    /// <summary>
    /// Snapshots taken once; Require compares the live objects against them so that a switched
    /// account or institution is refused.
    /// </summary>
    private readonly string _company = school.Company_ID, _username = user.Username;
    private readonly int _actor = user.ID;
    private readonly KindergartenService _api = new(user, school); private bool _active = true;
    internal void Invalidate() => _active = false;
    private void Require()
    {
        if (!_active || school.Role != User_Role.Teacher || user.ID != _actor || !string.Equals(user.Username, _username, StringComparison.OrdinalIgnoreCase)) throw new DesktopAccessException();
        DesktopAccessPolicy.RequirePortal(school.Role); AlmanacIdentityContract.RequireSameInstitution(school.Company_ID, _company);
    }
    private JObject Request(string action) => new() { ["companyGuid"] = InstitutionId.Read(_company).WireValue, ["action"] = action, ["date"] = date, ["termId"] = term, ["expectedActorUserId"] = _actor, ["expectedActorRole"] = 23 };
    /// <summary>
    /// Require runs again after the await, so a reply that arrives after Invalidate or an identity
    /// change is discarded by throwing.
    /// </summary>
    private async Task<JObject> Send(JObject d) { Require(); var r = await _api.PortalAsync(d.Value<string>("action")!, d); Require(); return r; }
    internal Task<JObject> ListAsync() => Send(Request("center_staff_lessons"));
    /// <summary>
    /// row may be a list item or a lesson reply; both carry kind, assignmentId and revision.
    /// </summary>
    private JObject Selected(string action, JObject row) { var d = Request(action); d["kind"] = row["kind"]!.DeepClone(); d["assignmentId"] = row["assignmentId"]!.DeepClone(); d["expectedAssignmentRevision"] = row["revision"]!.DeepClone(); return d; }
    internal Task<JObject> LessonAsync(JObject row) => Send(Selected("center_staff_lesson", row));
    /// <summary>
    /// Only the first chunk is fetched, just to read the file name.
    /// </summary>
    internal async Task<string> FileNameAsync(JObject lesson, string id) { var d = Selected("center_staff_material", lesson); d["attachmentId"] = id; d["offset"] = 0; d["expectedMaterialsScope"] = lesson["materialsScope"]!.DeepClone(); return (await Send(d))["file"]!.Value<string>("fileName")!; }
    /// <summary>
    /// LessonMediaService drives the offsets; the callback fetches one chunk per offset and fails
    /// when the reply has no file object.
    /// </summary>
    internal Task<LessonMediaPreview> PreviewAsync(JObject lesson, string id) => LessonMediaService.PreviewAsync(id, async offset => { var d = Selected("center_staff_material", lesson); d["attachmentId"] = id; d["offset"] = offset; d["expectedMaterialsScope"] = lesson["materialsScope"]!.DeepClone(); return (await Send(d))["file"] as JObject ?? throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false); });
    internal async Task DownloadAsync(JObject lesson, string id, string path)
    {
        // The random suffix gives a fresh temp file next to the target; CreateNew refuses to reuse
        // an existing one.
        Require(); var temp = path + ".almanac-" + Guid.NewGuid().ToString("N") + ".part";
        try
        {
            long offset = 0, total = 0; await using (var output = new FileStream(temp, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                do
                {
                    var d = Selected("center_staff_material", lesson); d["attachmentId"] = id; d["offset"] = offset; d["expectedMaterialsScope"] = lesson["materialsScope"]!.DeepClone();
                    var r = await Send(d);
                    // The first chunk fixes the total, and any later chunk reporting a different
                    // totalBytes aborts the download.
                    var file = (JObject)r["file"]!; if (offset == 0) total = file.Value<long>("totalBytes"); if (file.Value<long>("totalBytes") != total) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                    // With 5000000 bytes the offsets are 0, 2097152 and 4194304: three requests
                    // with a 750 ms pause before each of the last two.
                    var bytes = Convert.FromBase64String(file.Value<string>("base64")!); await output.WriteAsync(bytes); offset = file.Value<long>("nextOffset"); if (offset < total) await Task.Delay(750);
                } while (offset < total);
            // The whole file's SHA-256, as hex, must equal the attachment id regardless of letter
            // case.
            await using (var hashInput = File.OpenRead(temp)) if (!Convert.ToHexString(await SHA256.HashDataAsync(hashInput)).Equals(id, StringComparison.OrdinalIgnoreCase)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // The session is checked once more before the target is replaced; the finally block
            // deletes the temp file whenever the move did not happen.
            Require(); File.Move(temp, path, overwrite: true);
        }
        finally { if (File.Exists(temp)) File.Delete(temp); }
    }
}
