/*
 * Pairs a translation language value with the display name shown for it.
 */
using TranslateX;

namespace Almanac;

public sealed record LanguageOption(LanguageX Value, string Name)
{
    public override string ToString() => Name;
}
