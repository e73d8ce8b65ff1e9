using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

#nullable enable
namespace Almanac;

/// <summary>
/// A refused record write, with the HTTP-like status the record editor branches on: Conflict for
/// an edit conflict, BadRequest for a value the host refuses, Forbidden for any other refusal.
/// </summary>
internal sealed class KindergartenServiceException(AlmanacApiException inner)
    : AlmanacApiException(inner.Code, inner.Message, inner.Uncertain)
{
    internal HttpStatusCode StatusCode { get; } =
        EditConflicts.IsConflict(inner) || EditConflicts.IsCode(inner.Code) || inner.Code.EndsWith("-conflict", StringComparison.Ordinal) ? HttpStatusCode.Conflict
        : inner is AlmanacValueException || inner.Code.StartsWith("invalid", StringComparison.Ordinal) ? HttpStatusCode.BadRequest
        : HttpStatusCode.Forbidden;
}

public sealed partial class KindergartenService
{
    /// <summary>Record writes of the kindergarten editor: "create" saves a new row, any other operation saves the given id at its revision.</summary>
    internal async Task<JObject> MutateAsync(string operation, string module, JObject request)
    {
        try
        {
            return operation == "create"
                ? await SendAsync("save", module, request["fields"])
                : await SendAsync("save", module, request["fields"], request.Value<long>("id"), request.Value<int>("version"),
                    decision: request.Value<string>("decision_number") ?? "", reason: request.Value<string>("decision_reason") ?? "",
                    signedOriginal: request.Value<string>("document_reference") ?? "");
        }
        catch (AlmanacApiException exception) { throw new KindergartenServiceException(exception); }
    }

    /// <summary>Finalizes or archives one record; the request carries action, id, revision, decision and reason.</summary>
    internal Task AuditAsync(string module, JObject request) =>
        SendAsync(request.Value<string>("action")!, module, id: long.Parse(request.Value<string>("id")!), revision: request.Value<int>("revision"),
            decision: request.Value<string>("decision") ?? "", reason: request.Value<string>("reason") ?? "");

    /// <summary>The revisions of one record, newest first as the host lists them.</summary>
    internal async Task<JArray> HistoryAsync(string module, long id) =>
        (JArray)(await SendAsync("history", module, id: id))["items"]!;

    /// <summary>Whether the signed-in administrator may archive or reopen rows of a module the profile manages.</summary>
    internal bool CanAdmin(JObject profile, string module) =>
        profile?.Value<bool>("canManage") == true && SchoolModuleAccess.IsAdministrator(_school.Role) && SensitiveDataAccess.CanOpenModule(_school.Role, module);

    /// <summary>
    /// Checks the {{key}} placeholders of a document text: every "{{" must close and name a key of
    /// lower-case letters, digits and underscores. Returns the message to show, or null.
    /// </summary>
    internal static string? ValidateDocument(string content)
    {
        foreach (Match placeholder in Regex.Matches(content ?? "", @"\{\{(.*?)(\}\}|$)", RegexOptions.Singleline))
            if (placeholder.Groups[2].Value.Length == 0 || !Regex.IsMatch(placeholder.Groups[1].Value, "^[a-z][a-z0-9_]*$"))
                return "Неисправно поле во документот: " + placeholder.Value;
        return null;
    }

    /// <summary>The saved record a save answer carries, so a new row takes its id.</summary>
    internal JObject Save(JObject response) => ((JArray)response["items"]!).OfType<JObject>().First();

    /// <summary>The service of the open institution; centre administration reads and business writes go through it.</summary>
    internal KindergartenService ActiveService => this;
    internal Task<JObject> AdministrationAsync(string action, JObject body) => PortalAsync(action, body);
    internal Task<JObject> BusinessAsync(string action, JObject body) => PortalAsync(action, body);
    internal Task<JObject> ParentAsync(string action, JObject body) => PortalAsync(action, body);
    internal Task<JObject> LifecycleAsync(string action, JObject body) => PortalAsync(action, body);
}
