/*
 * Sends center-session requests to the kindergarten portal for one user and school, pinned to the
 * identity seen at construction. Request builds the shared base fields, and the public methods add
 * per-action fields. Send checks the request against the contract and runs the call. Access is
 * checked before building, before sending and after the reply. An epoch counter rejects replies
 * that finish after Invalidate.
 */
using root;

namespace Almanac;

internal sealed class CenterSessionService {
  private readonly User _user; private readonly User_Connection _school; private readonly KindergartenService _api;
  private readonly int _actor; private readonly User_Role _role; private readonly string _company,_username;
  private bool _active; private int _epoch;
  /// <summary>
  /// Captures the actor, role, company and username once, so later changes on the shared User or
  /// connection are detected by Require.
  /// </summary>
  public CenterSessionService(User user,User_Connection school){_user=user;_school=school;_api=new KindergartenService(_user,_school);_actor=_user.ID;_role=_school.Role;_company=_school.Company_ID;_username=_user.Username;_active=true;}
  /// <summary>
  /// Bumps the epoch so that requests already awaiting a reply fail when they return.
  /// </summary>
  internal void Invalidate(){_active=false;Interlocked.Increment(ref _epoch);} 
  /// <summary>
  /// Fails when the service is invalidated, when the live user or role differs from the captured
  /// one, or when the role is not one of the four allowed. Then the institution and desktop policy
  /// checks run.
  /// </summary>
  void Require(){if(!_active||_user.ID!=_actor||_school.Role!=_role||!string.Equals(_user.Username,_username,StringComparison.OrdinalIgnoreCase)||_role is not User_Role.Owner and not User_Role.Direktor and not User_Role.Manager and not User_Role.Teacher)throw new DesktopAccessException();AlmanacIdentityContract.RequireSameInstitution(_company,_school.Company_ID);DesktopAccessPolicy.Require(_role,_role==(User_Role)23?"teacher_portal":"governance");}
  private Newtonsoft.Json.Linq.JObject Request(string action,long term,string date){Require();return new(){["companyGuid"]=InstitutionId.Read(_company).WireValue,["action"]=action,["expectedActorUserId"]=_actor,["expectedActorRole"]=(int)_role,["termId"]=term,["date"]=date};}
  /// <summary>
  /// The epoch is read before the await and compared after it, so Invalidate during the call makes
  /// the result be discarded.
  /// </summary>
  private async Task<Newtonsoft.Json.Linq.JObject> Send(Newtonsoft.Json.Linq.JObject q){Require();CenterSessionContract.ValidateInput(q);int epoch=Volatile.Read(ref _epoch);Newtonsoft.Json.Linq.JObject r=await _api.PortalAsync(q.Value<string>("action")!,q);Require();if(epoch!=Volatile.Read(ref _epoch))throw new DesktopAccessException();return r;}
  internal Task<Newtonsoft.Json.Linq.JObject> GetAsync(long term,string date)=>Send(Request("center_session_get",term,date));
  internal Task<Newtonsoft.Json.Linq.JObject> HistoryAsync(long term,string date,long before=0){Newtonsoft.Json.Linq.JObject q=Request("center_session_history",term,date);q["beforeId"]=before;return Send(q);}
  internal Task<Newtonsoft.Json.Linq.JObject> StatusAsync(long term,string date,string request){Newtonsoft.Json.Linq.JObject q=Request("center_session_status",term,date);q["requestId"]=request;return Send(q);}
  /// <summary>
  /// expectedRevision comes from the preview's report, or 0 when none exists yet. A new requestId
  /// is made on each call, so a retry is a new request. StatusAsync needs the id from the original
  /// save request.
  /// </summary>
  internal Task<Newtonsoft.Json.Linq.JObject> SaveAsync(long term,string date,Newtonsoft.Json.Linq.JObject preview,Newtonsoft.Json.Linq.JObject fields,bool complete){Newtonsoft.Json.Linq.JObject q=Request("center_session_save",term,date);q["expectedCenterSessionReportVersion"]=1;q["requestId"]=Guid.NewGuid().ToString("D");q["expectedRevision"]=preview["report"] is Newtonsoft.Json.Linq.JObject p?p.Value<int>("revision"):0;q["expectedScope"]=preview["scope"]!.DeepClone();q["command"]=complete?"complete":"draft";q["fields"]=fields.DeepClone();return Send(q);}
}
