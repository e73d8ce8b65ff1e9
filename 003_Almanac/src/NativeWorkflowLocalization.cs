/*
 * Translates a Macedonian source text into the chosen language using three JSON catalogs. Each
 * catalog is read from the Catalogs folder next to the application on first use.
 */
using System;
using System.IO;
using Newtonsoft.Json.Linq;
using TranslateX;
using LanguageX = TranslateX.LanguageX;

namespace Almanac;

internal static class NativeWorkflowLocalization
{
    static readonly Lazy<JObject> Texts = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "native-localization.json"))));
    static readonly Lazy<JObject> CenterTexts = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "center-desktop-text.json"))));
    static readonly Lazy<JObject> DesktopTexts = new(() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "desktop-localization.json"))));
    internal static string Find(string text, LanguageX language)
    {
        var code = language switch { LanguageX.Angliski => "en", LanguageX.Albanski => "sq", LanguageX.Romanski => "ro", LanguageX.Turski => "tr", LanguageX.Germanski => "de", LanguageX.Italijanski => "it", LanguageX.Francuski => "fr", LanguageX.Ruski => "ru", LanguageX.Spanski => "es", LanguageX.Srpski => "sr", LanguageX.Grcki => "el", LanguageX.Kineski => "zh", LanguageX.Arapski => "ar", _ => "mk" };
        // Macedonian and unmapped languages return the text unchanged. Otherwise the desktop
        // catalog is tried with a case-insensitive key, then the other two catalogs with exact
        // keys. If none has the text, the result is null.
        return code == "mk" ? text : DesktopTexts.Value.GetValue(text, StringComparison.OrdinalIgnoreCase)?.Value<string>(code) ?? Texts.Value[text]?.Value<string>(code) ?? CenterTexts.Value[text]?.Value<string>(code);
    }
}
