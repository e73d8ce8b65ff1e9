using Newtonsoft.Json.Linq;

namespace Almanac;

/// <summary>
/// The capability of servers that hand out a child's documents one by one.
/// </summary>
internal static class CenterChildDocumentEnvelope
{
    internal const string Version = "centerChildDocumentVersion";
}

internal static class CenterChildOperationsEnvelope
{
    /// <summary>
    /// A document card built from its listed row: the row's fields, or the row itself when it
    /// has none.
    /// </summary>
    internal static JObject DocumentCard(JObject row) => (JObject)(row["fields"] as JObject ?? row).DeepClone();
}

internal static class CenterChildOperationsContract
{
    /// <summary>
    /// The one-based number of a zero-based page; a negative page is put back to the first.
    /// </summary>
    internal static string PageLabel(ref int page)
    {
        page = Math.Max(0, page);
        return (page + 1).ToString(System.Globalization.CultureInfo.InvariantCulture);
    }
}

/// <summary>
/// Reads one document of a child, on behalf of the signed-in user and role.
/// </summary>
internal sealed class CenterChildEvidenceService(SchoolModuleNavigation navigation, KindergartenService service)
{
    /// <summary>
    /// The document's card; an answer without one, or for another child, is refused.
    /// </summary>
    internal async Task<JObject> DocumentAsync(JObject row, long childId)
    {
        var response = await service.PortalAsync("child_document_get", new JObject { ["id"] = row["id"], ["childId"] = childId, ["expectedActorUserId"] = navigation.User.ID, ["expectedActorRole"] = (int)navigation.School.Role });
        return response.Value<long?>("childId") == childId && response["document"] is JObject document ? document : throw new AlmanacContractException();
    }
}
