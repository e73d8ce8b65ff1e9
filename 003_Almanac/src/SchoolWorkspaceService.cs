/*
 * Serves one workspace screen for a school connection. Administrators are delegated in full to
 * SchoolStructureService. Teachers, on an allowed screen, call the "almanac.portal.workspace"
 * endpoint directly. For that path, a read stores the query fields, and each write sends the
 * workspaceHash from the previous reply as expectedHash; any failure clears the hash, so a new
 * read is needed before the next write. Validate checks a workspace reply against the expected
 * version, role, screen, institution and hash format. It then copies only the listed top-level
 * keys and the schema's tables and columns into a new object.
 */
using System.Collections.Concurrent;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

public sealed class SchoolWorkspaceService
{
    /// <summary>
    /// Screens a teacher may open; compared ordinally, so case must match exactly.
    /// </summary>
    internal static readonly string[] Screens =
    [
        "adaptive_practice", "teacher_cabinet", "teaching_records",
        "curriculum", "homework_assignments", "official_grades",
        "co_teaching", "skill_assignments", "trouble_spots",
        "benchmark_diagnostics", "realtime_diagnostics",
        "universal_screener", "action_plan",
        "teacher_quizzes", "test_library"
    ];
    /// <summary>
    /// Table catalog loaded from Catalogs/school-workspace.json on first use; each property names a
    /// table and must carry a "columns" array, or Validate throws.
    /// </summary>
    private static readonly Lazy<JObject> Schema = new(() =>
        JObject.Parse(File.ReadAllText(Path.Combine(
            AppContext.BaseDirectory, "Catalogs",
            "school-workspace.json"))));
    private User _user;
    private User_Connection _school;
    private string _screen;
    private readonly SchoolStructureService? _administration;
    private readonly string _company;
    private readonly string _username;
    private readonly root.User_Role _role;
    private readonly SemaphoreSlim _gate;
    private JObject _query;
    /// <summary>
    /// Hash from the last successful reply; null means the next write must wait for a read.
    /// </summary>
    private string? _hash;
    public SchoolWorkspaceService(User user, User_Connection school, string screen)
    {
        _user = user;
        _school = school;
        _screen = screen;
        _administration = SchoolModuleAccess.IsAdministrator(_school.Role)
            ? new SchoolStructureService(_user, _school)
            : null;
        _company = _school.Company_ID;
        _username = _user.Username;
        _role = _school.Role;
        _gate = new SemaphoreSlim(1, 1);
        _query = [];
    }
    internal Task<ClientAuditAction> BeginAuditAsync(string kind)
    {
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
        if (_school.Role != _role || !CanOpen(_school.Role, _screen))
        {
            throw new DesktopAccessException();
        }
        return ClientAuditAction.BeginAsync(_user, _school.Company_ID, _school.Role,
            "school_analytics", kind);
    }
    /// <summary>
    /// Since &amp;&amp; binds tighter than ||, this is administrator OR (teacher AND teacher_portal
    /// allowed AND listed screen); administrators pass for any screen.
    /// </summary>
    public static bool CanOpen(root.User_Role role, string screen) =>
        SchoolModuleAccess.IsAdministrator(role) ||
        role is root.User_Role.Teacher &&
        DesktopAccessPolicy.Allows(role, "teacher_portal")
        && Screens.Contains(screen, StringComparer.Ordinal);
    public bool IsRestricted => _administration is null;
    public Task<Almanac_Structure_Data_Out> ReadAsync() =>
        ExecuteAsync(new Almanac_Structure_Data_In { Action = "read" });
    public Task<Almanac_Structure_Data_Out> SaveAsync(
        Almanac_Structure_Data_In input) => ExecuteAsync(input);
    private async Task<Almanac_Structure_Data_Out> ExecuteAsync(
        Almanac_Structure_Data_In input)
    {
        if (_administration is not null)
        {
            return input.Action == "read"
                ? await _administration.ReadAsync()
                : await _administration.SaveAsync(input);
        }
        // Compares the current role, username (case-insensitively) and screen access against the
        // values captured at construction.
        if (CanOpen(_school.Role, _screen) is false || _school.Role != _role ||
            string.Equals(_user.Username, _username, StringComparison.OrdinalIgnoreCase)
                is false)
        {
            throw new DesktopAccessException();
        }
        AlmanacIdentityContract.RequireSameInstitution(_school.Company_ID, _company);
        AlmanacIdentityContract.RequireSameInstitution(input.Company_GUID, _company);
        var company = InstitutionId.Read(_company).WireValue;
        await _gate.WaitAsync();
        try
        {
            var fields = AlmanacApiClient.Fields(input);
            fields.Remove("Action");
            fields.Remove("Company_GUID");
            // A read resets the hash and stores a copy of its fields as the query sent with later
            // writes; a write with no hash throws a refresh-required conflict before anything is
            // sent.
            if (input.Action.StartsWith("read", StringComparison.Ordinal))
            {
                _hash = null;
                _query = (JObject)fields.DeepClone();
            }
            else if (_hash is null)
            {
                throw new AlmanacEditConflictException(
                    "client-school-refresh-required");
            }
            var result = await AlmanacApiClient.SendAsync(
                _user, "almanac.portal.workspace",
                new JObject
                {
                    ["companyGuid"] = company,
                    ["screen"] = _screen,
                    ["action"] = input.Action,
                    ["fields"] = fields,
                    ["query"] = (JObject)_query.DeepClone(),
                    ["expectedHash"] = _hash
                },
                mutation: true);
            // The identity checks run again after the call, and the new hash is stored only if
            // they pass.
            if (_school.Role != _role || string.Equals(_user.Username, _username,
                    StringComparison.OrdinalIgnoreCase) is false)
            {
                throw new DesktopAccessException();
            }
            AlmanacIdentityContract.RequireSameInstitution(
                _school.Company_ID, _company);
            _hash = result.Value<string>("workspaceHash");
            return result.ToObject<Almanac_Structure_Data_Out>()
                ?? throw new AlmanacContractException(
                    "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                    uncertain: false);
        }
        catch
        {
            // Any failure, including a refused identity check, clears the hash, so the next write
            // throws until another read succeeds.
            _hash = null;
            throw;
        }
        finally
        {
            _gate.Release();
        }
    }
    /// <summary>
    /// The uncertain flag is passed to every contract exception thrown here. Fields not named below
    /// or in the schema never reach the returned object.
    /// </summary>
    internal static JObject Validate(
        JObject request, JObject result, bool uncertain)
    {
        void Require(bool condition)
        {
            if (!condition)
            {
                throw new AlmanacContractException(
                    "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                    uncertain);
            }
        }
        // The reply must report version 1, the teacher role, the requested listed screen, the same
        // institution GUID and a 64-character hex hash.
        Require(result["workspaceVersion"]?.Type == JTokenType.Integer &&
            result.Value<int>("workspaceVersion") == 1 &&
            result["role"]?.Type == JTokenType.Integer &&
            result.Value<int>("role") == (int)root.User_Role.Teacher);
        Require(result.Value<string>("screen") == request.Value<string>("screen") &&
            Screens.Contains(result.Value<string>("screen"), StringComparer.Ordinal));
        Require(Guid.TryParse(result.Value<string>("company_guid"), out var company) &&
            Guid.TryParse(request.Value<string>("companyGuid"), out var requested) &&
            company == requested);
        Require(result["workspaceHash"]?.Type == JTokenType.String &&
            result.Value<string>("workspaceHash") is { Length: 64 } workspaceHash &&
            workspaceHash.All(Uri.IsHexDigit));
        var safe = new JObject();
        foreach (var name in new[]
        {
            "workspaceVersion", "role", "screen", "company_guid",
            "workspaceHash", "saved_id"
        })
        {
            if (result[name] is { } value) safe[name] = value.DeepClone();
        }
        // For each schema table present in the reply, rows are rebuilt keeping only the schema's
        // columns. For example, with columns {id, name}, the row {id:1, name:"A", extra:2} becomes
        // {id:1, name:"A"}, while {id:[1]} fails because nested values are refused.
        foreach (var descriptor in Schema.Value.Properties())
        {
            if (result[descriptor.Name] is { } table)
            {
                Require(table is JArray);
                var rows = (JArray)table;
                // More than 10000 rows in one table fails the whole reply.
                Require(rows.Count <= 10000);
                var columns = ((JArray)descriptor.Value["columns"]!)
                    .Values<string>().ToHashSet(StringComparer.Ordinal);
                var approved = new JArray();
                foreach (var rowToken in rows)
                {
                    Require(rowToken is JObject);
                    var row = (JObject)rowToken;
                    var next = new JObject();
                    foreach (var cell in row.Properties().Where(p => columns.Contains(p.Name)))
                    {
                        Require(cell.Value.Type is not (JTokenType.Object or JTokenType.Array));
                        next[cell.Name] = cell.Value.DeepClone();
                    }
                    approved.Add(next);
                }
                safe[descriptor.Name] = approved;
            }
        }
        // These five tables must come through the schema loop, so they must be listed in the
        // schema and present in the reply.
        foreach (var name in new[] { "classes", "subjects", "students", "staff", "class_subjects" })
        {
            Require(safe[name] is JArray);
        }
        // The practice question is kept only on the adaptive_practice screen, trimmed to the
        // curriculum_questions columns; its values are not checked for nesting.
        if (result["next_practice_question"] is JObject question &&
            result.Value<string>("screen") == "adaptive_practice")
        {
            var columns = ((JArray)Schema.Value["curriculum_questions"]!["columns"]!)
                .Values<string>().ToHashSet(StringComparer.Ordinal);
            safe["next_practice_question"] = new JObject(question.Properties()
                .Where(p => columns.Contains(p.Name))
                .Select(p => new JProperty(p.Name, p.Value.DeepClone())));
        }
        return safe;
    }
}
