using TranslateX;

namespace Almanac;

public sealed record LanguageOption(LanguageX Value, string Name)
{
    /// <summary>
    /// The display name is what list controls show for this option.
    /// </summary>
    public override string ToString() => Name;
}
