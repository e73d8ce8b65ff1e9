/*
 * Immutable catalog subject record whose text form is just its title.
 */
namespace Almanac;

public sealed record CatalogSubject(
    string Code,
    string Title,
    string Level,
    string Type,
    string Grades)
{
    public override string ToString() => Title;
}
