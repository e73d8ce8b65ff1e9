/*
 * Sends center bulk attendance requests to the portal through a KindergartenService, pinned to the
 * user id, username, role and institution captured at construction. Each request is built with the
 * company id, action and expected actor, and Require runs while building it, before sending it and
 * again after the reply arrives. Invalidate disables the instance for good and bumps an epoch so
 * that replies still in flight are rejected. Saves are built from a preview's changes, and the
 * server's echo is compared field by field with that preview.
 */
using Newtonsoft.Json.Linq;
namespace Almanac;
internal sealed class CenterBulkAttendanceService
{
    private const string Incompatible="Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";
    private root.User user;private root.User_Connection school;
    private readonly KindergartenService _api;private readonly int _actor;
    private readonly root.User_Role _role;private readonly string _company,_username;
    /// <summary>
    /// Invalidate sets _active to false permanently and increments _epoch, and Send compares the
    /// epoch before and after its await.
    /// </summary>
    private bool _active;private int _epoch;
    public CenterBulkAttendanceService(root.User user,root.User_Connection school){this.user=user;this.school=school;_api=new(this.user,this.school);_actor=this.user.ID;_role=this.school.Role;_company=this.school.Company_ID;_username=this.user.Username;_active=true;}
    internal void Invalidate(){_active=false;Interlocked.Increment(ref _epoch);}
    /// <summary>
    /// Throws if the instance was invalidated, if the shared user or connection objects no longer
    /// match the id, role or username (case-insensitive) captured at construction, or if the role
    /// is not one of the four listed; then it applies the institution and "center_bulk_attendance"
    /// policy checks.
    /// </summary>
    private void Require()
    {if(!_active||user.ID!=_actor||school.Role!=_role||!string.Equals(user.Username,_username,StringComparison.OrdinalIgnoreCase)||_role is not(root.User_Role.Owner or root.User_Role.Direktor or root.User_Role.Manager or root.User_Role.Teacher))throw new DesktopAccessException();AlmanacIdentityContract.RequireSameInstitution(_company,school.Company_ID);DesktopAccessPolicy.Require(_role,"center_bulk_attendance");}
    private JObject Request(string action){Require();return new()
    {["companyGuid"]=InstitutionId.Read(_company).WireValue,["action"]=action,
     ["expectedActorUserId"]=_actor,["expectedActorRole"]=(int)_role};}
    private async Task<JObject> Send(JObject request){Require();
        CenterBulkAttendanceContract.ValidateInput(request);int epoch=Volatile.Read(ref _epoch);
        var result=await _api.PortalAsync(request.Value<string>("action")!,request);
        // The checks are repeated after the await because the shared user, connection or epoch may
        // change meanwhile: an epoch of 3 read before sending and 4 after it, from an Invalidate
        // during the call, discards the reply with an exception.
        Require();if(epoch!=Volatile.Read(ref _epoch))throw new DesktopAccessException();return result;}
    internal Task<JObject> TermsAsync(string date,long before=0)
    {var r=Request("center_attendance_terms");r["date"]=date;r["beforeId"]=before;return Send(r);}
    internal Task<JObject> GetAsync(long term){var r=Request("center_attendance_get");r["termId"]=term;return Send(r);}
    internal Task<JObject> HistoryAsync(long term,long before=0)
    {var r=Request("center_attendance_history");r["termId"]=term;r["beforeId"]=before;return Send(r);}
    internal Task<JObject> StatusAsync(string request){var r=Request("center_attendance_status");r["requestId"]=request;return Send(r);}
    /// <summary>
    /// One row is built per object in the view's rows, copying the ids and sending
    /// attendanceRevision as expectedRevision; a row whose bookingId has no entry in statuses
    /// throws AlmanacValueException.
    /// </summary>
    internal Task<JObject> PreviewAsync(JObject view,IReadOnlyDictionary<long,string> statuses)
    {var r=Request("center_attendance_preview");r["termId"]=view["term"].Value<long>("id");r["expectedScope"]=view["scope"].DeepClone();
     var rows=new JArray(((JArray)view["rows"]).OfType<JObject>().Select(row=>new JObject
       {["bookingId"]=row["bookingId"].DeepClone(),["childId"]=row["childId"].DeepClone(),
        ["attendanceId"]=row["attendanceId"].DeepClone(),
        ["expectedRevision"]=row["attendanceRevision"].DeepClone(),
        ["status"]=statuses.GetValueOrDefault(row.Value<long>("bookingId"))??throw new AlmanacValueException(false)}));
     // Extra entries are rejected too: with 3 rows and 4 statuses the counts differ and this
     // throws.
     if(statuses.Count!=rows.Count)throw new AlmanacValueException(false);r["rows"]=rows;return Send(r);}
    /// <summary>
    /// Only the preview's changes are sent, each reduced to five keys, with a new requestId on
    /// every call and the reason trimmed.
    /// </summary>
    internal async Task<JObject> SaveAsync(JObject preview,string reason,bool confirmed)
    {var r=Request("center_attendance_save");r["termId"]=preview["term"].Value<long>("id");
     r["expectedScope"]=preview["scope"].DeepClone();r["requestId"]=Guid.NewGuid().ToString("D");
     r["expectedCenterBulkAttendanceVersion"]=1;r["reason"]=reason.Trim();r["confirmed"]=confirmed;
     r["rows"]=new JArray(((JArray)preview["changes"]).OfType<JObject>().Select(row=>
       new JObject(new[]{"bookingId","childId","attendanceId","expectedRevision","status"}
       .Select(k=>new JProperty(k,row[k].DeepClone())))));var result=await Send(r);ValidateSaved(preview,result);return result;}
    internal static void ValidateSaved(JObject preview,JObject result)
    {Same(preview["term"]["id"],result["termId"]);Same(preview["scope"],result["scope"]);Same(preview["changedCount"],result["changedCount"]);
     var left=(JArray)preview["rows"];var changes=(JArray)preview["changes"];var right=(JArray)result["rows"];
     if(left.Count!=right.Count||changes.Count!=right.Count)throw new AlmanacContractException(Incompatible,false);
     for(int i=0;i<right.Count;i++)
     {foreach(string k in new[]{"bookingId","bookingRevision","enrollmentId","enrollmentRevision","childId","childRevision","childName"})Same(left[i][k],right[i][k]);
      Same(changes[i]["changed"],right[i]["changed"]);Same(changes[i]["status"],right[i]["status"]);Same(changes[i]["nextRevision"],right[i]["attendanceRevision"]);
      // The attendance id must be unchanged unless the preview row had none (0 or below) and was
      // changed, in which case the result's id is not compared.
      if(left[i].Value<long>("attendanceId")>0||!changes[i].Value<bool>("changed"))Same(left[i]["attendanceId"],right[i]["attendanceId"]);}}
    /// <summary>
    /// JToken.DeepEquals compares type and value, so any mismatch throws AlmanacContractException
    /// with the Incompatible message.
    /// </summary>
    internal static void Same(JToken left,JToken right){if(!JToken.DeepEquals(left,right))throw new AlmanacContractException(Incompatible,false);}
}
