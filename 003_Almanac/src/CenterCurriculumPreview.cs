/*
 * Holds a centre's curriculum catalog (subject curricula, group programs, group-to-program
 * assignments and an optional default program) and moves it between a per-institution JSON file
 * and the server portal. Server reads return the catalog together with a revision number. A save
 * sends back the revision its change was based on. UpdateAsync chains a read, a caller-supplied
 * edit and that save. Both read and save responses pass through one shape check before use.
 */
namespace Almanac;

using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

internal sealed record GroupCurriculum(
    Guid Id,
    Guid Series,
    int Version,
    string Title,
    Guid[] Subjects,
    long[] SubjectIds = null,
    bool Published = false,
    string? Description = null,
    string? Status = null);
internal sealed record CurriculumAssignment(long GroupId, Guid ProgramId);

internal sealed class CenterCurriculumPreview
{
    internal const string ReadOnlyMessage = "Локалните наставни програми се достапни само за читање.";
    internal const string Capability = "centerCurriculumVersion";
    /// <summary>
    /// The file name is the institution's wire value, so each institution keeps its own catalog
    /// under the user's local application data folder.
    /// </summary>
    private static string FileFor(IdentityScope scope) =>
        Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Almanac",
            "CurriculumPreview",
            scope.Institution.WireValue + ".json");
    internal static CenterCurriculumPreview Read(IdentityScope scope)
    {
        var path = FileFor(scope);
        // A missing file yields an empty catalog with all three lists empty and no default, not an
        // error.
        if (!File.Exists(path)) return new();
        using var stream = new FileStream(
            path,
            FileMode.Open,
            FileAccess.Read,
            FileShare.Read | FileShare.Delete);
        using var reader = new StreamReader(stream);
        // A file whose JSON is the literal null deserializes to null and is reported as invalid
        // data.
        return JsonConvert.DeserializeObject<CenterCurriculumPreview>(reader.ReadToEnd())
            ?? throw new InvalidDataException();
    }

    internal static async Task<(long revision, CenterCurriculumPreview catalog)> ReadServerAsync(
        SchoolModuleNavigation navigation,
        KindergartenService service) =>
        Parse(await service.PortalAsync("center_curriculum_get", Authority(navigation)));

    internal static async Task UpdateAsync(
        SchoolModuleNavigation navigation,
        KindergartenService service,
        Action<CenterCurriculumPreview> update)
    {
        // The revision read here is passed unchanged to the save, so the request states which
        // version the edit was applied to.
        var (revision, catalog) = await ReadServerAsync(navigation, service);
        update(catalog);
        await SaveServerAsync(navigation, service, revision, catalog);
    }
    internal static async Task SaveServerAsync(
        SchoolModuleNavigation navigation,
        KindergartenService service,
        long revision,
        CenterCurriculumPreview catalog)
    {
        var request = Authority(navigation);
        request["expectedRevision"] = revision;
        request["catalog"] = Newtonsoft.Json.Linq.JObject.FromObject(catalog);
        var (returnedRevision, returned) = Parse(await service.PortalAsync("center_curriculum_set", request));
        // With revision 5 sent, a reply of 4 fails, while 5 or 6 passes. The returned catalog must
        // also serialize to exactly the JSON that was sent.
        if (returnedRevision < revision ||
            !Newtonsoft.Json.Linq.JToken.DeepEquals(Newtonsoft.Json.Linq.JObject.FromObject(returned), request["catalog"]))
            throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
    }
    /// <summary>
    /// Both the get and set requests start from this object, which names the acting user and their
    /// role as an integer.
    /// </summary>
    private static Newtonsoft.Json.Linq.JObject Authority(SchoolModuleNavigation navigation) =>
        new()
        {
            ["expectedActorUserId"] = navigation.User.ID,
            ["expectedActorRole"] = (int)navigation.School.Role
        };
    private static (long revision, CenterCurriculumPreview catalog) Parse(Newtonsoft.Json.Linq.JObject response)
    {
        // The revision must be a non-negative JSON integer, so a quoted "3" or a 2.0 is rejected,
        // and the catalog must be an object.
        if (response["revision"] is null || response["revision"].Type != Newtonsoft.Json.Linq.JTokenType.Integer ||
            response.Value<long>("revision") < 0 ||
            response["catalog"] is not Newtonsoft.Json.Linq.JObject catalogJObject)
            throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        return (
            response.Value<long>("revision"),
            catalogJObject.ToObject<CenterCurriculumPreview>() ?? throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false));
    }
    public List<SubjectCurriculum> Subjects { get; init; } = new();
    public List<GroupCurriculum> Programs { get; init; } = new();
    public List<CurriculumAssignment> Assignments { get; init; } = new();
    /// <summary>
    /// The program the curriculum screens select first; null when none is marked.
    /// </summary>
    public Guid? Default { get; init; }
}
