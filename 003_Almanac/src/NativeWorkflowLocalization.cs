using System;
using System.IO;
using Newtonsoft.Json.Linq;
using TranslateX;
using LanguageX = TranslateX.LanguageX;

namespace Almanac;

internal static class NativeWorkflowLocalization
{
    /// <summary>
    /// Catalogs load on first use; a missing or malformed file throws from that first lookup
    /// onward.
    /// </summary>
    static readonly Lazy<JObject> Texts = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "native-localization.json"))));
    static readonly Lazy<JObject> CenterTexts = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "center-desktop-text.json"))));
    static readonly Lazy<JObject> DesktopTexts = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "desktop-localization.json"))));
    internal static string Find(string text, LanguageX language)
    {
        var code = language switch { LanguageX.en => "en", LanguageX.sq => "sq", LanguageX.ro => "ro", LanguageX.tr => "tr", LanguageX.de => "de", LanguageX.it => "it", LanguageX.fr => "fr", LanguageX.ru => "ru", LanguageX.es => "es", LanguageX.sr => "sr", LanguageX.el => "el", LanguageX.zh => "zh", LanguageX.ar => "ar", _ => "mk" };
        // Macedonian returns the key unchanged. Lookup order is desktop catalog, case-insensitive,
        // then native and centre catalogs, case-sensitive; null when none has the text.
        return code == "mk" ? text : DesktopTexts.Value.GetValue(text, StringComparison.OrdinalIgnoreCase)?.Value<string>(code) ?? Texts.Value[text]?.Value<string>(code) ?? CenterTexts.Value[text]?.Value<string>(code);
    }
}
