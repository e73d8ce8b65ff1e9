/*
 * Runs portal reads and saves for one user and school connection. It keeps the last projected
 * scope and an edit snapshot, and one semaphore makes ReadAsync and SaveAsync run one at a time.
 * ReadAsync must succeed before SaveAsync, because a save throws while _scope is null. A save
 * first checks its target against the cached scope and then rereads the portal. It then rechecks
 * the target against the fresh data, compares that data with the snapshot, and finally sends the
 * write with the expected portal scope. Any failure inside a save clears the cached scope, so the
 * next save needs a new read.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using root;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;
public sealed class SchoolPortalService {
    /// <summary>
    /// Username, role and company id are captured here so later calls can detect a change to the
    /// shared User or User_Connection objects.
    /// </summary>
    public SchoolPortalService(User user, User_Connection school) { _user=user;_school=school;_companyGuid=school.Company_ID;_username=user.Username;_role=school.Role;_edits=new(); _editGate=new SemaphoreSlim(1,1); }
    readonly User _user; readonly User_Connection _school; readonly string _companyGuid; readonly string _username; readonly User_Role _role; JObject _scope; readonly SchoolEditSnapshot _edits; readonly SemaphoreSlim _editGate;
    /// <summary>
    /// RequireSameInstitution throws if the connection's Company_ID no longer matches the captured
    /// one. The wire value always comes from the captured id.
    /// </summary>
    string CompanyGuid { get {
        InstitutionId.Read(_school.Company_ID);
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _companyGuid);
        return InstitutionId.Read(_companyGuid).WireValue;
    } }
    /// <summary>
    /// The scope and snapshot are cleared before the request, so a failed read leaves nothing
    /// cached. Identity is checked again after the await.
    /// </summary>
    public async Task<JObject> ReadAsync() { RequireIdentity(); DesktopAccessPolicy.RequirePortal(_school.Role); if(KindergartenService.IsKindergarten(CompanyGuid)||KindergartenService.IsEducationCenter(CompanyGuid)) throw new DesktopAccessException(); await _editGate.WaitAsync(); try { _scope=null; _edits.Invalidate(); var request=new JObject{["companyGuid"]=CompanyGuid}; var r=await AlmanacApiClient.SendAsync(_user,"almanac.portal",request,null,true); DesktopAccessPolicy.RequirePortalResult(_school.Role,r); RequireIdentity(); _scope=(JObject)r.DeepClone(); _edits.Capture(request,r); return r; } finally { _editGate.Release(); } }
    /// <summary>
    /// The fields are cloned first so that adding expectedPortalScope later changes the copy and
    /// not the caller's object.
    /// </summary>
    public async Task<JObject> SaveAsync(string action, JObject fields) { RequireIdentity(); fields=(JObject)fields.DeepClone(); DesktopAccessPolicy.RequirePortal(_school.Role,action); if(KindergartenService.IsKindergarten(CompanyGuid)||KindergartenService.IsEducationCenter(CompanyGuid)) throw new DesktopAccessException(); await _editGate.WaitAsync(); try { if(_scope==null)throw new DesktopAccessException();
        // Mutations deliberately require the paired public read capability.
        // Local resource authority checks run before server rereading to avoid
        // a network/database round trip for unauthorized UI message values.
        SchoolPortalContract.RequireTarget(_scope,action,fields);
        // The reread request built from the snapshot must name the same institution. The target is
        // checked again against the fresh response, because the cached scope may be stale.
        var current=_edits.PrepareRead(); AlmanacIdentityContract.RequireSameInstitution(current.Value<string>("companyGuid"),CompanyGuid); var fresh=await AlmanacApiClient.SendAsync(_user,"almanac.portal",current,null,false); RequireIdentity(); DesktopAccessPolicy.RequirePortalResult(_school.Role,fresh); SchoolPortalContract.RequireTarget(fresh,action,fields); _edits.RequireSame(fresh);
        // A missing or malformed portal scope raises an edit conflict instead of sending the
        // write.
        var expected=fresh.Value<string>("portalScope"); if(fresh.Value<int?>("portalScopeVersion")!=1||expected==null||expected.Length!=64||!expected.All(Uri.IsHexDigit))throw new AlmanacEditConflictException("portal-scope-required"); fields["expectedPortalScope"]=expected; var r=await AlmanacApiClient.SendAsync(_user,"almanac.portal.save",new{companyGuid=CompanyGuid,action,fields},null,true); RequireIdentity(); DesktopAccessPolicy.RequirePortalResult(_school.Role,r); _scope=(JObject)r.DeepClone();_edits.Saved(r);return r; } catch { _scope=null;_edits.Invalidate(); throw; } finally { _editGate.Release(); } }
    /// <summary>
    /// The username is compared ignoring case. Reading CompanyGuid also enforces that the
    /// institution has not changed.
    /// </summary>
    void RequireIdentity() { if(!string.Equals(_username,_user.Username,StringComparison.OrdinalIgnoreCase)||_school.Role!=_role) throw new DesktopAccessException(); _=CompanyGuid; }
}
