/*
 * Builds the navigation menu of module cards for a user from their role and from whether the
 * institution identified by a guid is a kindergarten, an education center or an ordinary school. A
 * fixed table of school modules, each tagged with a category, is filtered per role through
 * CanOpen. A category appears on the home screen only when ForCategory yields at least one card
 * for it. Kindergarten and education-center menus are assembled instead from KindergartenService
 * definition lists, with keys prefixed "kg_". HomeCards merges those institution-specific cards
 * ahead of the home categories, and CategoryFor and CategoryTitle map a key back to its category
 * and heading.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using root;

namespace Almanac
{
    /// <summary>
    /// Holds no mutable state: both tables are static readonly arrays built once, so every call
    /// recomputes its result from the role and guid alone.
    /// </summary>
    public static class SchoolNavigationCatalog
    {
        /// <summary>
        /// Pairs a module card with the category key it is grouped under; the category string must
        /// match a key in Categories for the card to be reachable from Home.
        /// </summary>
        private sealed record Entry(string Category, ModuleCard Card);

        /// <summary>
        /// Ordered table of ordinary school modules. ForCategory returns them in this order, and
        /// both CategoryFor and the fallback arm of CanOpen treat any key listed here as a known
        /// module. If a key appeared twice, CategoryFor would return the category of the first
        /// entry.
        /// </summary>
        private static readonly Entry[] Entries =
        [
            E("desktop", "desktop_home", "Работен простор", "Прием, договори, лекции, воспитни години и Rooty", "\uE8A5"),
            E("school", "structure_academic_years", "Учебни години", "Години, датуми и активна учебна година", "\uE787"),
            E("school", "structure_terms", "Периоди", "Периоди во учебната година", "\uE163"),
            E("school", "structure_classes", "Паралелки", "Паралелки, насоки и класни раководители", "\uE902"),
            E("school", "structure_subjects", "Предмети", "Предмети и образовни каталози", "\uE82D"),
            E("school", "structure_students", "Ученици", "Матична евиденција и припадност на паралелки", "\uE716"),
            E("school", "structure_staff", "Вработени", "Вработени и работни позиции", "\uE77B"),
            E("school", "structure_guardians", "Родители", "Родители и поврзување со ученици", "\uE716"),
            E("school", "structure_teaching", "Доделени предмети", "Предмети, наставници и неделни часови", "\uE8F1"),
            E("school", "education_catalog", "Струки и насоки", "Образовни струки и квалификации", "\uE8D2"),
            E("teaching", "teaching_records", "Наставна евиденција", "Дневник и подготовки за час", "\uE70B"),
            E("teaching", "teacher_cabinet", "Наставнички кабинет", "Задолженија, работен план и ученици", "\uE77B"),
            E("teaching", "teacher_attendance", "Присуство", "Присуство", "\uE787"),
            E("teaching", "curriculum", "Наставна содржина", "Области, теми, вештини и прашања", "\uE82D"),
            E("teaching", "adaptive_practice", "Адаптивна практика", "Вежбање, напредок и цели", "\uE7C1"),
            E("teaching", "homework_assignments", "Домашни задачи", "Доделување, рокови и статуси", "\uE8A5"),
            E("teaching", "skill_assignments", "Задачи по вештини", "Цели за ученици, групи и паралелки", "\uE9D9"),
            E("teaching", "co_teaching", "Ко-настава", "Главни и дополнителни наставници", "\uE716"),
            E("teaching", "trouble_spots", "Критични вештини", "Анализа и групи за интервенција", "\uE7BA"),
            E("assessment", "official_grades", "Официјални оценки", "Оценки по предмет, ученик и период", "\uE9D9"),
            E("assessment", "benchmark_diagnostics", "Benchmark дијагностика", "Проверки и зачувани резултати", "\uE9D2"),
            E("assessment", "realtime_diagnostics", "Real-time дијагностика", "Прашања, одговори и тековен напредок", "\uE945"),
            E("assessment", "universal_screener", "Универзален скрининг", "Резултати и процена на ризик", "\uE7BA"),
            E("assessment", "action_plan", "Акциски план", "Приоритети и планирани активности", "\uE8F1"),
            E("assessment", "teacher_quizzes", "Наставнички квизови", "Креирање квизови и резултати", "\uE70F"),
            E("assessment", "admin_tests", "Заеднички тестови", "Училишни тестови и резултати", "\uE8A5"),
            E("assessment", "test_library", "Библиотека со тестови", "Пребарување тестови и прашања", "\uE8F1"),
            E("people", "student_portal", "Ученички портал", "Задачи, препораки, награди и напредок", "\uE716"),
            E("people", "parent_portal", "Родителски портал", "Оценки, пораки и оправдувања", "\uE77B"),
            E("management", "rooms_resources", "Простории и ресурси", "Простории, опрема и количини", "\uE80F"),
            E("management", "operations", "Оперативно управување", "Распоред, присуство, настани и документи", "\uE713"),
            E("management", "roster_sync", "SIS синхронизација", "Импорт и дневник на синхронизации", "\uE895"),
            E("reports", "analytics", "Аналитика и извештаи", "Табели за ученици, предмети и години", "\uE9D2"),
            E("reports", "implementation_progress", "Напредок на старата апликација", "Историска состојба на функционалностите", "\uE9D9"),
            E("security", "institution_access", "Пристап и улоги", "Барања за поврзување и улоги", "\uE716"),
            E("security", "security_center", "Безбедност и приватност", "Ревизија, согласности и резервни копии", "\uE72E"),
            E("feedback", "feedback_tickets", "Поддршка и тикети", "Пријави и преглед на комуникацијата", "\uE8F2")
        ];
        /// <summary>
        /// Shorthand so each table row reads as the category followed by the card's key, title,
        /// description and glyph.
        /// </summary>
        private static Entry E(string category, string key, string title, string description, string glyph) => new(category, new(key, title, description, glyph));

        /// <summary>
        /// Top-level category cards. The Key of each is the category string used in Entries, and
        /// Home drops any category whose ForCategory result is empty for the role.
        /// </summary>
        private static readonly ModuleCard[] Categories =
        [
            new("desktop", "Работен простор", "Сите постапки за избраната установа", "\uE8A5"),
            new("school", "Училишна структура", "Ученици, паралелки, предмети и вработени", "\uE80F"),
            new("teaching", "Настава и учење", "Евиденција, содржини, задачи и вежбање", "\uE82D"),
            new("assessment", "Оценување и напредок", "Оценки, тестови, дијагностика и планови", "\uE9D9"),
            new("people", "Луѓе и портали", "Ученички и родителски портал", "\uE716"),
            new("management", "Управување", "Простории и училишни операции", "\uE713"),
            new("reports", "Извештаи", "Аналитика по ученик, предмет и година", "\uE9D2"),
            new("security", "Безбедност и приватност", "Контроли, согласности и резервни копии", "\uE72E"),
            new("feedback", "Поддршка и тикети", "Пријави проблем или побарај поддршка", "\uE8F2")
        ];

        /// <summary>
        /// Concatenates three parts. Category cards are kept when the role can open at least one
        /// module in them; ForCategory is called without a guid, which makes no difference because
        /// no key here is education_center or kindergarten. For a kindergarten or an education
        /// center, only desktop, security and feedback survive, and an education center also hides
        /// desktop from non-administrators. An education-center card is added for administrators,
        /// teachers, students and parents there. Because &amp;&amp; binds tighter than ||, the
        /// kindergarten card goes to administrators anywhere except education centers, and to
        /// teachers and parents in a kindergarten.
        /// </summary>
        public static IReadOnlyList<ModuleCard> Home(User_Role role, string? guid = null) =>
            [.. Categories.Where(card => ForCategory(role, card.Key).Count > 0 && (!KindergartenService.IsKindergarten(guid) && !KindergartenService.IsEducationCenter(guid) || card.Key is "security" or "feedback" or "desktop")
                && (!KindergartenService.IsEducationCenter(guid) || SchoolModuleAccess.IsAdministrator(role) || card.Key != "desktop")),
                .. (KindergartenService.IsEducationCenter(guid) && (SchoolModuleAccess.IsAdministrator(role) || role is User_Role.Teacher or User_Role.Student or User_Role.Parent)
                    ? [new ModuleCard("education_center", "Образовен центар", "Настава во избрани термини", "\uE82D")] : Array.Empty<ModuleCard>()),
                .. (!KindergartenService.IsEducationCenter(guid) && SchoolModuleAccess.IsAdministrator(role) || KindergartenService.IsKindergarten(guid) && role is User_Role.Teacher or User_Role.Parent
                    ? [new ModuleCard("kindergarten", "Градинка", "Евиденции и дневен преглед", "\uE716")] : Array.Empty<ModuleCard>())];

        /// <summary>
        /// Returns the module cards under one category. The two institution categories are built by
        /// hand from the role and guid; every other category is filtered from Entries through
        /// CanOpen, so a null or unknown category yields an empty list.
        /// </summary>
        public static IReadOnlyList<ModuleCard> ForCategory(User_Role role, string? category, string? guid = null)
        {
            // The first matching branch wins, checked in the order teacher, then student or
            // parent, then administrator; any other role, or a guid that is not an education
            // center, gets nothing. Administrators get the profile card plus one card per center
            // definition that SensitiveDataAccess allows. Each card is keyed "kg_" plus the
            // definition's key and titled by its "mk" value. An "ec_" prefix is stripped only for
            // the glyph lookup, so a key "ec_health" would get the health glyph.
            if (category == "education_center")
                return role == User_Role.Teacher && KindergartenService.IsEducationCenter(guid) ? [new("center_staff", "Мои часови во центарот", "Доделени часови и резервирани деца", "\uE787")]
                    : role is User_Role.Student or User_Role.Parent && KindergartenService.IsEducationCenter(guid)
                    ? [new("center_family", role == User_Role.Parent ? "Мои деца во центарот" : "Мој напредок во центарот", "Одобрени објави во центарот", "\uE716")]
                    : SchoolModuleAccess.IsAdministrator(role) && KindergartenService.IsEducationCenter(guid)
                    ? [new("kg_profile", "Тип на установа", "Податоци за установата", "\uE713"),
                        .. KindergartenService.CenterDefinitions.OfType<Newtonsoft.Json.Linq.JObject>()
                            .Where(m => SensitiveDataAccess.CanOpenModule(role, m.Value<string>("key")))
                            .Select(m => new ModuleCard("kg_" + m.Value<string>("key"), m.Value<string>("mk")!, "Настава во избрани термини", KindergartenGlyph(m.Value<string>("key")!.Replace("ec_", ""))))]
                    : [];
            // These cards bypass CanOpen. The daily-overview card needs a kindergarten guid and an
            // administrator, teacher or parent. The profile card is shown to administrators
            // regardless of guid. Identity linking, and one card per allowed
            // KindergartenService.Definitions entry, need both an administrator and a kindergarten
            // guid.
            if (category == "kindergarten")
                return
                [
                    .. (KindergartenService.IsKindergarten(guid) && (SchoolModuleAccess.IsAdministrator(role) || role is User_Role.Teacher or User_Role.Parent)
                        ? [new ModuleCard("kg_daily", "Денес во групата", "Присуство и објавен дневен преглед", "\uE787")] : Array.Empty<ModuleCard>()),
                    .. (SchoolModuleAccess.IsAdministrator(role) ? [new ModuleCard("kg_profile", "Тип на установа", "Податоци за установата", "\uE713")] : Array.Empty<ModuleCard>()),
                    .. (SchoolModuleAccess.IsAdministrator(role) && KindergartenService.IsKindergarten(guid) ? [new ModuleCard("kg_identities", "Поврзи профили", "Кадар, старатели и XNet профили", "\uE71B")] : Array.Empty<ModuleCard>()),
                    .. (SchoolModuleAccess.IsAdministrator(role) && KindergartenService.IsKindergarten(guid)
                        ? KindergartenService.Definitions.OfType<Newtonsoft.Json.Linq.JObject>().Where(m => SensitiveDataAccess.CanOpenModule(role, m.Value<string>("key")))
                            .Select(m => new ModuleCard("kg_" + m.Value<string>("key"), m.Value<string>("mk")!, "Евиденција за градинка", KindergartenGlyph(m.Value<string>("key")!))) : [])
                ];
            // Ordinary categories keep the Entries order, and the guid plays no part here.
            return Entries.Where(entry => entry.Category == category && CanOpen(role, entry.Card.Key))
                .Select(entry => entry.Card).ToArray();
        }

        /// <summary>
        /// For an education center or a kindergarten, the institution's own cards are listed first
        /// and the single summary card for that category is removed from Home, so its modules
        /// appear directly instead of behind a nested category. Example: a teacher in a
        /// kindergarten gets kg_daily, followed by whichever of desktop, security and feedback Home
        /// keeps for that role.
        /// </summary>
        public static IReadOnlyList<ModuleCard> HomeCards(User_Role role, string? guid) =>
            KindergartenService.IsEducationCenter(guid)
                ? [.. ForCategory(role, "education_center", guid), .. Home(role, guid).Where(card => card.Key != "education_center")]
                : KindergartenService.IsKindergarten(guid)
                    ? [.. ForCategory(role, "kindergarten", guid), .. Home(role, guid).Where(card => card.Key != "kindergarten")]
                    : Home(role, guid);

        /// <summary>
        /// Maps a kindergarten or center module key to an icon glyph. Several keys share a glyph,
        /// and any unlisted key falls back to the default arm.
        /// </summary>
        private static string KindergartenGlyph(string module) => module switch
        {
            "children" or "guardians" => "\uE716",
            "groups" => "\uE902",
            "facilities" => "\uE80F",
            "enrollments" => "\uE8A5",
            "portfolios" or "development_observations" => "\uE82D",
            "health" => "\uE95E",
            "attendance" or "plans" => "\uE787",
            "nutrition" => "\uED56",
            "payments" or "charges" => "\uE8C7",
            "consents" => "\uE8F1",
            "staff" => "\uE77B",
            "archives" => "\uE7B8",
            "development_assessments" => "\uE9D9",
            "reports" or "statutory_returns" => "\uE9D2",
            _ => "\uE70B"
        };

        /// <summary>
        /// The two institution categories have fixed titles; any other category takes the title of
        /// its Categories card. An unknown category is returned unchanged, and null stays null.
        /// </summary>
        public static string? CategoryTitle(string? category) =>
            category == "kindergarten" ? "Градинка" : category == "education_center" ? "Образовен центар" : Categories.FirstOrDefault(card => card.Key == category)?.Title ?? category;

        /// <summary>
        /// Reverse of ForCategory: finds the category that a module key belongs to.
        /// </summary>
        public static string? CategoryFor(string key)
        {
            // The center cards built by hand in ForCategory carry no kg_ prefix, so they are
            // matched by name.
            if (key is "center_staff" or "center_family")
                return "education_center";
            // This check must run before the general kg_ check; otherwise keys such as kg_ec_…
            // would be classed as kindergarten.
            if (key.StartsWith("kg_ec_", StringComparison.Ordinal))
                return "education_center";
            // Remaining kg_ keys, including kg_daily, kg_profile and kg_identities, fall under
            // kindergarten.
            if (key.StartsWith("kg_", StringComparison.Ordinal))
                return "kindergarten";
            // A key that matches neither prefix nor any entry in Entries returns null.
            return Entries.FirstOrDefault(entry => entry.Card.Key == key)?.Category;
        }
        /// <summary>
        /// Arms are tried top to bottom and the first match decides. A non-null
        /// SchoolPortalContract.InitialSection grants any key, and for teachers so does
        /// SchoolWorkspaceService.CanOpen, before the rules below can deny it. Named kg_ keys are
        /// handled before the generic kg_ arm, which needs an administrator, SensitiveDataAccess
        /// approval and the key after "kg_" in either definition list. For structure_ keys the
        /// 10-character prefix is cut off and terms is checked as academic_years. Any other key is
        /// allowed only if Entries lists it and CanOpenStructure passes.
        /// </summary>
        public static bool CanOpen(User_Role role, string key) => key switch
        {
            "center_staff" => role is User_Role.Teacher && DesktopAccessPolicy.Allows(role, "teacher_portal"),
            "center_family" => role is User_Role.Parent && DesktopAccessPolicy.Allows(role, "parent_portal") || role is User_Role.Student && DesktopAccessPolicy.Allows(role, "student_portal"),
            _ when SchoolPortalContract.InitialSection(role, key) is not null => true,
            _ when role is User_Role.Teacher && SchoolWorkspaceService.CanOpen(role, key) => true,
            "institution_access" => DesktopAccessPolicy.Allows(role, "governance"),
            "desktop_home" => DesktopAccessPolicy.Allows(role, "home"),
            "kg_daily" => DesktopAccessPolicy.Allows(role, "kg_daily_read"),
            "kg_profile" or "kg_identities" => DesktopAccessPolicy.Allows(role, "governance"),
            _ when key.StartsWith("kg_",
                StringComparison.Ordinal) => SchoolModuleAccess.IsAdministrator(role) && SensitiveDataAccess.CanOpenModule(role, key[3..]) && KindergartenService.Definitions.OfType<Newtonsoft.Json.Linq.JObject>().Concat(KindergartenService.CenterDefinitions.OfType<Newtonsoft.Json.Linq.JObject>()).Any(m => m.Value<string>("key") == key[3..]),
            _ when key.StartsWith(
                "structure_",
                StringComparison.Ordinal) => SchoolModuleAccess.CanOpenStructureModule(role, key[10..] == "terms" ? "academic_years" : key[10..]),
            "feedback_tickets" => DesktopAccessPolicy.Allows(role, "support"),
            "teaching_records" => SchoolModuleAccess.IsAdministrator(role) || DesktopAccessPolicy.Allows(role, "teacher_portal"),
            "teacher_attendance" => role is User_Role.Teacher && DesktopAccessPolicy.Allows(role, "teacher_portal"),
            "adaptive_practice" => SchoolModuleAccess.CanOpenAdaptivePractice(role),
            "student_portal" => SchoolModuleAccess.CanOpenStudentPortal(role),
            "parent_portal" => SchoolModuleAccess.CanOpenParentPortal(role),
            "rooms_resources" or "security_center" or "operations" or "roster_sync" or "admin_tests" => SchoolModuleAccess.IsAdministrator(role),
            _ => Entries.Any(e => e.Card.Key == key) && SchoolModuleAccess.CanOpenStructure(role)
        };
    }
}
