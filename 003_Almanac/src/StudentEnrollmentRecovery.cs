/*
 * Keeps a server-held record of a pending student enrollment or transfer, keyed by user, company
 * and request fields, so that a write with an unknown outcome can be resumed. ReadAsync asks the
 * server first. If the server has nothing, a local JSON file under the user's application data is
 * validated and pushed to the server as a legacy save. Every server reply must carry recovery
 * version 1 and an enrollment field, and every record passes Validate; anything else raises the
 * uncertain-write exception.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using System.Security.Cryptography;
using System.Text;

namespace Almanac;

internal static class StudentEnrollmentRecovery
{
    private const string UncertainWrite =
        "Исходот од запишувањето е неизвесен. Отворете „Незавршени барања“. Освежување само по себе не докажува дали запишувањето завршило.";

    internal sealed record Continuation(
        long StudentId, long ClassId, long YearId, string Action,
        Guid? SaveRequestId = null);

    /// <summary>
    /// Lowercasing makes keys case-insensitive for user and company, and the hex SHA-256 digest is
    /// always 64 characters, which is the shape ExecuteAsync demands.
    /// </summary>
    internal static string Key(string username, string company, object fields) =>
        Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(
            username.ToLowerInvariant() + ":" + company.ToLowerInvariant() + ":" +
            JsonConvert.SerializeObject(fields))));
    private static Continuation Validate(Continuation? value)
    {
        // Ids must be positive and fit in an int, and the action must be one of two names; a null
        // SaveRequestId passes but Guid.Empty does not.
        if (value is not
        {
            StudentId: > 0
            and <= int.MaxValue,
            ClassId: > 0
            and <= int.MaxValue,
            YearId: > 0
            and <= int.MaxValue,
            Action: "enroll_student" or "transfer_student"
        } || value.SaveRequestId == Guid.Empty)
        {
            throw new AlmanacUncertainWriteException(UncertainWrite, null);
        }
        return value;
    }
    internal static async Task<Continuation?> ReadAsync(
        User user, string company, string key)
    {
        var current = await ExecuteAsync(user, company, key, "enrollment_read");
        if (current is not null) return current;
        var path = Path.Combine(Environment.GetFolderPath(
            Environment.SpecialFolder.LocalApplicationData),
            "Almanac", "enrollment-recovery", key + ".json");
        if (!File.Exists(path)) return null;
        Continuation value;
        try
        {
            value = Validate(JsonConvert.DeserializeObject<Continuation>(
                await File.ReadAllTextAsync(path)));
        }
        catch (Exception verification) when
            (verification is IOException or UnauthorizedAccessException or JsonException)
        {
            // A file that cannot be read or parsed is reported as an uncertain write, never as "no
            // record".
            throw new AlmanacUncertainWriteException(UncertainWrite, verification);
        }
        // The file is not deleted here; the server's stored copy is what gets returned.
        return await ExecuteAsync(user, company, key, "enrollment_save",
            value, true);
    }
    internal static async Task SaveAsync(User user, string company,
        string key, Continuation value)
    {
        // Record equality compares every member, so the save counts only if the server echoes back
        // an identical record.
        if (await ExecuteAsync(user, company, key, "enrollment_save", Validate(value)) !=
            value)
        {
            throw new AlmanacUncertainWriteException(UncertainWrite, null);
        }
    }
    internal static async Task ClearAsync(User user, string company,
        string key, Continuation value)
    {
        // Clearing is confirmed only by a JSON null enrollment in the reply.
        if (await ExecuteAsync(user, company, key, "enrollment_clear", value) is not null)
            throw new AlmanacUncertainWriteException(UncertainWrite, null);
    }
    private static async Task<Continuation?> ExecuteAsync(User user, string company,
        string key, string action, Continuation? value = null, bool legacy = false)
    {
        if (key.Length != 64 || !key.All(Uri.IsHexDigit)) throw new AlmanacValueException(false);
        var response = await AlmanacApiClient.SendAsync(user, "almanac.write-recovery", new
        {
            company, key, action, enrollment = value, legacy
        });
        if (response.Value<int?>("recoveryVersion") != 1 ||
            response["enrollment"] is not { } enrollment)
        {
            throw new AlmanacUncertainWriteException(UncertainWrite, null);
        }
        // A missing enrollment field fails above, while an explicit null means no record.
        return enrollment.Type == JTokenType.Null ? null :
            Validate(enrollment.ToObject<Continuation>());
    }
}
