/*
 * Sends the school's structure reads and writes to the "almanac.school.data" endpoint for an
 * administrator and returns the typed result. Every call runs through ExecuteAsync, which checks
 * the role and institution, builds a request with top-level companyGuid and action, and waits on a
 * one-slot gate. A read records a snapshot. A write first re-reads, requires the data to match
 * that snapshot, sends the change and then updates the snapshot. Student enrollment saves also
 * keep a continuation record under a caller-chosen key, so an interrupted enrollment can be
 * resumed or cleared later.
 */
using System.Security.Cryptography;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
using Windows.ApplicationModel.DataTransfer;

namespace Almanac;

public sealed partial class SchoolStructureService
{
    private readonly User _user;
    private readonly User_Connection _school;
    /// <summary>
    /// Institution captured at construction; later calls compare both the connection's current
    /// Company_ID and each request's Company_GUID against it.
    /// </summary>
    private readonly string _companyGuid;
    /// <summary>
    /// Snapshot from the latest read; each write is checked against it before it is sent.
    /// </summary>
    private readonly SchoolEditSnapshot _edits = new();
    /// <summary>
    /// Admits one request at a time, so the pre-write check, the write and the snapshot update of
    /// two calls never interleave.
    /// </summary>
    private readonly SemaphoreSlim _editGate = new(1, 1);
    public SchoolStructureService(User user, User_Connection school)
    {
        _user = user ?? throw new ArgumentNullException(nameof(user));
        _school = school ?? throw new ArgumentNullException(nameof(school));
        _companyGuid = school.Company_ID;
    }
    public Task<Almanac_Structure_Data_Out> ReadAsync() =>
        ExecuteAsync(new Almanac_Structure_Data_In { Action = "read" });
    internal Task<ClientAuditAction> BeginAuditAsync(string kind) =>
        ClientAuditAction.BeginAsync(_user, _school.Company_ID, _school.Role, "school", kind);
    internal Task<StudentEnrollmentRecovery.Continuation?> ReadEnrollmentAsync(string key) =>
        StudentEnrollmentRecovery.ReadAsync(_user, _school.Company_ID, key);
    internal Task ClearEnrollmentAsync(string key, StudentEnrollmentRecovery.Continuation value) =>
        StudentEnrollmentRecovery.ClearAsync(_user, _school.Company_ID, key, value);
    /// <summary>
    /// Before sending, this fails if a continuation is already stored under the key. After the
    /// server answers and before the result is acknowledged, it stores the returned saved_id, the
    /// class, year, action and request ID, so the enrollment step can be resumed after an
    /// interruption.
    /// </summary>
    internal Task<Almanac_Structure_Data_Out> SaveStudentForEnrollmentAsync(
        Almanac_Structure_Data_In data, string key, long classId, long yearId, string action) =>
        ExecuteAsync(data, async (requestId, result) =>
        {
            await StudentEnrollmentRecovery.SaveAsync(
                _user,
                _school.Company_ID,
                key,
                new StudentEnrollmentRecovery.Continuation(
                    result.Value<long>("saved_id"),
                    classId,
                    yearId,
                    action,
                    requestId));
        }, async () =>
        {
            if (await ReadEnrollmentAsync(key) is not null)
            {
                throw new InvalidOperationException(
                    "Има незавршено барање за овој опфат. Нов ID или изменета содржина не може да го замени.");
            }
        });
    /// <summary>
    /// Returns false when no recovery entry exists for the scope. With an entry, it returns false
    /// only when the continuation has a request ID, the entry is a save_student on the school data
    /// operation with that same ID, and CompleteAuditedAsync succeeds; the short-circuit means
    /// completion is attempted only on a full match.
    /// </summary>
    internal async Task<bool> EnrollmentPendingAsync(
        string scope, StudentEnrollmentRecovery.Continuation value)
    {
        await WriteRecovery.RefreshAsync(_user);
        if (!WriteRecovery.ForUser(_user.Username)
            .TryGetValue(scope, out var entry))
        {
            return false;
        }
        return value.SaveRequestId is not { } requestId ||
            entry.Operation != "almanac.school.data" ||
            entry.Action != "save_student" ||
            entry.RequestId != requestId.ToString("D") ||
            !await WriteRecovery.CompleteAuditedAsync(_user, scope, entry);
    }
    internal void RequireExport()
    {
        AlmanacIdentityContract.RequireSameInstitution(
            _school.Company_ID, _companyGuid);
        SensitiveDataAccess.RequireAll(_school.Role, SensitiveDataAccess.Operation.Export);
    }
    public Task<Almanac_Structure_Data_Out> SaveAsync(Almanac_Structure_Data_In data)
    {
        ArgumentNullException.ThrowIfNull(data);
        if (data.Action is "save_privacy_consent" or "save_retention_policy")
        {
            throw new AlmanacContractException(
                "Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.",
                false);
        }
        // Only the exact action "read" is refused; other actions starting with "read" pass and
        // take the read branch of ExecuteAsync.
        if (string.IsNullOrWhiteSpace(data.Action) || data.Action == "read")
            throw new ArgumentException("A write action is required.",
                nameof(data));
        return ExecuteAsync(data);
    }
    /// <summary>
    /// The optional callbacks are passed to SendAsync for the final request only, never to the
    /// pre-write read.
    /// </summary>
    private async Task<Almanac_Structure_Data_Out> ExecuteAsync(
        Almanac_Structure_Data_In data,
        Func<Guid, JObject, Task>? beforeAcknowledge = null,
        Func<Task>? beforeSend = null)
    {
        if (!SchoolModuleAccess.IsAdministrator(_school.Role))
        {
            throw new DesktopAccessException();
        }
        DesktopAccessPolicy.Require(_school.Role, "instruction");
        SensitiveDataAccess.RequireSchool(_school.Role, data.Action);
        InstitutionId.Read(_school.Company_ID);
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _companyGuid);
        AlmanacIdentityContract.RequireSameInstitution(data.Company_GUID, _companyGuid);
        var fields = AlmanacApiClient.Fields(data);
        // Company_GUID and Action are sent as top-level companyGuid and action, so they are
        // removed from fields to avoid sending them twice.
        fields.Remove("Company_GUID");
        fields.Remove("Action");
        var company = InstitutionId.Read(_companyGuid).WireValue;
        var request = JObject.FromObject(new
        {
            companyGuid = company,
            action = data.Action,
            fields
        });
        await _editGate.WaitAsync();
        JObject result;
        try
        {
            if (data.Action.StartsWith("read", StringComparison.Ordinal))
            {
                result = await AlmanacApiClient.SendAsync(
                    _user, "almanac.school.data", request,
                    mutation: true,
                    beforeAcknowledge: beforeAcknowledge,
                    beforeSend: beforeSend);
                _edits.Capture(request, result);
            }
            else
            {
                // Writes re-read the state the snapshot describes and require it unchanged before
                // sending the change, so a change made elsewhere since the last read stops the
                // write.
                var read = _edits.PrepareRead();
                var current = await AlmanacApiClient.SendAsync(
                    _user, "almanac.school.data", read,
                    mutation: false);
                _edits.RequireSame(current);
                result = await AlmanacApiClient.SendAsync(
                    _user, "almanac.school.data", request,
                    mutation: true,
                    beforeAcknowledge: beforeAcknowledge,
                    beforeSend: beforeSend);
                _edits.Saved(result);
            }
        }
        catch (AlmanacEditConflictException)
        {
            // A conflict drops the snapshot, so the next write can proceed only after a fresh
            // read.
            _edits.Invalidate();
            throw;
        }
        finally
        {
            _editGate.Release();
        }
        // The role check runs again after the response, once the gate has been released.
        SensitiveDataAccess.RequireSchool(_school.Role, data.Action);
        return result.ToObject<Almanac_Structure_Data_Out>()
            ?? throw new InvalidOperationException(
                "School structure result is missing.");
    }
}
