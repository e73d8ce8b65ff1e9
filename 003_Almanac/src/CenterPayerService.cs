/*
 * Builds and sends center-payer portal requests for one user and school connection, checking
 * access before a request is built, before it is sent and again after each reply. Request stamps
 * every query with the institution, the action, and the actor and role captured at construction.
 * Send then passes it to the KindergartenService portal call. Invalidate disables the instance for
 * good and bumps an epoch counter, so a reply that arrives afterwards is rejected instead of
 * returned.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    internal sealed class CenterPayerService {
        /// <summary>
        /// Actor, role, company and username are snapshots taken once in the constructor, and
        /// Require compares the live objects against them.
        /// </summary>
        private root.User _user;private root.User_Connection _school;private readonly KindergartenService _api;private readonly int _actor;private readonly root.User_Role _role;private readonly string _company;private readonly string _username;private bool _active;private int _epoch;
        public CenterPayerService(root.User user,root.User_Connection school){
            _user=user;_school=school;_api=new KindergartenService(_user,_school);_actor=_user.ID;_role=_school.Role;_company=_school.Company_ID;_username=_user.Username;_active=true;
        }
        internal void Invalidate(){_active=false;Interlocked.Increment(ref _epoch);}
        private void Require(){
            // Identity, role and username are compared against the values captured at
            // construction, so a user or school object changed after creation blocks every call;
            // only Manager, Owner and Direktor pass.
            if(!_active||_user.ID!=_actor||_school.Role!=_role||!string.Equals(_user.Username,_username,StringComparison.OrdinalIgnoreCase)||!(_role==root.User_Role.Manager||_role==root.User_Role.Owner||_role==root.User_Role.Direktor))throw new DesktopAccessException();
            AlmanacIdentityContract.RequireSameInstitution(_company,_school.Company_ID);DesktopAccessPolicy.Require(_role,"finance");SensitiveDataAccess.Require(_role,"financial",SensitiveDataAccess.Operation.Read);
        }
        JObject Request(string action){Require();return new JObject{["companyGuid"]=InstitutionId.Read(_company).WireValue,["action"]=action,["expectedActorUserId"]=_actor,["expectedActorRole"]=(int)_role};}
        /// <summary>
        /// The epoch is read before the await and compared after it, so an Invalidate during the
        /// portal round trip makes this throw DesktopAccessException rather than return the reply.
        /// Saves also need financial write access.
        /// </summary>
        async Task<JObject> Send(JObject q){Require();CenterPayerContract.ValidateInput(q);if(q.Value<string>("action")=="center_payer_save")SensitiveDataAccess.Require(_role,"financial",SensitiveDataAccess.Operation.Write);int epoch=Volatile.Read(ref _epoch);var r=await _api.PortalAsync(q.Value<string>("action")!,q);Require();if(epoch!=Volatile.Read(ref _epoch))throw new DesktopAccessException();return r;}
        internal Task<JObject> OptionsAsync()=>Send(Request("center_payer_options"));
        internal Task<JObject> PageAsync(string state="all",long before=0){var q=Request("center_payer_page");q["state"]=state;q["beforeId"]=before;return Send(q);}
        internal Task<JObject> GetAsync(long id){var q=Request("center_payer_get");q["id"]=id;return Send(q);}
        internal Task<JObject> HistoryAsync(long id,long before=0){var q=Request("center_payer_history");q["id"]=id;q["beforeId"]=before;return Send(q);}
        internal Task<JObject> StatusAsync(string request){var q=Request("center_payer_status");q["requestId"]=request;return Send(q);}
        internal Task<JObject> SaveAsync(JObject preview,string command,JObject? fields,string reason,bool replacement=false){
            // A non-create takes id and expectedRevision from the preview item, so item {id:42,
            // revision:3} gives id 42 and expectedRevision 3. A create sends 0 for both, and a
            // missing item id throws AlmanacValueException.
            var q=Request("center_payer_save");var current=preview["item"] as JObject;q["expectedCenterPayerVersion"]=1;q["requestId"]=Guid.NewGuid().ToString("D");q["command"]=command;q["reason"]=reason;q["expectedScope"]=preview["sourceScope"]!.DeepClone();q["id"]=command=="create"?0:current?.Value<long>("id")??throw new AlmanacValueException(false);q["expectedRevision"]=command=="create"?0:(current!.Value<int>("revision"));
            // A replacing create points supersedesId at the previewed item, so the same item gives
            // supersedesId 42 and expectedParentRevision 3. A plain create sends 0 for both.
            if(command=="create"){q["supersedesId"]=replacement?(current?.Value<long>("id")??throw new AlmanacValueException(false)):0;q["expectedParentRevision"]=replacement?(current!.Value<int>("revision")):0;}
            // Only create and update carry fields, and they throw when fields is null. Other
            // commands send no fields key.
            if(command=="create"||command=="update")q["fields"]=fields?.DeepClone()??throw new AlmanacValueException(false);return Send(q);
        }
    }
}
