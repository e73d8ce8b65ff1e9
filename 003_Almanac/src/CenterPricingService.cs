/*
 * Builds center pricing requests for options, paging, single items, history, status and saves, and
 * sends them through the portal client. Each request carries the institution, the action, and the
 * actor id and role that are expected to make it. Request checks access before building the query,
 * and Send checks it again before the call. Send also validates the input and requires write
 * access for saves. After the awaited call, Send checks access once more and compares the epoch,
 * so Invalidate discards any response still in flight.
 */
using Newtonsoft.Json.Linq;
using root;
using System.Threading;
namespace Almanac;
 internal sealed class CenterPricingService
{
  private
    User
    _user;
  private
    User_Connection
    _school;
  private readonly
    KindergartenService
    _api;
  private readonly
    int
    _actor;
  private readonly
    User_Role
    _role;
  private readonly
    string
    _company;
  private readonly
    string
    _username;
  private bool
    _active;
  private int
    _epoch;
   /// <summary>
   /// Snapshots the user id, role, company and username so that Require can compare the live
   /// objects against them; any change after construction makes every later call throw.
   /// </summary>
   public CenterPricingService(
    User
    user,
    User_Connection
    school)
  {
    _user=user;
    _school=school;
    _api=new(_user,_school);
    _actor=_user.ID;
    _role=_school.Role;
    _company=_school.Company_ID;
    _username=_user.Username;
    _active=true;
  }
   internal void Invalidate()
  {
    // Clearing _active fails later Require calls, and the epoch increment also rejects calls
    // already awaiting the portal.
    _active=false;
    Interlocked.Increment(ref _epoch);
  }
   private void Require()
  {
    if(!_active||
    _user.ID!=_actor||
    _school.Role!=_role||
    !string.Equals(
    _user.Username,
    _username,
    StringComparison.OrdinalIgnoreCase)||
    _role is not(
    User_Role.Direktor
    or
    User_Role.Owner
    or
    User_Role.Manager))throw new
    DesktopAccessException();
    AlmanacIdentityContract.RequireSameInstitution(_company,_school.Company_ID);
    DesktopAccessPolicy.Require(
    _role,
    "finance");
    SensitiveDataAccess.Require(_role,"financial",
    SensitiveDataAccess.Operation.Read);
  }
   private JObject Request(string
    action)
  {
    Require();
    return new()
    {
      ["companyGuid"]=InstitutionId.Read(_company).WireValue,
      ["action"]=action,
      ["expectedActorUserId"]=_actor,
      ["expectedActorRole"]=(int)_role
    };
  }
  private async
    Task<JObject>Send(JObject q)
  {
    Require();
    CenterPricingContract.ValidateInput(q);
    if(q.Value<string>("action")==
    "center_price_save")
    SensitiveDataAccess.Require(_role, "financial",
    SensitiveDataAccess.Operation.Write);
    // For example, if epoch 3 is read here and Invalidate runs during the await, the epoch becomes
    // 4, the comparison below fails and the result is dropped.
    int
    epoch=Volatile.Read(ref _epoch);
    var
    r=await _api.PortalAsync(q.Value<string>("action"),q);
    // Checked again because the user or role may change while the portal call is pending.
    Require();
    if(epoch!=Volatile.Read(ref _epoch))throw new
    DesktopAccessException();
    return r;
  }
   internal Task<JObject>OptionsAsync()=>
    Send(Request("center_price_options"));
   internal Task<JObject>PageAsync(string state="all",long before=0)
  {
    var
    q=Request("center_price_page");
    q["state"]=state;
    q["beforeId"]=before;
    return Send(q);
  }
   internal Task<JObject>GetAsync(long id)
  {
    var
    q=Request("center_price_get");
    q["id"]=id;
    return Send(q);
  }
   internal Task<JObject>HistoryAsync(long id,long before=0)
  {
    var
    q=Request("center_price_history");
    q["id"]=id;
    q["beforeId"]=before;
    return Send(q);
  }
   internal Task<JObject>StatusAsync(string request)
  {
    var
    q=Request("center_price_status");
    q["requestId"]=request;
    return Send(q);
  }
   internal Task<JObject>SaveAsync(
    JObject preview,
    string command,
    JObject fields,
    string
    reason,
    bool replacement=false)
  {
    var
    q=Request("center_price_save");
    var
    current=preview["item"]as JObject;
    q["expectedCenterPricingVersion"]=1;
    // Each call gets a new id, in the same form StatusAsync sends as requestId.
    q["requestId"]=Guid.NewGuid().ToString("D");
    q["command"]=command;
    q["reason"]=reason;
    q["expectedScope"]=preview["sourceScope"].DeepClone();
    // Create sends id and revision 0; any other command needs the preview's item and throws
    // without it, so the later `current!` cannot be null.
    q["id"]=command=="create"?0:
    (current??throw new
    AlmanacValueException()).Value<long>("id");
    q["expectedRevision"]=command=="create"?0:
    current!.Value<int>("revision");
    if(command=="create")
    {
      // A replacement create supersedes the preview's item and expects its revision; a plain
      // create sends 0 for both.
      q["supersedesId"]=replacement?
      (current??throw new
      AlmanacValueException()).Value<long>("id"):0;
      q["expectedParentRevision"]=replacement?
      current!.Value<int>("revision"):0;
    }
    // Fields are required only for create and update, and they are deep-cloned so the query keeps
    // its own copy.
    if(command=="create"||command=="update")q["fields"]=
    fields?.DeepClone()??throw new
    AlmanacValueException();
    return Send(q);
  }
}
