/*
 * Maps an exception to user-facing text in a requested language. Message checks the error in a
 * fixed order. First, AlmanacApiException codes with the bulk-attendance, visit or finance prefix
 * go to their own tables, each with a per-group fallback. Next, exact payer and price codes go to
 * a fourth table, then edit conflicts get one shared text. Romanian codes are looked up only for
 * LanguageX.Romanski, and anything left uses the exception's own Message. The four center tables
 * hold Macedonian source text passed through KindergartenService.Translate, while the Romanian
 * text is returned unchanged.
 */
using System;
using System.Collections.Generic;
using TranslateX;

namespace Almanac;

/// <summary>
/// Static class with no instance state; its tables are built once by static initializers, and
/// Message only reads them with TryGetValue.
/// </summary>
internal static class PortalErrorLocalization
{
    /// <summary>
    /// Keyed by full AlmanacApiException codes beginning with "center-bulk-". Lookups use the
    /// default ordinal, case-sensitive string comparer, so "Center-Bulk-Size" would miss both this
    /// key and the prefix test in Message. Several codes share a text: access and target map to one
    /// sentence. Fields, rows, status and confirm map to another, which Message also uses as the
    /// fallback for unknown bulk codes.
    /// </summary>
    private static readonly Dictionary<string, string> BulkAttendance = new()
    {
        ["center-bulk-scope"] = "Групата или присуството се променети. Освежете и прегледајте повторно.",
        ["center-bulk-access"] = "Немате тековно право за групно присуство на овој час.",
        ["center-bulk-target"] = "Немате тековно право за групно присуство на овој час.",
        ["center-bulk-read-only"] = "Часот или присуството се заверени или достапни само за преглед.",
        ["center-bulk-fields"] = "Проверете го целиот список и поединечните статуси пред потврда.",
        ["center-bulk-rows"] = "Проверете го целиот список и поединечните статуси пред потврда.",
        ["center-bulk-status"] = "Проверете го целиот список и поединечните статуси пред потврда.",
        ["center-bulk-confirm"] = "Проверете го целиот список и поединечните статуси пред потврда.",
        ["center-bulk-size"] = "Групниот внес е ограничен на 200 резервирани деца. Нема делумно вчитување.",
        ["center-bulk-storage"] = "Групното присуство моментално не е достапно. Нема потврдено зачувување.",
        ["center-bulk-conflict"] = "Присуството бара управно усогласување. Групниот внес не е зачуван.",
        ["center-bulk-period"] = "Проверете ги периодот и врските на резервираните деца."
    };

    /// <summary>
    /// Codes beginning with "center-visit-"; role and staff share one text. A code with this prefix
    /// but no entry, such as "center-visit-other", gets the same sentence as "center-visit-fields"
    /// through Message's fallback.
    /// </summary>
    private static readonly Dictionary<string, string> Visits = new()
    {
        ["center-visit-source"] = "Проверете ги денешната резервација, договорот, периодот и активните ресурси.",
        ["center-visit-scope"] = "Посетата или овластувањето се променети. Освежете и повторно прегледајте.",
        ["center-visit-rights"] = "Нема тековно овластен и усогласен преземач за ова дете.",
        ["center-visit-role"] = "Немате тековен пристап до оваа посета.",
        ["center-visit-staff"] = "Немате тековен пристап до оваа посета.",
        ["center-visit-open"] = "Детето има отворена посета. Прво разрешете го нејзиното заминување.",
        ["center-visit-state"] = "Постапката не е дозволена во тековната состојба на посетата.",
        ["center-visit-fields"] = "Проверете ги полињата и основата на постапката за посета.",
        ["center-visit-identity"] = "Потврдете ја личната проверка на идентитетот на избраниот преземач.",
        ["center-visit-time"] = "Деловниот ден или времето се промени. Освежете и повторно проверете го овластувањето.",
        ["center-visit-date"] = "Изберете отворени посети или минат/тековен ден.",
        ["center-visit-size"] = "Намалете го опфатот на посетите или продолжете со следната страница.",
        ["center-visit-storage"] = "Посетите не се достапни. Проверете го трансакциското складирање.",
        ["center-visit-target"] = "Посетата не е достапна во избраниот центар."
    };

    /// <summary>
    /// Codes beginning with "center-finance-", including the "center-finance-location-" and
    /// "center-finance-staff-access" entries, which match the same prefix and are told apart here
    /// only by exact key. The closure and closed pairs for contract and package share one text.
    /// Unlike the bulk and visit groups, the finance fallback text in Message is not one of these
    /// values.
    /// </summary>
    private static readonly Dictionary<string, string> Finance = new()
    {
        ["center-finance-location-scope"] = "Финансиската локација или изворот се променети. Освежете и повторно прегледајте.",
        ["center-finance-location-claimed"] = "Изворот веќе има одобрена финансиска локација. Прво повлечете ја старата распределба.",
        ["center-finance-location-fields"] = "Проверете ги полињата и основата за финансиската локација.",
        ["center-finance-location-storage"] = "Финансиските локации не се достапни. Проверете го трансакциското складирање.",
        ["center-finance-location-target"] = "Распределбата не е достапна во избраната установа.",
        ["center-finance-report"] = "Проверете ги изворите и тековните салда на извештајот. Освежете.",
        ["center-finance-billing"] = "Проверете ги правилото за наплата и потрошувачката на пакетот.",
        ["center-finance-concession"] = "Проверете ја одобрената поволност, основата и важноста.",
        ["center-finance-access"] = "Потребен е тековен управен финансиски пристап.",
        ["center-finance-approval"] = "Финансиската постапка бара соодветно одобрување.",
        ["center-finance-scope"] = "Изворите, ревизијата или салдото се променети. Освежете пред нов преглед.",
        ["center-finance-source"] = "Изворите се променети. Прегледајте и зачувајте нов нацрт пред издавање.",
        ["center-finance-contract-limit"] = "Задолжувањата го надминуваат договорениот износ за периодот.",
        ["center-finance-balance"] = "Проверете ги плаќачот, расположливиот износ и преостанатото задолжување.",
        ["center-finance-duplicate"] = "Референцата или деловниот код веќе постои. Проверете го првичниот исход.",
        ["center-finance-installments"] = "Збирот на ратите, подредувањето и последниот рок мора да бидат точни.",
        ["center-finance-tax"] = "Потребна е прегледана и одобрена поставеност на издавач и даночна основа.",
        ["center-finance-invoice"] = "Проверете ги издадените задолжувања и нивното постојно фактурирање.",
        ["center-finance-amount"] = "Внесете точен денарски износ со две децимали.",
        ["center-finance-date"] = "Проверете ги датумите, интервалот на услугата и роковите.",
        ["center-finance-confirm"] = "Потребен е изречен преглед на финансиските последици.",
        ["center-finance-storage"] = "Финансискиот регистар моментално не е достапен.",
        ["center-finance-size"] = "Изберете помал финансиски опфат.",
        ["center-finance-number"] = "Финансиската нумерација бара проверка.",
        ["center-finance-contract"] = "Проверете ги потпишаниот договор и важечките анекси.",
        ["center-finance-payer"] = "Проверете ја одобрената основа за плаќач и детето.",
        ["center-finance-enrollment"] = "Проверете ги запишувањето, детето и интервалот на услугата.",
        ["center-finance-price"] = "Проверете ги одобрениот ценовник, програмата и периодот.",
        ["center-finance-allocation"] = "Распределбата е променета или веќе е сторнирана.",
        ["center-finance-state"] = "Финансиската состојба не ја дозволува избраната постапка.",
        ["center-finance-staff"] = "Проверете ги договорниот модел, заверениот термин и исплатната основа.",
        ["center-finance-staff-access"] = "Наставничките финансиски записи бараат директорски пристап.",
        ["center-finance-contract-closure"] = "Проверете ги завршувањето на договорот, задолжувањата и пакетите.",
        ["center-finance-contract-closed"] = "Проверете ги завршувањето на договорот, задолжувањата и пакетите.",
        ["center-finance-package-closure"] = "Проверете ги пакетот, потрошувачката и основата за затворање.",
        ["center-finance-package-closed"] = "Проверете ги пакетот, потрошувачката и основата за затворање.",
        ["center-finance-refund-recovery"] = "Проверете го реалниот прием, првичниот поврат и преостанатиот износ.",
        ["center-finance-refund-correction"] = "Проверете ја исправката, изречната потврда, повратот и расположливото салдо.",
        ["center-finance-credit"] = "Проверете ја фактурата, распределбите и активниот кредитен документ.",
        ["center-finance-bank"] = "Проверете го изводот, износот, сметката и активните банкарски поврзувања.",
        ["center-finance-target"] = "Финансискиот запис не е достапен во оваа установа."
    };

    /// <summary>
    /// Holds both "center-payer-" and "center-price-" codes. Message matches these only by exact
    /// key, with no prefix fallback, so an unlisted payer or price code continues on to the
    /// edit-conflict, Romanian and raw-message steps. No key here starts with the bulk, visit or
    /// finance prefixes, so the earlier branches never claim these codes.
    /// </summary>
    private static readonly Dictionary<string, string> Pricing = new()
    {
        ["center-payer-access"] = "Потребен е тековен управен финансиски пристап.",
        ["center-payer-target"] = "Плаќачот не е достапен во оваа установа.",
        ["center-payer-state"] = "Состојбата на основата е променета. Освежете пред продолжување.",
        ["center-payer-storage"] = "Финансискиот регистар моментално не е достапен.",
        ["center-payer-size"] = "Изберете помал опфат за регистарот на плаќачи.",
        ["center-payer-command"] = "Изберете дозволена постапка за основата на плаќачот.",
        ["center-payer-overlap"] = "Важноста се преклопува со одобрена основа со ист код и дете.",
        ["center-payer-parent"] = "Претходната основа е променета или заменета. Создадете нов нацрт.",
        ["center-payer-scope"] = "Плаќачот, детето или основата се променети. Освежете пред зачувување.",
        ["center-payer-child"] = "Детето е променето или архивирано. Освежете ја основата.",
        ["center-payer-fields"] = "Проверете ги податоците за плаќачот, контактите и отпечатокот на основата.",
        ["center-payer-backdated"] = "Новата одобрена основа мора да важи од денес или од иден датум.",
        ["center-payer-immutable"] = "Одобрена основа се менува само преку нова верзија.",
        ["center-payer-approval"] = "Основата ја одобрува или повлекува сопственик или директор.",
        ["center-payer-date"] = "Проверете го редоследот и важноста на датумите.",
        ["center-price-overlap"] = "Важноста се преклопува со одобрена цена со ист код и програма.",
        ["center-price-parent"] = "Претходната цена е променета или заменета. Освежете и создадете нов нацрт.",
        ["center-price-scope"] = "Цената, програмата или периодот се променети. Освежете пред ново зачувување.",
        ["center-price-backdated"] = "Новата одобрена цена мора да важи од денес или од иден датум.",
        ["center-price-immutable"] = "Одобрена цена се менува преку нова верзија со зачувана историја.",
        ["center-price-approval"] = "Одобрена цена одобрува или повлекува сопственик или директор.",
        ["center-price-date"] = "Проверете го редоследот на датумите и важноста во програмскиот период.",
        ["center-price-amount"] = "Внесете точен денарски износ со две децимали; бесплатната цена е 0.00."
    };

    /// <summary>
    /// Romanian texts keyed by codes that carry no "center-" prefix, so none of them is claimed by
    /// the earlier center branches. Message uses them only when the language is LanguageX.Romanski,
    /// and it returns them without calling Translate. An entry such as "revision-conflict" is
    /// reached only if EditConflicts.IsConflict rejects that error.
    /// </summary>
    private static readonly Dictionary<string, string> Romanian = new()
    {
        ["kindergarten-identity-required"] = "Directorul trebuie să asocieze profilul cu o înregistrare de personal sau tutore.",
        ["kindergarten-identity-inactive"] = "Înregistrarea asociată nu este activă.",
        ["kindergarten-identity-role"] = "Identitatea asociată nu corespunde rolului.",
        ["kindergarten-identity-ambiguous"] = "Profilul are mai multe asocieri cu personalul. Directorul trebuie să le corecteze.",
        ["kindergarten-portal-role"] = "Rolul nu are acces la acest portal.",
        ["kindergarten-employment-inactive"] = "Raportul de muncă pentru acest post nu este activ.",
        ["kindergarten-parent-read-only"] = "Părintele nu poate modifica evidența zilnică.",
        ["portal-enrollment-conflict"] = "Copilul are mai multe repartizări active. Directorul trebuie să le corecteze.",
        ["invalid-portal-identity"] = "Alege o înregistrare activă de educator, îngrijitor sau tutore.",
        ["target-user-not-authorized"] = "Utilizatorul nu are rolul corespunzător aprobat în instituție.",
        ["identity-already-linked"] = "Profilul sau înregistrarea este deja asociată. Revocă mai întâi asocierea anterioară.",
        ["daily-child-scope"] = "Copilul nu este repartizat activ într-o grupă permisă pentru această dată.",
        ["daily-future-date"] = "Nu poți introduce evidență zilnică pentru o dată viitoare.",
        ["daily-request-required"] = "Lipsește identificatorul cererii.",
        ["request-reused"] = "Identificatorul cererii a fost deja folosit pentru alte date.",
        ["daily-group-changed"] = "Grupa a fost schimbată. Directorul trebuie să corecteze înregistrarea.",
        ["invalid-daily-field"] = "Valoarea zilnică este nevalidă sau prea lungă.",
        ["invalid-daily-time"] = "Alege o oră validă în format HH:mm.",
        ["invalid-daily-time-order"] = "Verifică ordinea orelor și încadrarea somnului în timpul șederii.",
        ["invalid-daily-meal"] = "Alege o cantitate permisă pentru masă.",
        ["daily-absence-care"] = "Pentru un copil absent nu introduce ședere, mese sau somn.",
        ["daily-attendance-conflict"] = "Prezența asociată a fost modificată sau arhivată.",
        ["daily-attendance-duplicate"] = "Există mai multe înregistrări de prezență pentru această zi.",
        ["daily-attendance-final"] = "Prezența validată poate fi corectată de director prin decizie.",
        ["portal-scope-too-large"] = "Există prea multe înregistrări pentru acest portal.",
        ["portal-day-too-large"] = "Există prea multe înregistrări zilnice.",
        ["portal-users-too-large"] = "Există prea mulți utilizatori pentru selecție.",
        ["revision-conflict"] = "Înregistrarea a fost modificată. Actualizează înainte de salvare.",
        ["year-closed"] = "Un an închis permite doar corectarea documentată a unei înregistrări existente certificate.",
        ["year-not-open"] = "Deschide anul educațional înainte de evidența zilnică.",
        ["institution-access"] = "Nu ai acces la instituție.",
        ["administrator-required"] = "Doar administrația poate modifica tipul instituției.",
        ["invalid-choice"] = "Selectează o valoare permisă.",
        ["missing-fields"] = "Lipsesc date.",
        ["invalid-date"] = "Introdu o dată în formatul YYYY-MM-DD.",
        ["unknown-field"] = "Câmp necunoscut."
    };

    /// <summary>
    /// Returns the text of the first matching rule. Every branch except the Romanian one passes its
    /// text through KindergartenService.Translate with the same language. Order matters here. A
    /// prefixed center code is resolved by its group even if EditConflicts.IsConflict would also
    /// accept the error. A Romanian entry is used only after the pricing and edit-conflict checks
    /// fail.
    /// </summary>
    public static string Message(Exception error, LanguageX language)
    {
        // Ordinal StartsWith makes the prefix test exact and culture-independent. Any code with
        // this prefix is handled here whether or not it is listed. For example,
        // "center-bulk-unknown" misses TryGetValue and gets the fallback, which equals the
        // "center-bulk-fields" entry.
        if (error is AlmanacApiException bulk && bulk.Code.StartsWith("center-bulk-", StringComparison.Ordinal))
        {
            // Translate receives the table or fallback text, not the exception's Message, so the
            // raw exception text is never shown for a bulk code.
            return KindergartenService.Translate(BulkAttendance.TryGetValue(bulk.Code, out var localized)
                ? localized
                : "Проверете го целиот список и поединечните статуси пред потврда.", language);
        }

        // Same pattern as the bulk branch: the prefix chooses the group, the table picks the text,
        // and an unlisted visit code falls back to the general visit-fields sentence.
        if (error is AlmanacApiException visit && visit.Code.StartsWith("center-visit-", StringComparison.Ordinal))
        {
            return KindergartenService.Translate(Visits.TryGetValue(visit.Code, out var localized)
                ? localized
                : "Проверете ги полињата и основата на постапката за посета.", language);
        }

        // Tested after bulk and visit. The three prefixes do not overlap, so the order among these
        // groups does not change which table is used.
        if (error is AlmanacApiException finance && finance.Code.StartsWith("center-finance-", StringComparison.Ordinal))
        {
            // The fallback for unlisted finance codes is a general finance sentence not stored in
            // the Finance table. A new finance code therefore needs its own table entry to get a
            // specific message.
            return KindergartenService.Translate(Finance.TryGetValue(finance.Code, out var localized)
                ? localized
                : "Проверете ги финансиските полиња и освежете го прегледот.", language);
        }

        // Exact-key lookup only. For example, "center-price-amount" returns its entry translated,
        // while "center-price-new" is not found and moves on to the checks below.
        if (error is AlmanacApiException pricing && Pricing.TryGetValue(pricing.Code, out var canonicalPricing))
            return KindergartenService.Translate(canonicalPricing, language);
        // Runs after all AlmanacApiException tables, so only errors not already resolved by a
        // center or pricing code reach this shared conflict text. It is translated like the center
        // texts.
        if (EditConflicts.IsConflict(error))
            return KindergartenService.Translate(
                "Записот или поврзаните податоци се променети. Не е зачувана вашата промена. Освежете, повторно изберете го записот и прегледајте ги вредностите пред ново зачувување.",
                language);
        // All three conditions must hold: the Romanski language, an AlmanacApiException, and a
        // listed code. For example, "year-closed" with Romanski returns the stored Romanian
        // sentence directly. The same code with any other language falls through to the raw
        // message.
        if (language == LanguageX.Romanski &&
            error is AlmanacApiException romanian &&
            Romanian.TryGetValue(romanian.Code, out var message))
            return message;
        // Last resort for non-API exceptions, unlisted codes, and non-Romanian requests for
        // Romanian-table codes. Here the exception's own Message is translated instead of a table
        // text.
        return KindergartenService.Translate(error.Message, language);
    }
}
