/*
 * Validates the identifiers that arrive in API JSON: institution GUIDs, the institution type,
 * numeric entity IDs and named periods. IdentityScope.For parses the GUID and maps the wire type
 * string to a kind. EntityId.Read binds a number read by IdentifierNumber to that scope and to a
 * module name. PeriodReference turns rows into name and ID pairs, using the scope's resource name
 * as the module, and resolves a period by its name. Malformed, zero or conflicting required values
 * raise AlmanacIdentityException.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;

namespace Almanac;
internal sealed record InstitutionId
{
    private readonly Guid _value;
    /// <summary>
    /// Keeps the caller's exact text for sending back, while comparisons use the parsed Guid.
    /// </summary>
    private readonly string _wireValue;
    private InstitutionId(Guid value, string wireValue)
    { _value = value; _wireValue = wireValue; }
    internal Guid Value => _value;
    internal string WireValue => _wireValue;
    internal static InstitutionId Read(string value)
    {
        if (string.IsNullOrWhiteSpace(value) || !Guid.TryParse(value, out var parsed) || parsed == Guid.Empty)
        { throw new AlmanacIdentityException(); }
        return new(parsed, value);
    }
    internal bool SameInstitution(InstitutionId other) => Value == other.Value;
    /// <summary>
    /// Both strings must parse and be equal; because the left side may not be the empty Guid, an
    /// empty right side can never match.
    /// </summary>
    internal static bool Same(string left, string right)
        => Guid.TryParse(left, out var l) && l != Guid.Empty
        && Guid.TryParse(right, out var r) && l == r;
    /// <summary>
    /// Equality and hashing use only the parsed Guid, so ids that differ only in text form, such as
    /// upper and lower case, compare equal.
    /// </summary>
    public bool Equals(InstitutionId? other) => other is not null && Value == other.Value;
    public override int GetHashCode() => Value.GetHashCode();
}

/// <summary>The kind of institution a scope belongs to, from the wire's institutionType.</summary>
internal enum InstitutionKind { Unspecified, School, Kindergarten, EducationCenter }

internal sealed record IdentityScope(InstitutionId Institution,
    InstitutionKind Kind)
{
    internal static IdentityScope For(string guid, string type)
    {
        var institution = InstitutionId.Read(guid);
        // Matching is exact and case-sensitive, so "School" or a null type maps to Unspecified.
        var kind = type switch
        {
            "school" => InstitutionKind.School,
            "kindergarten" => InstitutionKind.Kindergarten,
            "education_center" => InstitutionKind.EducationCenter,
            _ => InstitutionKind.Unspecified
        };
        return new(institution, kind);
    }
    /// <summary>
    /// The kind must match as well, so one institution under two types counts as two scopes.
    /// </summary>
    internal bool SameScope(IdentityScope other)
        => Kind == other.Kind && Institution.SameInstitution(other.Institution);
}

internal sealed record EntityId
{
    private readonly IdentityScope _scope;
    private readonly string _module;
    private readonly long _value;
    private EntityId(IdentityScope scope, string module, long value)
    {
        _scope = scope;
        _module = module;
        _value = value;
    }
    internal IdentityScope Scope => _scope;
    internal string Module => _module;
    internal long Value => _value;
    internal string WireValue => _value.ToString(CultureInfo.InvariantCulture);
    internal static EntityId Read(IdentityScope scope, string module, JToken value)
    {
        if (string.IsNullOrWhiteSpace(module)) { throw new AlmanacIdentityException(); }
        // Passing false makes a missing, null, blank or zero ID throw, so Value is never null
        // here.
        return new(scope, module, IdentifierNumber.Read(value, false)!.Value);
    }
    internal void RequireScope(IdentityScope scope, string module)
    {
        // Throws when an entity read for one scope or module is used with another.
        if (!Scope.SameScope(scope) || Module != module)
        { throw new AlmanacIdentityException(); }
    }
}

internal static class IdentifierNumber
{
    /// Response JSON may carry the ID as an integer or as decimal text;
    /// any other token type is rejected.
    internal static long? Read(JToken? token, bool optional = true,
        long maximum = long.MaxValue)
    {
        // A missing token, a JSON null or a blank string all count as absent.
        if (token is null || token.Type == JTokenType.Null
            || (token.Type == JTokenType.String
                && string.IsNullOrWhiteSpace(token.Value<string>())))
        {
            return optional ? null : throw new AlmanacIdentityException();
        }
#pragma warning disable RCS1049
        if (token.Type is not (JTokenType.Integer or JTokenType.String))
        { throw new AlmanacIdentityException(); }
#pragma warning restore RCS1049
        // NumberStyles.None accepts digits only, so "-5", "1,000" and "12.0" fail. Trim lets
        // padded strings through. With maximum 100, "42" gives 42 and "101" throws.
        if (!long.TryParse(token.ToString().Trim(), NumberStyles.None,
                CultureInfo.InvariantCulture, out var value)
            || value < 0 || value > maximum
            || (value == 0 && !optional))
        { throw new AlmanacIdentityException(); }
        // In optional mode, zero is returned as null, the same as absent.
        return value == 0 ? null : value;
    }
    internal static bool Same(JToken? left, JToken? right)
    {
        // Both reads are optional, so null, blank and "0" compare equal, and 7 equals "7".
        // Malformed input throws.
        var l = Read(left);
        return Read(right) == l;
    }
}

/// A period is selected by name; same-name rows with different IDs are refused.
internal sealed record PeriodReference(EntityId Entity, string WireName)
{
    /// <summary>
    /// Doubles as the module name: Kindergarten and Unspecified both map to educational_years.
    /// </summary>
    internal static string Resource(IdentityScope scope) => scope.Kind switch
    {
        InstitutionKind.School => "academic_years",
        InstitutionKind.EducationCenter => "periods",
        _ => "educational_years"
    };
    internal static PeriodReference Read(IdentityScope scope, JObject row)
    {
        AlmanacIdentityContract.ValidateInstitutionHint(row,
            scope.Institution.WireValue);
        // A top-level name wins whenever it is present. A top-level value that is not a string
        // throws even if fields.name is valid.
        var nameToken = row["name"] ?? row["fields"]?["name"];
        if (nameToken?.Type != JTokenType.String
            || string.IsNullOrWhiteSpace(nameToken.Value<string>()))
        { throw new AlmanacIdentityException(); }
        return new(EntityId.Read(scope, Resource(scope), row["id"]!),
            nameToken.Value<string>()!);
    }
    internal static PeriodReference Resolve(IdentityScope scope, string name,
        IEnumerable<JObject> rows)
    {
        var matches = List(scope, rows)
            .Where(p => p.WireName == name).ToArray();
        // Needs at least one exact ordinal match. Repeated rows with the same name and ID are
        // accepted, and the first is returned.
        if (matches.Length == 0
            || matches.Select(p => p.Entity.Value).Distinct().Count() != 1)
        { throw new AlmanacIdentityException(); }
        return matches[0];
    }

    /// Names and IDs must map one to one within a list; any collision is refused.
    internal static IReadOnlyList<PeriodReference> List(IdentityScope scope,
        IEnumerable<JObject> rows)
    {
        var list = rows.Select(row => Read(scope, row)).ToArray();
        // Rows {1,"A"} and {2,"A"} are refused, and so are {1,"A"} and {1,"B"}. Two identical
        // {1,"A"} rows pass.
        if (list.GroupBy(p => p.WireName, StringComparer.Ordinal)
                .Any(g => g.Select(p => p.Entity.Value).Distinct().Count() > 1)
            || list.GroupBy(p => p.Entity.Value)
                .Any(g => g.Select(p => p.WireName).Distinct(StringComparer.Ordinal)
                    .Count() > 1))
        { throw new AlmanacIdentityException(); }
        return list;
    }
}

internal sealed record LegacyEntityReference(IdentityScope Scope,
    string Module, string DisplayText);

internal sealed class AlmanacIdentityException : AlmanacApiException
{
    internal const string MessageText = "Невалиден или неусогласен идентификатор на установа, запис или период. Освежете ги изборите и изберете го соодветниот запис.";
    /// <summary>
    /// The error code is fixed; only the uncertain flag varies and is passed to the base exception.
    /// </summary>
    public AlmanacIdentityException(bool uncertain = false) : base(
        "client-identity-invalid", MessageText, uncertain) { }
}
