/*
 * Remembers, for each write target, the highest revision the server rejected, so a resend of that
 * revision or an older one fails locally before any request is made. Reject must be called after a
 * server conflict for BeforeWrite to know about the target. The shared map is only read or changed
 * under Gate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Almanac;

// A target revision is an optional field present in every optimistic target. Targets without a revision
// are naturally created once and retain their existing idempotency rules.
internal static class EditConflicts
{
    internal const string Message = "Записот или поврзаните податоци се променети. Не е зачувана вашата промена. Освежете, повторно изберете го записот и прегледајте ги вредностите пред ново зачувување.";
    internal const string Back = "Назад и освежи";

    /// <summary>
    /// Server error codes that IsCode reports as edit conflicts.
    /// </summary>
    static readonly HashSet<string> Codes = new(StringComparer.Ordinal)
    {
        "revision-conflict", "profile-conflict", "year-conflict", "period-conflict",
        "complaint-conflict", "document-conflict", "daily-attendance-conflict"
    };

    static readonly object Gate = new();

    static readonly Dictionary<string, long> Rejected = new();

    internal static bool IsCode(string code) => Codes.Contains(code);
    internal static bool IsConflict(Exception ex) => ex is AlmanacEditConflictException;

    /// <summary>
    /// The key is the scope plus seven request fields; a missing field renders as "name=", so
    /// requests differing in any of these fields are tracked separately.
    /// </summary>
    static string Key(string scope, JObject request) => scope + ":" +
        string.Join("|", new[] { "action", "id", "childId", "date", "userId", "recordId", "kind" }
            .Select(k => k + "=" + request[k]?.ToString(Newtonsoft.Json.Formatting.None)));

    internal static void BeforeWrite(string scope, JObject request)
    {
        // Requests without an integer revision bypass tracking entirely.
        if (request["revision"] is not { Type: JTokenType.Integer })
            return;
        // With revision 5 recorded as rejected, a retry at 5 or below throws, while 6 proceeds.
        lock (Gate)
            if (Rejected.TryGetValue(Key(scope, request), out var stale) &&
                request.Value<long>("revision") <= stale)
                throw new AlmanacEditConflictException("client-stale-revision");
    }

    internal static void Reject(string scope, JObject request)
    {
        if (request["revision"] is not { Type: JTokenType.Integer })
            return;
        lock (Gate)
        {
            var key = Key(scope, request);
            // Math.Max keeps the highest rejected revision, so a late rejection of an older
            // revision cannot lower the threshold.
            Rejected[key] = Math.Max(Rejected.GetValueOrDefault(key, -1), request.Value<long>("revision"));
        }
    }
}

internal sealed class AlmanacEditConflictException : AlmanacApiException
{
    /// <summary>
    /// Always uses the fixed conflict message and never marks the write as uncertain.
    /// </summary>
    public AlmanacEditConflictException(string code) : base(code, EditConflicts.Message, false) { }
}
