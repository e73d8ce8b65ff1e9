/*
 * Checks a write request against the caller's profile and stamps it with the expected version,
 * actor ID and role, throwing DesktopAccessException when the request is not admitted.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using root;

namespace Almanac;

internal static class CenterSchedulingGuard
{
    /// <summary>
    /// A missing action or module reads as "" and is not a write.
    /// </summary>
    internal static bool IsWrite(JObject data) => new HashSet<string>{"save","finalize","archive"}.Contains(data.Value<string>("action")??"") && new HashSet<string>{"ec_bookings","ec_terms","ec_groups"}.Contains(data.Value<string>("module")??"");
    internal static void Prepare(JObject profile,JObject data,int actor,int role)
    {
        // The role check relies on the numeric order of User_Role from Owner to Manager.
        if(IsWrite(data)&&profile.Value<string>("institutionType")=="education_center"&&actor>0&&role is >=(int)User_Role.Owner and <=(int)User_Role.Manager) AlmanacContract.RequireVersion(profile,"centerSchedulingVersion");
        else throw new DesktopAccessException();
        foreach(string name in new[]{"expectedCenterSchedulingVersion","expectedActorUserId","expectedActorRole"})
        {
            var token=data[name]; long value=name=="expectedCenterSchedulingVersion"?1:name=="expectedActorUserId"?actor:role;
            // An existing key must be an integer equal to the stamped value; a string "1" fails.
            if(token is not null&&(token.Type!=JTokenType.Integer||token.Value<long>()!=value)) throw new DesktopAccessException();
        }
        data["expectedCenterSchedulingVersion"]=1; data["expectedActorUserId"]=actor; data["expectedActorRole"]=role;
    }
}
