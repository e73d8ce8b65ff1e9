using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

/// <summary>
/// The contact roles on a child's portal account: the row whose contactRole is "parent_1" is the
/// parent who signs admissions. An account has a reserved outcome only with exactly one such row.
/// </summary>
internal static class PortalContactRole
{
    internal const string ParentOneRole = "parent_1";

    internal static bool ParentOne(JObject row) => row.Value<string>("contactRole") == ParentOneRole;

    static int ParentOneCount(JObject? account) => (account?["rows"] as JArray ?? []).OfType<JObject>().Count(ParentOne);

    internal static bool HasReservedOutcome(JObject? account) => ParentOneCount(account) == 1;

    internal static string MissingReason(JObject? account) => account is null ? "детето нема портален профил."
        : ParentOneCount(account) == 0 ? "ниту еден контакт не е означен како родител 1."
        : "повеќе контакти се означени како родител 1.";

    /// <summary>
    /// Contacts whose name, e-mail, document number or phone holds the text; an empty text keeps
    /// every contact.
    /// </summary>
    internal static IEnumerable<JObject> Search(IEnumerable<JObject> contacts, string? text)
    {
        var query = text?.Trim() ?? "";
        return query.Length == 0 ? contacts : contacts.Where(contact =>
            new[] { NativeChildIdentity.Name(contact), contact.Value<string>("email"), contact.Value<string>("document"), contact.Value<string>("phone") }
                .Any(value => value?.Contains(query, StringComparison.CurrentCultureIgnoreCase) == true));
    }
}

/// <summary>
/// Titles of a user's role assignments, as the list of age-exception approvers shows them.
/// </summary>
internal static class PrivilegeService
{
    internal static string LocalizedTitle(JObject assignment, LanguageX language)
    {
        var code = assignment.Value<string>("role_code") ?? "";
        return KindergartenService.Translate(code switch { "director" => "Директор", _ => code.Replace('_', ' ') }, language);
    }
}
