/*
 * Picks the checker for a completed answer by its operation and passes the uncertain flag on;
 * SendCoreAsync sets that flag to whether the operation was a write. Most named operations go
 * straight to one service's or contract's check. Kindergarten requests are offered to a chain of
 * contracts, and the first whose Handles accepts the request rebuilds the answer. Operations with
 * no case here, and kindergarten requests no contract claims, come back as received.
 */
using Newtonsoft.Json.Linq;

namespace Almanac
{
    static partial class AlmanacApiClient
    {
        /// <summary>
        /// The answer checks each operation's contract names; each rebuilds the answer from the
        /// fields it knows. Operations without such a check return the data as received.
        /// </summary>
        static JObject Validate(string operation, JObject request, JObject result, bool uncertain)
        {
            // The switch either returns at once or, for "almanac.kindergarten" only, breaks out to
            // the chain below.
            switch (operation)
            {
                // The audit check takes no uncertain flag, unlike the other cases.
                case "almanac.audit": return SecurityAuditService.Validate(request, result);
                case "almanac.backups": return InstitutionBackupService.Validate(request, result, uncertain);
                case "almanac.privacy-requests": return PrivacyRequestService.Validate(request, result, uncertain);
                case "almanac.consents": return ConsentService.Validate(request, result, uncertain);
                case "almanac.portal.workspace": return SchoolWorkspaceService.Validate(request, result, uncertain);
                // Portal reads and saves go through one projection; the trailing true is what
                // separates a save from a read.
                case "almanac.portal": return SchoolPortalContract.Project(result, uncertain);
                case "almanac.portal.save": return SchoolPortalContract.Project(result, uncertain, true);
                case "almanac.kindergarten": break;
                default: return result;
            }
            // Order matters: a request that two contracts would both accept is checked only by the
            // earlier one.
            if (CenterIdentityContract.Handles(request)) return CenterIdentityContract.Validate(request, result, uncertain);
            if (CenterStaffWriteContract.Handles(request)) return CenterStaffWriteContract.Validate(request, result, uncertain);
            if (CenterStaffMaterialsContract.Handles(request)) return CenterStaffMaterialsContract.Validate(request, result);
            if (CenterFamilyContracts.Handles(request)) return CenterFamilyContracts.Validate(request, result, uncertain);
            if (CenterActivityContract.Handles(request)) return CenterActivityContract.Validate(request, result, uncertain);
            if (CenterFinanceContract.Handles(request)) return CenterFinanceContract.Validate(request, result, uncertain);
            if (CenterVisitContract.Handles(request)) return CenterVisitContract.Validate(request, result, uncertain);
            if (CenterFinanceLocationContract.Handles(request)) return CenterFinanceLocationContract.Validate(request, result, uncertain);
            if (CenterPayerContract.Handles(request)) return CenterPayerContract.Validate(request, result, uncertain);
            if (CenterPricingContract.Handles(request)) return CenterPricingContract.Validate(request, result, uncertain);
            if (CenterSessionContract.Handles(request)) return CenterSessionContract.Validate(request, result, uncertain);
            if (CenterNoticeContract.Handles(request)) return CenterNoticeContract.Validate(request, result, uncertain);
            if (CenterMakeupContract.Handles(request)) return CenterMakeupContract.Validate(request, result, uncertain);
            if (CenterScheduleContract.Handles(request)) return CenterScheduleContract.Validate(request, result, uncertain);
            if (CenterResourceContract.Handles(request)) return CenterResourceContract.Validate(request, result, uncertain);
            if (CenterSafetyContract.Handles(request)) return CenterSafetyContract.Validate(request, result, uncertain);
            // The daily-scope check runs only for the portal and portal_save actions, and nothing
            // else in the chain claimed them; the result is then returned as received.
            if (request.Value<string>("action") is "portal" or "portal_save") KindergartenDailyScope.Validate(request, result, uncertain);
            return result;
        }
    }
}
