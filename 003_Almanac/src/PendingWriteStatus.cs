using System;
using System.Globalization;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

/// <summary>
/// The status look-up of pending centre finance, payer, price, session, makeup and schedule
/// saves, whose services answer a status read by request ID; the pending-requests view shows it
/// beside the checks it makes itself.
/// </summary>
internal static class PendingWriteStatus
{
    static string? Resource(string action) => action switch
    {
        "center_finance_save" => "finance",
        "center_payer_save" => "payers",
        "center_price_save" => "pricing",
        "center_makeup_save" => "makeups",
        "center_schedule_save" => "schedule",
        "center_session_save" => "sessions/",
        _ => null
    };

    /// <summary>
    /// A replay-safe save of this school that the role may send again; a session save's scope
    /// carries its term and date ("…:kg:sessions/{term}/{date}").
    /// </summary>
    internal static bool Available(User user, User_Connection school, string scope, WriteRecovery.Entry entry)
    {
        var prefix = $":{school.Company_ID?.ToLowerInvariant()}:kg:";
        return entry.Operation == "almanac.kindergarten" && entry.ReplaySafe && Resource(entry.Action) is { } resource
            && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
            && (resource == "sessions/"
                ? scope.Contains(prefix + resource, StringComparison.Ordinal) && Session(scope) is not null
                : scope.EndsWith(prefix + resource, StringComparison.Ordinal));
    }

    /// <summary>
    /// True when the host reports the save completed and the journal no longer holds it; the
    /// status read itself confirms the journal entry through WriteRecovery.ReadCompletedAsync.
    /// </summary>
    internal static async Task<bool> CheckAsync(User user, User_Connection school, string scope, WriteRecovery.Entry entry)
    {
        JObject result = entry.Action switch
        {
            "center_finance_save" => await new CenterFinanceService(user, school).StatusAsync(entry.RequestId),
            "center_payer_save" => await new CenterPayerService(user, school).StatusAsync(entry.RequestId),
            "center_price_save" => await new CenterPricingService(user, school).StatusAsync(entry.RequestId),
            "center_makeup_save" => await new CenterMakeupService(user, school).StatusAsync(entry.RequestId),
            "center_schedule_save" => await new CenterScheduleService(user, school).StatusAsync(entry.RequestId),
            "center_session_save" when Session(scope) is { } session =>
                await new CenterSessionService(user, school).StatusAsync(session.Term, session.Date, entry.RequestId),
            _ => throw new DesktopAccessException()
        };
        return result.Value<string>("status") == "completed" && WriteRecovery.PendingId(scope) is null;
    }

    static (long Term, string Date)? Session(string scope)
    {
        var parts = scope[(scope.IndexOf(":kg:sessions/", StringComparison.Ordinal) + ":kg:sessions/".Length)..].Split('/');
        return parts.Length == 2 && long.TryParse(parts[0], NumberStyles.None, CultureInfo.InvariantCulture, out var term) && term > 0
            ? (term, parts[1]) : null;
    }
}
