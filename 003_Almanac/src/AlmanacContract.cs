using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

/// <summary>
/// Checks what a host's answer advertises against what this client understands: the integer
/// version flags of a profile or result, and the command envelope itself.
/// </summary>
internal static class AlmanacContract
{
    internal const string Incompatible = "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";
    internal const string Unavailable = "Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.";
    /// <summary>The lifecycle state of a record that is still open (not ended, withdrawn or closed).</summary>
    internal const string LifecycleOpen = "open";

    /// <summary>
    /// A flag is supported only when it is the JSON integer 1, the one version this client
    /// speaks. A missing flag, a string "1", null or any other version is not supported.
    /// </summary>
    internal static bool Supports(JObject source, string flag) =>
        source?[flag] is JValue { Type: JTokenType.Integer } value && value.Value<long>() == 1;

    internal static void RequireVersion(JObject profile, string flag)
    {
        if (!Supports(profile, flag)) throw new AlmanacContractException(Unavailable, false);
    }

    /// <summary>Host error codes that mean the host does not know the operation, action or version asked for.</summary>
    internal static bool Unsupported(string code) =>
        code is "unknown-operation" or "unknown-action" or "unknown-capability" ||
        code.StartsWith("unsupported", StringComparison.Ordinal) ||
        code.EndsWith("-unsupported", StringComparison.Ordinal);

    /// <summary>
    /// Reads one answer envelope. A listener answer carries schemaVersion 1 and echoes the
    /// messageId and operation it answers; the Rooty host answers with contractVersion 1 and echoes
    /// requestId and capability. Status is "completed" or "failed"; a failed answer carries an
    /// error object with a string code. Anything else, including duplicate keys or trailing
    /// content, is a contract failure.
    /// </summary>
    internal static JObject ParseEnvelope(string text, Guid id, string operation, bool uncertain, bool listener)
    {
        JObject envelope;
        try
        {
            using var reader = new JsonTextReader(new StringReader(text ?? "")) { DateParseHandling = DateParseHandling.None, MaxDepth = 128 };
            envelope = JObject.Load(reader, new JsonLoadSettings { DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error });
            if (reader.Read()) throw new JsonReaderException();
        }
        catch (JsonException) { throw new AlmanacContractException(Incompatible, uncertain); }
        var version = listener ? "schemaVersion" : "contractVersion";
        var echo = listener ? "messageId" : "requestId";
        var name = listener ? "operation" : "capability";
        var status = envelope.Value<string>("status");
        if (!Supports(envelope, version) ||
            envelope[echo]?.Type != JTokenType.String || !Guid.TryParse(envelope.Value<string>(echo), out var echoed) || echoed != id ||
            envelope[name]?.Type != JTokenType.String || envelope.Value<string>(name) != operation ||
            envelope["status"]?.Type != JTokenType.String ||
            status is not ("completed" or "failed") ||
            status == "failed" && (envelope["error"] is not JObject error || error["code"]?.Type != JTokenType.String))
            throw new AlmanacContractException(Incompatible, uncertain);
        return envelope;
    }

    /// <summary>The data object of a completed answer; a missing or non-object data is a contract failure.</summary>
    internal static JObject Result(JObject envelope, bool uncertain) =>
        envelope.Value<string>("status") == "completed" && envelope["data"] is JObject data
            ? data
            : throw new AlmanacContractException(Incompatible, uncertain);
}

/// <summary>
/// The host's answer does not fit this client's contract. Uncertain marks a write whose outcome
/// the unreadable answer leaves unknown.
/// </summary>
internal sealed class AlmanacContractException : AlmanacApiException
{
    public AlmanacContractException(string message = AlmanacContract.Incompatible, bool uncertain = false)
        : base("client-contract-incompatible", message, uncertain) { }
}
