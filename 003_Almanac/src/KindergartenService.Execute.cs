using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

#nullable enable
namespace Almanac;

public sealed partial class KindergartenService
{
    /// <summary>
    /// One kindergarten or education-centre request: the published profile must cover it
    /// (versions, catalog), the role must be allowed it, a year or period must resolve, a daily
    /// save is bound to a fresh portal scope, and a portal read stores its scope for the epoch it
    /// was requested in. The profile read itself only needs the home task.
    /// </summary>
    private async Task<JObject> ExecuteCoreAsync(JObject data, long? epoch = null)
    {
        var action = data.Value<string>("action");
        if (action == "profile")
        {
            DesktopAccessPolicy.RequireKindergarten(_school.Role, data, null);
            return (JObject)(await ContractProfileAsync(true)).DeepClone();
        }
        var profile = await ContractProfileAsync(false);
        KindergartenContract.Require(profile, data);
        DesktopAccessPolicy.RequireKindergarten(_school.Role, data, profile);
        await ValidatePeriodAsync(profile, data);
        if (CenterSchedulingGuard.IsWrite(data) && profile.Value<string>("institutionType") == "education_center")
            CenterSchedulingGuard.Prepare(profile, data, _user.ID, (int)_school.Role);
        if (action == "portal_save") await PrepareDailySaveAsync(data);
        var result = await AlmanacApiClient.SendAsync(_user, "almanac.kindergarten", data);
        if (action == "portal")
        {
            DesktopAccessPolicy.RequireDailyResult(_school.Role, result);
            StoreDailyScope(KindergartenDailyScope.Minimize(result), epoch);
        }
        return result;
    }
}
