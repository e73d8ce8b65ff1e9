/*
 * Turns a language choice and a text key into display text, and keeps the user's chosen language
 * across runs. The chosen language is read once from a small per-user file during type
 * initialization, and SelectLanguage rewrites that file. Get looks a key up in three places in a
 * fixed order. First comes the Romanian dictionary, used only for Romanski. Next is the Macedonian
 * source dictionary, passed through KindergartenService.Translate. Last is a switch of
 * per-language arrays indexed by the enum's integer value. ProfileLanguage and ProfileLanguageId
 * convert between LanguageX and a 1-based numeric profile id, and RoleName builds a localized role
 * label for a school connection.
 */
using root;
using TranslateX;

namespace Almanac;

/// <summary>
/// Every member is static, and the only value that changes after start-up is PreferredLanguage. It
/// is written by SelectLanguage and otherwise holds whatever LoadLanguage found.
/// </summary>
public static class LocalizationService
{
    /// <summary>
    /// Per-user location under the local application data folder, holding one file with only the
    /// enum name written by SelectLanguage. The folder is not created at start-up, only when a
    /// language is saved.
    /// </summary>
    private static readonly string LanguagePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Almanac", "language.txt");
    /// <summary>
    /// The position in this array plus one is the profile language id, so id 1 is Makedonski, id 2
    /// Turski and id 14 Romanski. This order differs from LanguageOptions, and reordering or
    /// inserting entries here changes what every stored profile id means.
    /// </summary>
    private static readonly LanguageX[] ProfileLanguages =
    [
        LanguageX.Makedonski,
        LanguageX.Turski,
        LanguageX.Angliski,
        LanguageX.Albanski,
        LanguageX.Germanski,
        LanguageX.Italijanski,
        LanguageX.Francuski,
        LanguageX.Ruski,
        LanguageX.Spanski,
        LanguageX.Srpski,
        LanguageX.Grcki,
        LanguageX.Kineski,
        LanguageX.Arapski,
        LanguageX.Romanski
    ];
    /// <summary>
    /// Null until a valid saved language is found, and replaced by SelectLanguage. Static
    /// initializers run in the order written, so LanguagePath must stay above this line.
    /// LoadLanguage reads LanguagePath here, and if it were still null, File.ReadAllText would
    /// throw ArgumentNullException, which LoadLanguage does not catch.
    /// </summary>
    internal static LanguageX? PreferredLanguage { get; private set; } = LoadLanguage();
    /// <summary>
    /// Get checks this first, and only when the language is Romanski. A key found here wins over
    /// both MigratedTextSources and the switch table, so RegisterNewSchool in Romanski returns this
    /// text and never a Translate result. Every key in Get's switch also has an entry here, so
    /// Romanski never relies on the switch's index fallback for those keys. Keys missing here fall
    /// through to the next source.
    /// </summary>
    private static readonly IReadOnlyDictionary<string, string> RomanianText = new Dictionary<string, string>
    {
        ["RegisterNewSchool"] = "Înregistrează o școală nouă",
        ["SearchSchools"] = "Caută școli",
        ["RequestConnection"] = "Solicită conectarea",
        ["ConnectionRequested"] = "Cererea de conectare a fost trimisă.",
        ["Continue"] = "Continuă",
        ["CreateSchool"] = "Creează școală",
        ["School"] = "Școală",
        ["ConnectedSchoolsAnalytics"] = "Școli conectate",
        ["SupportTickets"] = "Tichete de asistență",
        ["Cancel"] = "Anulează",
        ["SchoolSettings"] = "Setările școlii",
        ["ShortName"] = "Nume scurt",
        ["WholeName"] = "Nume complet",
        ["City"] = "Oraș",
        ["Address"] = "Adresă",
        ["Save"] = "Salvează",
        ["Welcome"] = "Bun venit",
        ["LoginPrompt"] = "Conectează-te pentru a continua",
        ["Hero"] = "Un sistem școlar modern pentru activitatea zilnică, urmărirea progresului și luarea deciziilor.",
        ["Secure"] = "Conectare securizată",
        ["SchoolSystem"] = "Sistem școlar",
        ["Footer"] = "Pentru mai multe informații, vizitează schoolportal.example",
        ["SignedIn"] = "Te-ai conectat cu succes",
        ["AvailableSchools"] = "Școli disponibile",
        ["Overview"] = "Prezentare generală",
        ["Connections"] = "Conexiuni",
        ["UsefulLinks"] = "Linkuri utile",
        ["Laws"] = "Legislație",
        ["NextStep"] = "Selectarea școlii este următoarea funcție care va fi migrată.",
        ["SignIn"] = "Conectare",
        ["Username"] = "Nume de utilizator",
        ["Password"] = "Parolă",
        ["ShowPassword"] = "Afișează parola",
        ["HidePassword"] = "Ascunde parola",
        ["FeatureStudents"] = "Elevi, clase și profesori într-un singur loc",
        ["FeatureGrades"] = "O vedere clară asupra notelor și progresului",
        ["FeatureAttendance"] = "Evidență, absențe și rapoarte școlare",
        ["EnterUsername"] = "Introdu numele de utilizator.",
        ["EnterPassword"] = "Introdu parola.",
        ["SigningIn"] = "Se efectuează conectarea…",
        ["LoginFailed"] = "Conectarea a eșuat.",
        ["Guest"] = "Utilizator neconectat",
        ["Language"] = "Limbă",
        ["LanguageShort"] = "RO",
        ["Theme"] = "Temă",
        ["SystemTheme"] = "Tema Windows",
        ["LightTheme"] = "Temă luminoasă",
        ["DarkTheme"] = "Temă întunecată",
        ["Capture"] = "Salvează captura de ecran",
        ["UserProfile"] = "Profil de utilizator",
        ["Minimize"] = "Minimizează",
        ["Maximize"] = "Maximizează",
        ["Restore"] = "Restabilește dimensiunea",
        ["Close"] = "Închide"
    };
    /// <summary>
    /// Macedonian source text for each key, handed to KindergartenService.Translate together with
    /// the requested language. Ordinal comparison makes lookups case-sensitive, so a key of "save"
    /// misses here and in the switch, and Get returns "save" itself.
    /// </summary>
    private static readonly IReadOnlyDictionary<string, string> MigratedTextSources = new Dictionary<string, string>(StringComparer.Ordinal)
    {
        ["NoSchoolConnections"] = "Нема конекции со училишта",
        ["NoSchoolConnectionsDescription"] = "Регистрирајте ново училиште или пронајдете училиште со кое сакате да се поврзете.",
        ["RegisterNewSchool"] = "Регистрирај ново училиште",
        ["SearchSchools"] = "Пребарувај училишта",
        ["RequestConnection"] = "Побарај поврзување",
        ["ConnectionRequested"] = "Барањето за поврзување е испратено.",
        ["Continue"] = "Продолжи",
        ["School"] = "Училиште",
        ["ActiveConnection"] = "Активна конекција",
        ["SchoolConnection"] = "Училишна конекција",
        ["NewSchool"] = "Ново училиште",
        ["AlmanacSchool"] = "Almanac · училиште",
        ["CreateSchool"] = "Креирај училиште",
        ["CreateSchoolDescription"] = "Ќе бидете назначени како директор на новото училиште.",
        ["ShortName"] = "Краток назив",
        ["WholeName"] = "Целосен назив",
        ["City"] = "Град",
        ["Address"] = "Адреса",
        ["Cancel"] = "Откажи",
        ["CreatingSchool"] = "Се креира училиштето…",
        ["EnterSchoolShortName"] = "Внесете краток назив на училиштето.",
        ["SchoolNotCreated"] = "Училиштето не е креирано.",
        ["SchoolHome"] = "Почетна",
        ["SchoolStructure"] = "Училиште",
        ["TeachingAndLearning"] = "Настава",
        ["AssessmentAndProgress"] = "Оценување и напредок",
        ["PeopleAndPortals"] = "Луѓе и портали",
        ["SchoolManagement"] = "Управување",
        ["Reports"] = "Извештаи",
        ["SecurityAndPrivacy"] = "Безбедност",
        ["SchoolSettings"] = "Подесување на училиштето",
        ["SchoolSettingsDescription"] = "Основни податоци и визуелен идентитет на училиштето.",
        ["Logo"] = "Лого",
        ["SelectLogo"] = "Избери лого",
        ["Phone"] = "Телефон",
        ["Email"] = "Е-пошта",
        ["Number"] = "Број",
        ["RegistrationNumber"] = "Матичен број",
        ["TaxNumber"] = "Даночен број",
        ["Save"] = "Зачувај",
        ["Saving"] = "Се зачувува…",
        ["SchoolSaved"] = "Училиштето е успешно зачувано.",
        ["SchoolNotSaved"] = "Училиштето не е зачувано.",
        ["SchoolNameRequired"] = "Називот на училиштето не смее да биде празен.",
        ["LogoReadFailed"] = "Логото не може да се прочита."
    };

    /// <summary>
    /// Picker entries, each pairing a LanguageX value with a fixed label that does not go through
    /// Get. The list order is not the profile id order, so convert with ProfileLanguageId rather
    /// than using a position in this list as an id.
    /// </summary>
    public static IReadOnlyList<LanguageOption> LanguageOptions { get; } =
    [
        new(LanguageX.Makedonski, "Македонски"),
        new(LanguageX.Albanski, "Shqip"),
        new(LanguageX.Turski, "Türkçe"),
        new(LanguageX.Angliski, "English"),
        new(LanguageX.Germanski, "Deutsch"),
        new(LanguageX.Italijanski, "Italiano"),
        new(LanguageX.Francuski, "Français"),
        new(LanguageX.Ruski, "Русский"),
        new(LanguageX.Spanski, "Español"),
        new(LanguageX.Srpski, "Српски"),
        new(LanguageX.Romanski, "Română"),
        new(LanguageX.Grcki, "Ελληνικά"),
        new(LanguageX.Kineski, "中文"),
        new(LanguageX.Arapski, "العربية")
    ];

    /// <summary>
    /// Maps a 1-based profile id to its language. Null, zero, negative and past-the-end ids give
    /// null. For example, id 3 returns Angliski (index 2), while 0 or 15 returns null.
    /// </summary>
    internal static LanguageX? ProfileLanguage(int? id) =>
        id is int value && value > 0 && value <= ProfileLanguages.Length ? ProfileLanguages[value - 1] : null;

    /// <summary>
    /// Inverse of ProfileLanguage. A value missing from ProfileLanguages makes IndexOf return -1,
    /// so the result is 0, which ProfileLanguage maps back to null. Example: Romanski sits at index
    /// 13 and gives 14.
    /// </summary>
    internal static int ProfileLanguageId(LanguageX language) =>
        Array.IndexOf(ProfileLanguages, language) + 1;

    /// <summary>
    /// Applies a new language for this session and tries to remember it for the next start.
    /// </summary>
    internal static void SelectLanguage(LanguageX language)
    {
        // The in-memory choice is updated before touching the disk, so the session uses the new
        // language even if saving fails.
        PreferredLanguage = language;
        // Disk and permission errors are swallowed. The session keeps the new language, but the
        // next start reads the old file, or finds none. Other exception types still propagate to
        // the caller.
        try
        {
            // Creates the Almanac folder when it is missing; an existing folder is left as it is.
            Directory.CreateDirectory(Path.GetDirectoryName(LanguagePath)!);
            // Stores the enum name, which LoadLanguage parses back on the next start; any earlier
            // file content is overwritten.
            File.WriteAllText(LanguagePath, language.ToString());
        }
        catch (IOException) { }
        catch (UnauthorizedAccessException) { }
    }

    /// <summary>
    /// Runs once, as the initializer of PreferredLanguage, and returns null whenever nothing usable
    /// is saved.
    /// </summary>
    private static LanguageX? LoadLanguage()
    {
        // A missing file or folder surfaces as an IOException subtype and yields null. Whitespace
        // is trimmed before parsing, and matching is case-sensitive. TryParse also accepts numeric
        // text, so "99" would parse into an undefined value, which IsDefined then rejects.
        try { return Enum.TryParse(File.ReadAllText(LanguagePath).Trim(), out LanguageX language) && Enum.IsDefined(language) ? language : null; }
        catch (IOException) { return null; }
        catch (UnauthorizedAccessException) { return null; }
    }

    /// <summary>
    /// Builds the role label for one school connection in the given language. The connection's role
    /// is first turned into Macedonian text, which is then translated the same way Get handles
    /// MigratedTextSources.
    /// </summary>
    internal static string RoleName(User_Connection connection, LanguageX language)
    {
        // The six known enum roles are matched first. Role_MK is consulted only for any other
        // value, including an undefined integer stored in Role. When Role_MK is null, empty or
        // whitespace, a generic user label is used instead.
        string role = connection.Role switch
        {
            User_Role.Owner => "Сопственик",
            User_Role.Direktor => "Директор",
            User_Role.Manager => "Управител",
            User_Role.Teacher => "Наставник",
            User_Role.Student => "Ученик",
            User_Role.Parent => "Родител",
            _ => string.IsNullOrWhiteSpace(connection.Role_MK) ? "Корисник" : connection.Role_MK!
        };
        // Translation comes after the fallback is chosen, so a custom Role_MK text is also passed
        // to Translate rather than returned unchanged.
        return KindergartenService.Translate(role, language);
    }

    /// <summary>
    /// Returns the text for key in language, and for an unknown key it returns the key itself
    /// instead of throwing. The three sources are tried in order and the first hit wins. When a key
    /// sits in several sources, only the earliest source's text is ever shown for the languages
    /// that source covers.
    /// </summary>
    public static string Get(LanguageX language, string key)
    {
        // Romanian overrides come first and apply only to Romanski; every other language skips
        // this dictionary even when the key is in it.
        if (language == LanguageX.Romanski && RomanianText.TryGetValue(key, out string? romanian))
            return romanian;
        // KindergartenService.Translate handles keys in the Macedonian source table for every
        // language, Macedonian included, so such a key never reaches the switch below.
        if (MigratedTextSources.TryGetValue(key, out string? macedonian))
            return KindergartenService.Translate(macedonian, language);
        // Each array holds 13 entries indexed by the integer value of LanguageX, so every array's
        // order must follow the enum's numeric values, not ProfileLanguages or LanguageOptions. An
        // unknown key yields 13 copies of itself, so the caller sees the key as text.
        string[] translations = key switch
        {
            "ConnectedSchoolsAnalytics" =>
            [
                "Поврзани училишта", "Shkollat e lidhura", "Bağlı okullar", "Connected schools",
                "Verbundene Schulen", "Scuole collegate", "Écoles connectées", "Подключённые школы",
                "Escuelas conectadas", "Повезане школе", "Συνδεδεμένα σχολεία", "已关联的学校", "المدارس المرتبطة"
            ],
            "SupportTickets" =>
            [
                "Тикети за поддршка", "Kërkesat për mbështetje", "Destek talepleri", "Support tickets",
                "Support-Tickets", "Ticket di assistenza", "Tickets d’assistance", "Обращения в поддержку",
                "Solicitudes de soporte", "Захтеви за подршку", "Αιτήματα υποστήριξης", "支持工单", "تذاكر الدعم"
            ],
            "Welcome" =>
            [
                "Добредојдовте", "Mirë se vini", "Hoş geldiniz", "Welcome", "Willkommen", "Benvenuto",
                "Bienvenue", "Добро пожаловать", "Bienvenido", "Добродошли", "Καλώς ήρθατε", "欢迎", "مرحباً"
            ],
            "LoginPrompt" =>
            [
                "Најавете се за да продолжите", "Hyni për të vazhduar", "Devam etmek için giriş yapın",
                "Sign in to continue", "Anmelden, um fortzufahren", "Accedi per continuare",
                "Connectez-vous pour continuer", "Войдите, чтобы продолжить", "Inicia sesión para continuar",
                "Пријавите се за наставак", "Συνδεθείτε για να συνεχίσετε", "登录以继续", "سجّل الدخول للمتابعة"
            ],
            "Hero" =>
            [
                "Современ училишен систем за секојдневна работа, следење и подобри одлуки.",
                "Sistem modern shkollor për punën e përditshme, ndjekjen dhe vendime më të mira.",
                "Günlük çalışma, takip ve daha iyi kararlar için modern okul sistemi.",
                "A modern school system for daily work, progress tracking, and better decisions.",
                "Ein modernes Schulsystem für tägliche Arbeit, Fortschrittskontrolle und bessere Entscheidungen.",
                "Un sistema scolastico moderno per il lavoro quotidiano, il monitoraggio e decisioni migliori.",
                "Un système scolaire moderne pour le travail quotidien, le suivi et de meilleures décisions.",
                "Современная школьная система для ежедневной работы, контроля и лучших решений.",
                "Un sistema escolar moderno para el trabajo diario, el seguimiento y mejores decisiones.",
                "Савремен школски систем за свакодневни рад, праћење и боље одлуке.",
                "Ένα σύγχρονο σχολικό σύστημα για καθημερινή εργασία, παρακολούθηση και καλύτερες αποφάσεις.",
                "用于日常工作、进度跟踪和更好决策的现代学校系统。",
                "نظام مدرسي حديث للعمل اليومي والمتابعة واتخاذ قرارات أفضل."
            ],
            "Secure" =>
            [
                "Безбедна најава", "Hyrje e sigurt", "Güvenli giriş", "Secure sign-in",
                "Sichere Anmeldung", "Accesso sicuro", "Connexion sécurisée", "Безопасный вход",
                "Inicio seguro", "Безбедна пријава", "Ασφαλής σύνδεση", "安全登录", "تسجيل دخول آمن"
            ],
            "SchoolSystem" =>
            [
                "Училишен систем", "Sistem shkollor", "Okul sistemi", "School system", "Schulsystem",
                "Sistema scolastico", "Système scolaire", "Школьная система", "Sistema escolar",
                "Школски систем", "Σχολικό σύστημα", "学校系统", "نظام مدرسي"
            ],
            "Footer" =>
            [
                "За повеќе информации посетете нè на schoolportal.example", "Për më shumë informacion na vizitoni në schoolportal.example",
                "Daha fazla bilgi için schoolportal.example adresini ziyaret edin", "For more information visit us at schoolportal.example",
                "Weitere Informationen finden Sie auf schoolportal.example", "Per maggiori informazioni visita schoolportal.example",
                "Pour plus d’informations, visitez schoolportal.example", "Подробнее на сайте schoolportal.example",
                "Para más información visita schoolportal.example", "За више информација посетите schoolportal.example",
                "Για περισσότερες πληροφορίες επισκεφθείτε το schoolportal.example", "更多信息请访问 schoolportal.example",
                "لمزيد من المعلومات تفضل بزيارة schoolportal.example"
            ],
            "SignedIn" =>
            [
                "Успешно сте најавени", "Hyrja u krye me sukses", "Başarıyla giriş yaptınız", "You are signed in",
                "Sie sind angemeldet", "Accesso effettuato", "Vous êtes connecté", "Вы вошли в систему",
                "Has iniciado sesión", "Успешно сте пријављени", "Έχετε συνδεθεί", "您已登录", "تم تسجيل الدخول"
            ],
            "AvailableSchools" =>
            [
                "Достапни училишта", "Shkollat në dispozicion", "Kullanılabilir okullar", "Available schools",
                "Verfügbare Schulen", "Scuole disponibili", "Écoles disponibles", "Доступные школы",
                "Escuelas disponibles", "Доступне школе", "Διαθέσιμα σχολεία", "可用学校", "المدارس المتاحة"
            ],
            "Overview" =>
            [
                "Преглед", "Përmbledhje", "Genel bakış", "Overview", "Übersicht", "Panoramica",
                "Aperçu", "Обзор", "Resumen", "Преглед", "Επισκόπηση", "概览", "نظرة عامة"
            ],
            "Connections" =>
            [
                "Конекции", "Lidhjet", "Bağlantılar", "Connections", "Verbindungen", "Connessioni",
                "Connexions", "Подключения", "Conexiones", "Конекције", "Συνδέσεις", "连接", "الاتصالات"
            ],
            "UsefulLinks" =>
            [
                "Корисни линкови", "Lidhje të dobishme", "Faydalı bağlantılar", "Useful links",
                "Nützliche Links", "Link utili", "Liens utiles", "Полезные ссылки", "Enlaces útiles",
                "Корисни линкови", "Χρήσιμοι σύνδεσμοι", "实用链接", "روابط مفيدة"
            ],
            "Laws" =>
            [
                "Закони", "Ligjet", "Kanunlar", "Laws", "Gesetze", "Leggi", "Lois", "Законы", "Leyes",
                "Закони", "Νόμοι", "法律", "القوانين"
            ],
            "NextStep" =>
            [
                "Изборот на училиште е следната функционалност за миграција.",
                "Zgjedhja e shkollës është funksioni i radhës për migrim.",
                "Okul seçimi taşınacak sonraki işlevdir.",
                "School selection is the next feature to migrate.",
                "Die Schulauswahl ist die nächste zu migrierende Funktion.",
                "La selezione della scuola è la prossima funzione da migrare.",
                "La sélection de l’école est la prochaine fonction à migrer.",
                "Выбор школы — следующая функция для переноса.",
                "La selección de escuela es la próxima función a migrar.",
                "Избор школе је следећа функција за миграцију.",
                "Η επιλογή σχολείου είναι η επόμενη λειτουργία για μεταφορά.",
                "学校选择是下一个迁移功能。",
                "اختيار المدرسة هو الوظيفة التالية للنقل."
            ],
            "SignIn" =>
            [
                "Најава", "Hyrje", "Giriş yap", "Sign in", "Anmelden", "Accedi", "Se connecter",
                "Войти", "Iniciar sesión", "Пријава", "Σύνδεση", "登录", "تسجيل الدخول"
            ],
            "Username" =>
            [
                "Корисничко име", "Emri i përdoruesit", "Kullanıcı adı", "Username", "Benutzername",
                "Nome utente", "Identifiant", "Имя пользователя", "Usuario", "Корисничко име",
                "Όνομα χρήστη", "用户名", "اسم المستخدم"
            ],
            "Password" =>
            [
                "Лозинка", "Fjalëkalimi", "Parola", "Password", "Passwort", "Password", "Mot de passe",
                "Пароль", "Contraseña", "Лозинка", "Κωδικός πρόσβασης", "密码", "كلمة المرور"
            ],
            "ShowPassword" =>
            [
                "Прикажи лозинка", "Shfaq fjalëkalimin", "Parolayı göster", "Show password",
                "Passwort anzeigen", "Mostra password", "Afficher le mot de passe", "Показать пароль",
                "Mostrar contraseña", "Прикажи лозинку", "Εμφάνιση κωδικού", "显示密码",
                "إظهار كلمة المرور"
            ],
            "HidePassword" =>
            [
                "Скриј лозинка", "Fshih fjalëkalimin", "Parolayı gizle", "Hide password", "Passwort ausblenden",
                "Nascondi password", "Masquer le mot de passe", "Скрыть пароль", "Ocultar contraseña",
                "Сакриј лозинку", "Απόκρυψη κωδικού", "隐藏密码", "إخفاء كلمة المرور"
            ],
            "FeatureStudents" =>
            [
                "Ученици, паралелки и наставници на едно место", "Nxënësit, klasat dhe mësuesit në një vend",
                "Öğrenciler, sınıflar ve öğretmenler tek yerde", "Students, classes, and teachers in one place",
                "Schüler, Klassen und Lehrkräfte an einem Ort", "Studenti, classi e insegnanti in un unico posto",
                "Élèves, classes et enseignants au même endroit", "Ученики, классы и учителя в одном месте",
                "Alumnos, clases y profesores en un solo lugar", "Ученици, одељења и наставници на једном месту",
                "Μαθητές, τάξεις και εκπαιδευτικοί σε ένα μέρος", "学生、班级和教师集中管理", "الطلاب والفصول والمعلمون في مكان واحد"
            ],
            "FeatureGrades" =>
            [
                "Јасен преглед на оценки и напредок", "Pasqyrë e qartë e notave dhe përparimit",
                "Notlar ve ilerleme için net görünüm", "A clear view of grades and progress",
                "Klare Übersicht über Noten und Fortschritt", "Una visione chiara di voti e progressi",
                "Une vue claire des notes et des progrès", "Наглядный обзор оценок и прогресса",
                "Una visión clara de notas y progreso", "Јасан преглед оцена и напретка",
                "Σαφής εικόνα βαθμών και προόδου", "清晰查看成绩和进度", "عرض واضح للدرجات والتقدم"
            ],
            "FeatureAttendance" =>
            [
                "Евиденција, отсуства и училишни извештаи", "Evidenca, mungesat dhe raportet shkollore",
                "Kayıtlar, devamsızlıklar ve okul raporları", "Records, attendance, and school reports",
                "Nachweise, Fehlzeiten und Schulberichte", "Registri, assenze e rapporti scolastici",
                "Registres, absences et rapports scolaires", "Учёт, посещаемость и школьные отчёты",
                "Registros, asistencia e informes escolares", "Евиденција, изостанци и школски извештаји",
                "Αρχεία, απουσίες και σχολικές αναφορές", "记录、考勤和学校报表", "السجلات والغياب والتقارير المدرسية"
            ],
            "EnterUsername" =>
            [
                "Внесете корисничко име.", "Shkruani emrin e përdoruesit.", "Kullanıcı adını girin.",
                "Enter your username.", "Geben Sie den Benutzernamen ein.", "Inserisci il nome utente.",
                "Saisissez votre identifiant.", "Введите имя пользователя.", "Introduce tu usuario.",
                "Унесите корисничко име.", "Εισαγάγετε όνομα χρήστη.", "请输入用户名。", "أدخل اسم المستخدم."
            ],
            "EnterPassword" =>
            [
                "Внесете лозинка.", "Shkruani fjalëkalimin.", "Parolayı girin.", "Enter your password.",
                "Geben Sie das Passwort ein.", "Inserisci la password.", "Saisissez votre mot de passe.",
                "Введите пароль.", "Introduce tu contraseña.", "Унесите лозинку.", "Εισαγάγετε κωδικό.",
                "请输入密码。", "أدخل كلمة المرور."
            ],
            "SigningIn" =>
            [
                "Се најавувате…", "Duke u identifikuar…", "Giriş yapılıyor…", "Signing in…",
                "Anmeldung läuft…", "Accesso in corso…", "Connexion en cours…", "Выполняется вход…",
                "Iniciando sesión…", "Пријављивање…", "Γίνεται σύνδεση…", "正在登录…", "جارٍ تسجيل الدخول…"
            ],
            "LoginFailed" =>
            [
                "Неуспешна најава.", "Hyrja dështoi.", "Giriş başarısız.", "Sign-in failed.",
                "Anmeldung fehlgeschlagen.", "Accesso non riuscito.", "Échec de la connexion.",
                "Не удалось войти.", "Error al iniciar sesión.", "Пријава није успела.",
                "Η σύνδεση απέτυχε.", "登录失败。", "فشل تسجيل الدخول."
            ],
            "Guest" =>
            [
                "Ненајавен корисник", "Përdorues i paidentifikuar", "Oturum açılmadı", "Not signed in",
                "Nicht angemeldet", "Accesso non effettuato", "Non connecté", "Вход не выполнен",
                "Sesión no iniciada", "Нисте пријављени", "Δεν έχετε συνδεθεί", "尚未登录", "لم تسجل الدخول"
            ],
            "Language" =>
            [
                "Јазик", "Gjuha", "Dil", "Language", "Sprache", "Lingua", "Langue", "Язык", "Idioma",
                "Језик", "Γλώσσα", "语言", "اللغة"
            ],
            "LanguageShort" =>
            [
                "МК", "SQ", "TR", "EN", "DE", "IT", "FR", "RU", "ES", "SR", "EL", "中文", "AR"
            ],
            "Theme" =>
            [
                "Тема", "Tema", "Tema", "Theme", "Design", "Tema", "Thème", "Тема", "Tema", "Тема",
                "Θέμα", "主题", "السمة"
            ],
            "SystemTheme" =>
            [
                "Windows тема", "Tema e Windows", "Windows teması", "Windows theme", "Windows-Design",
                "Tema di Windows", "Thème Windows", "Тема Windows", "Tema de Windows", "Windows тема",
                "Θέμα Windows", "Windows 主题", "سمة Windows"
            ],
            "LightTheme" =>
            [
                "Светла тема", "Tema e çelët", "Açık tema", "Light theme", "Helles Design", "Tema chiaro",
                "Thème clair", "Светлая тема", "Tema claro", "Светла тема", "Φωτεινό θέμα", "浅色主题", "سمة فاتحة"
            ],
            "DarkTheme" =>
            [
                "Темна тема", "Tema e errët", "Koyu tema", "Dark theme", "Dunkles Design", "Tema scuro",
                "Thème sombre", "Тёмная тема", "Tema oscuro", "Тамна тема", "Σκούρο θέμα", "深色主题",
                "سمة داكنة"
            ],
            "Capture" =>
            [
                "Зачувај слика", "Ruaj pamjen", "Ekran görüntüsünü kaydet", "Save screenshot",
                "Bildschirmfoto speichern", "Salva schermata", "Enregistrer une capture", "Сохранить снимок",
                "Guardar captura", "Сачувај слику", "Αποθήκευση στιγμιότυπου", "保存截图", "حفظ لقطة الشاشة"
            ],
            "UserProfile" =>
            [
                "Кориснички профил", "Profili i përdoruesit", "Kullanıcı profili", "User profile",
                "Benutzerprofil", "Profilo utente", "Profil utilisateur", "Профиль пользователя",
                "Perfil de usuario", "Кориснички профил", "Προφίλ χρήστη", "用户资料", "ملف المستخدم"
            ],
            "Minimize" =>
            [
                "Минимизирај", "Minimizo", "Simge durumuna küçült", "Minimize", "Minimieren",
                "Riduci a icona", "Réduire", "Свернуть", "Minimizar", "Умањи", "Ελαχιστοποίηση",
                "最小化", "تصغير"
            ],
            "Maximize" =>
            [
                "Максимизирај", "Maksimizo", "Ekranı kapla", "Maximize", "Maximieren",
                "Ingrandisci", "Agrandir", "Развернуть", "Maximizar", "Увећај", "Μεγιστοποίηση",
                "最大化", "تكبير"
            ],
            "Restore" =>
            [
                "Врати големина", "Rikthe madhësinë", "Boyutu geri yükle", "Restore size",
                "Größe wiederherstellen", "Ripristina dimensioni", "Restaurer la taille",
                "Восстановить размер", "Restaurar tamaño", "Врати величину", "Επαναφορά μεγέθους",
                "还原窗口", "استعادة الحجم"
            ],
            "Close" =>
            [
                "Затвори", "Mbyll", "Kapat", "Close", "Schließen", "Chiudi", "Fermer", "Закрыть",
                "Cerrar", "Затвори", "Κλείσιμο", "关闭", "إغلاق"
            ],
            _ => Enumerable.Repeat(key, 13).ToArray()
        };
        // Out-of-range values fall back to the first entry. For example, a language whose integer
        // value is 3 picks translations[3], while a value of 13 or above, or a negative one, picks
        // translations[0]. For an unknown key every slot holds the key, so the index makes no
        // difference.
        return translations[(int)language >= 0 && (int)language < translations.Length ? (int)language : 0];
    }
}

