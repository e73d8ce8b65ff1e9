/*
 * Localises support-ticket labels. Callers pass the Macedonian text and an English fallback, and
 * Get returns either Romanian from a fixed table, the Macedonian text itself, or a result from
 * KindergartenService.Translate. State turns status and priority codes into these labels.
 */
using System.Collections.Generic;
using TranslateX;

namespace Almanac;

internal static class SupportTicketText
{
    /// <summary>
    /// Keys must match the Macedonian argument exactly; a string without an entry goes on to the
    /// translation service even for Romanian.
    /// </summary>
    private static readonly Dictionary<string, string> Romanian = new()
    {
        ["Прашања, проблеми и одговори од поддршката."] = "Întrebări, probleme și răspunsuri de la asistență.",
        ["Назад кон прегледот"] = "Înapoi la prezentare",
        ["Освежи"] = "Actualizează",
        ["Нов тикет"] = "Tichet nou",
        ["Напиши дополнителна порака..."] = "Scrie un mesaj suplimentar...",
        ["Испрати"] = "Trimite",
        ["Нови пораки"] = "Mesaje noi",
        ["Откажи"] = "Anulează",
        ["Наслов"] = "Titlu",
        ["Опис"] = "Descriere",
        ["Категорија"] = "Categorie",
        ["Приоритет"] = "Prioritate",
        ["Проблем"] = "Problemă",
        ["Прашање"] = "Întrebare",
        ["Предлог"] = "Sugestie",
        ["Нормален"] = "Normal",
        ["Низок"] = "Scăzut",
        ["Висок"] = "Ridicat",
        ["Изберете тикет"] = "Selectează un tichet",
        ["Нема тикети. Креирајте нов тикет за да се обратите до поддршката."] = "Nu există tichete. Creează un tichet pentru a contacta asistența.",
        ["Тикетот не е достапен."] = "Tichetul nu este disponibil.",
        ["Внесете наслов и опис."] = "Introdu un titlu și o descriere.",
        ["Тикетот е испратен"] = "Tichetul a fost trimis",
        ["Отворен"] = "Deschis",
        ["Нов"] = "Nou",
        ["Во обработка"] = "În lucru",
        ["Се чека одговор"] = "În așteptarea răspunsului",
        ["Решен"] = "Rezolvat",
        ["Затворен"] = "Închis"
    };

    /// <summary>
    /// The Romanian table is checked before the Macedonian case, so the two never compete. Every
    /// other language goes through the service.
    /// </summary>
    public static string Get(LanguageX language, string mk, string en)
    {
        if (language == LanguageX.Romanski && Romanian.TryGetValue(mk, out var ro)) return ro;
        if (language == LanguageX.Makedonski) return mk;

        var translated = KindergartenService.Translate(mk, language);
        // A blank result, or one equal to the input, is treated as untranslated and yields the
        // English text. For example, a service echoing "Отворен" back gives "Open".
        return !string.IsNullOrWhiteSpace(translated) && translated != mk ? translated : en;
    }

    /// <summary>
    /// Codes are lowercased first, so "IN_PROGRESS" matches "in_progress". An unknown code is
    /// returned in its original casing, untranslated.
    /// </summary>
    public static string State(LanguageX language, string value) => value.ToLowerInvariant() switch
    {
        "open" => Get(language, "Отворен", "Open"),
        "new" => Get(language, "Нов", "New"),
        "in_progress" => Get(language, "Во обработка", "In progress"),
        "waiting" or "waiting_customer" => Get(language, "Се чека одговор", "Waiting for reply"),
        "resolved" => Get(language, "Решен", "Resolved"),
        "closed" => Get(language, "Затворен", "Closed"),
        "normal" => Get(language, "Нормален", "Normal"),
        "low" => Get(language, "Низок", "Low"),
        "high" => Get(language, "Висок", "High"),
        _ => value
    };
}
