/*
 * Builds and sends center schedule requests (plan, history, status, save) through
 * KindergartenService.PortalAsync, stamping each with the institution's wire value, the action and
 * the actor ID and role captured at construction. Request and Send both call Require, so a session
 * that was invalidated or whose user or role changed throws DesktopAccessException before anything
 * is sent and again after the reply. SaveAsync takes the preview returned by PlanAsync and echoes
 * its hash, revision and counts back.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Almanac;

internal sealed class CenterScheduleService
{
    private User _user;
    private User_Connection _school;
    private readonly KindergartenService _api;
    private readonly int _actor; private readonly User_Role _role;
    private readonly string _company; private readonly string _username;
    /// <summary>
    /// Bumped by Invalidate; Send snapshots it around the awaited call.
    /// </summary>
    private bool _active; private int _epoch;
    public CenterScheduleService(User user, User_Connection school)
    { _user=user; _school=school; _api=new KindergartenService(_user,_school); _actor=_user.ID; _role=_school.Role; _company=_school.Company_ID; _username=_user.Username; _active=true; }
    /// <summary>
    /// Nothing shown sets _active back to true, so every later Require on this instance throws.
    /// </summary>
    internal void Invalidate() { _active=false; Interlocked.Increment(ref _epoch); }
    /// <summary>
    /// A session is stale when it was invalidated or the user's ID, username (case-insensitive) or
    /// role no longer match the values captured at construction; only Owner,
    /// Direktor and Manager roles pass.
    /// </summary>
    private void Require(){ bool stale=!_active||_user.ID!=_actor||_school.Role!=_role||!string.Equals(_user.Username,_username,StringComparison.OrdinalIgnoreCase); if(!stale)switch(_role){case User_Role.Owner:case User_Role.Direktor:case User_Role.Manager:break;default:stale=true;break;} if(stale)throw new DesktopAccessException(); AlmanacIdentityContract.RequireSameInstitution(_company,_school.Company_ID); DesktopAccessPolicy.Require(_role,"governance"); }
    private JObject Request(string action){ Require(); return new JObject{["companyGuid"]=InstitutionId.Read(_company).WireValue,["action"]=action,["expectedActorUserId"]=_actor,["expectedActorRole"]=(int)_role}; }
    /// <summary>
    /// An Invalidate that runs while PortalAsync is awaited changes the epoch, so the reply is
    /// dropped by throwing instead of being returned.
    /// </summary>
    private async Task<JObject> Send(JObject q){ Require(); int epoch=Volatile.Read(ref _epoch); var d=await _api.PortalAsync(q.Value<string>("action")!,q); Require(); if(epoch!=Volatile.Read(ref _epoch))throw new DesktopAccessException(); return d; }
    /// <summary>
    /// The absence version key is sent only when preserveAnnounced is true; otherwise it is left
    /// out entirely.
    /// </summary>
    internal Task<JObject> PlanAsync(long source,long target,string command,bool preserveAnnounced=false){ var q=Request("center_schedule_plan"); q["sourceTermId"]=source;q["targetTermId"]=target;q["command"]=command; if(preserveAnnounced)q["expectedCenterPlannedAbsenceVersion"]=1; return Send(q); }
    internal Task<JObject> HistoryAsync(long source,long before=0){ var q=Request("center_schedule_history"); q["sourceTermId"]=source;q["beforeId"]=before; return Send(q); }
    internal Task<JObject> StatusAsync(string id){ var q=Request("center_schedule_status"); q["requestId"]=id; return Send(q); }
    /// <summary>
    /// Missing preview paths become null values; preservedAnnouncedCount is read with
    /// null-forgiving access, so a missing count throws. Each call makes a new GUID request ID, and
    /// ValidateInput runs before Send.
    /// </summary>
    internal Task<JObject> SaveAsync(long source,long target,string command,JObject preview,string reason){ var q=Request("center_schedule_save"); q["sourceTermId"]=source;q["targetTermId"]=target;q["command"]=command;q["expectedPlanHash"]=preview["planHash"]?.DeepClone();q["expectedSourceRevision"]=preview["plan"]?["source"]?["revision"]?.DeepClone();q["expectedAffectedCount"]=preview["plan"]?["affectedCount"]?.DeepClone();q["expectedCenterScheduleChangeVersion"]=1;q["requestId"]=Guid.NewGuid().ToString("D");q["reason"]=reason; if(preview["plan"]?.Value<bool?>("preserveAnnouncedAbsences")==true){q["expectedCenterPlannedAbsenceVersion"]=1;q["expectedPreservedAnnouncedCount"]=preview["plan"]!["preservedAnnouncedCount"]!.DeepClone();} CenterScheduleContract.ValidateInput(q); return Send(q); }
}
