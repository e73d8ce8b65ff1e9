/*
 * Normalizes two kinds of public portal response fields using limits from a bundled JSON schema.
 * The schema is read lazily on first use from Catalogs/public-portal.json and is rejected unless
 * its version is 1 and it has a roles object. Choices either passes nulls through or requires a
 * string holding one JSON array of scalars, and returns that array re-serialized compactly.
 * Feedback never throws on bad input and returns null instead.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal static class PublicResponsePrivacy
{
    private const string CompatibleErrorMessage = "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.";

    /// <summary>
    /// With Lazy's default thread-safety mode, a factory exception is cached, so every later access
    /// rethrows it.
    /// </summary>
    internal static readonly Lazy<JObject> Schema = new(() =>
    {
        var schema = JObject.Parse(File.ReadAllText(Path.Combine(
            AppContext.BaseDirectory, "Catalogs", "public-portal.json")));
        if (schema.Value<int>("version") != 1 || schema["roles"] is not JObject)
            throw new AlmanacContractException(CompatibleErrorMessage, false);
        return schema;
    });

    internal static JToken? Choices(JToken? token, bool uncertain)
    {
        // A missing token stays null, and a JSON null comes back as a copy.
        if (token is null || token.Type == JTokenType.Null) return token?.DeepClone();
        try
        {
            if (token.Type != JTokenType.String
                || token.Value<string>()!.Length > Schema.Value.Value<int>("textMaxLength"))
                throw new FormatException();
            var text = token.Value<string>()!;
            // Blank or whitespace text becomes JSON null rather than an error.
            if (string.IsNullOrWhiteSpace(text)) return JValue.CreateNull();
            // DateParseHandling.None keeps date-like strings as plain strings, so they serialize
            // back unchanged.
            using var reader = new JsonTextReader(new StringReader(text)) { DateParseHandling = DateParseHandling.None };
            var parsed = JToken.Load(reader);
            // A true result from Read means content follows the first value, which is rejected.
            // Items must be finite numbers, booleans, or strings of at most 4000 characters.
            if (reader.Read() || parsed is not JArray items || items.Count > Schema.Value.Value<int>("choicesMaxItems")
                || items.Any(static item => item.Type is not (JTokenType.String or JTokenType.Integer or JTokenType.Float or JTokenType.Boolean)
                    || item.Type == JTokenType.String && item.Value<string>()!.Length > 4000
                    || item.Type == JTokenType.Float && (double.IsNaN(item.Value<double>()) || double.IsInfinity(item.Value<double>()))))
                throw new FormatException();
            // Output is the compact array text, so the input text "[1, \"a\"]" becomes
            // "[1,\"a\"]".
            return new JValue(items.ToString(Newtonsoft.Json.Formatting.None));
        }
        catch (Exception ex) when (ex is JsonException or FormatException)
        {
            // Only parse and format errors are converted, and they carry the caller's uncertain
            // flag.
            throw new AlmanacContractException(CompatibleErrorMessage, uncertain);
        }
    }

    internal static JObject? Feedback(JToken? token, string? company)
    {
        // A non-object, a missing, non-GUID or empty companyGuid, or a negative or non-integer
        // unreadReplies gives null.
        if (token is not JObject row || row["companyGuid"]?.Type != JTokenType.String
            || !Guid.TryParse(row.Value<string>("companyGuid"), out var guid) || guid == Guid.Empty
            || row["unreadReplies"]?.Type != JTokenType.Integer
            || !long.TryParse(row["unreadReplies"]!.ToString(), out var unread) || unread < 0)
            return null;
        // A given company must parse to the same GUID by value. The output always uses the
        // hyphenated "D" format.
        if (!string.IsNullOrEmpty(company) && (!Guid.TryParse(company, out var expected) || expected != guid)) return null;
        return new JObject { ["companyGuid"] = guid.ToString("D"), ["unreadReplies"] = unread };
    }
}
