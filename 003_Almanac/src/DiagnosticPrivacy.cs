/*
 * Narrows what leaves the app in diagnostics and feedback. Operation names and journal actions are
 * reduced to allow-lists, and remote error codes become an exception carrying a fixed localized
 * message. Exception traces carry only type, category, HRESULT and Almanac-namespace frames.
 * Feedback payloads keep only known keys with bounded values. FeedbackSnapshot re-filters stored
 * payloads by routing form data back through FeedbackForm and the shared Counters list, so old and
 * fresh snapshots obey the same rules. All tables are static and read-only, so callers share no
 * mutable state and need no call order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

// Correlates only already-shown safe codes with operation kinds; no first/last names, guardian identity,
// school identifiers, payment details, or user-entered values cross this boundary.
internal static class DiagnosticPrivacy
{
    /// <summary>
    /// These four texts are the only fallback messages RemoteFailure can choose; RootyError is used
    /// only when the rooty flag is set and no exact or keyword match applies.
    /// </summary>
    internal const string RemoteAccess = "Операцијата не е дозволена за тековниот пристап. Освежете ги правата и обидете се повторно.";
    internal const string RemoteInput = "Барањето е одбиено. Проверете ги вредностите, роковите и избраниот опфат.";
    internal const string RemoteError = "Операцијата не успеа. Обидете се повторно; ако проблемот остане, обратете се во поддршка.";
    internal const string RootyError = "Rooty моментално не е достапен. Обидете се повторно подоцна.";
    /// <summary>
    /// Returns the value unchanged only when it is in Operations; null or any unlisted string
    /// collapses to "other", so free text never reaches a diagnostic field.
    /// </summary>
    internal static string Operation(string? value) =>
        value != null && Operations.Contains(value) ? value : "other";
    internal static bool KnownOperation(string value) => Operations.Contains(value);

    /// <summary>
    /// The value passes through only when it is listed for that exact operation; otherwise the
    /// result is "write". For example, ("almanac.backups", "restore") gives "restore", but
    /// ("almanac.school.data", "restore") and a null value both give "write".
    /// </summary>
    internal static string JournalAction(string operation, string? value) => value switch
    {
        "portal_save" or "admission_save" or "admission_sign" or "admission_submit" or "admission_reject"
            or "admission_return" or "admission_approve" or "admission_template_save"
            or "center_visit_save" or "center_payer_save" or "center_price_save" or "center_staff_save"
            or "center_publication_save" or "save" or "finalize" or "archive" or "center_identity_link"
            or "center_activity_save" or "center_resource_save" or "center_schedule_save"
            or "center_identity_unlink" or "center_attendance_save" or "center_activity_answer" or "center_activity_review"
            or "center_activity_report" or "center_finance_location_save" or "center_finance_save"
            or "center_session_save" or "center_publication_revoke" or "center_activity_moderate"
            or "center_safety_save" or "center_makeup_save" or "center_notice_save" or "center_notice_seen"
            when operation == "almanac.kindergarten" => value,
        "create" or "restore" when operation == "almanac.backups" => value,
        "create" or "policy_save" or "complete" or "decide" when operation == "almanac.privacy-requests" => value,
        "enroll_student" or "transfer_student" or "save_student" when operation == "almanac.school.data" => value,
        "140" or "310" or "313" or "315" or "81" when operation == "root.data" => value,
        "legacy" when operation == "legacy" => "legacy",
        "create" or "withdraw" when operation == "almanac.consents" => value,
        _ => "write"
    };

    /// <summary>
    /// Builds the exception in three steps: sanitize the code, look up an exact-code message, then
    /// fall back to keyword heuristics; uncertain is passed through unchanged.
    /// </summary>
    internal static AlmanacApiException RemoteFailure(string code, bool uncertain = false, bool rooty = false)
    {
        // The code survives only if it is at most 80 characters, starts with a lowercase letter
        // and contains only lowercase letters, digits, dots and hyphens; \A and \z anchor the
        // whole string, so "Center-x", "center_x" or a trailing newline all become "api-error".
        var safe = code.Length <= 80 && System.Text.RegularExpressions.Regex.IsMatch(code, @"\A[a-z][a-z0-9.-]*\z") ? code : "api-error";
        // Exact-code table for the sanitized code; any code not listed yields null and falls to
        // the keyword checks below.
        var special = safe switch
        {
            "center-curriculum-access" => "Потребен е управен пристап до наставните програми.",
            "center-curriculum-conflict" => "Програмите се променети. Освежете и обидете се повторно.",
            "center-curriculum-invalid" => "Наставната програма содржи невалидни или недостапни записи.",
            "center-room-required" => "Пред резервирање место потврдете просторија во Календар → Ресурсни резервации за денот.",
            "center-room-capacity" => "Просторијата нема доволен капацитет. Изберете поголема просторија или друг час.",
            "center-makeup-scope" => "Надоместните места или часот се променети. Повторно прегледајте го планот.",
            "center-makeup-fields" => "Изберете различни важечки резервации и заменски час.",
            "center-makeup-source" => "Изберете откажување со необработени надоместни места.",
            "center-makeup-history" => "Резервацијата е дел од историја на откажување или надоместување и не се архивира одделно.",
            "center-schedule-scope" => "Часот, резервациите или замената се променети. Повторно прегледајте го планот.",
            "center-schedule-workflow-required" => "Часот има места или задржани ресурси. Користете ја постапката за откажување / презакажување со преглед на последиците.",
            "center-schedule-state" => "Промената бара денешен или иден закажан час без присуство.",
            "center-schedule-program" => "Заменскиот час треба да биде за истата програма и период.",
            "center-schedule-fields" => "Изберете откажување или различен заменски час.",
            "center-room-review" => "Просторијата или часот се променети. Повторно потврдете ја ресурсната резервација пред избор на место.",
            "center-scheduling-version" => "Потребна е надградба на апликацијата за заштитено распоредување и резервации.",
            "center-scheduling-reference" => "Поврзаниот запис е невалиден или променет. Освежете и изберете го повторно.",
            "center-scheduling-capacity" => "Капацитетот не е потврден. Потребен е управен преглед пред резервирање.",
            "center-scheduling-conflict" => "Распоредот или пристапот се променети. Освежете пред нова одлука.",
            "center-scheduling-term" => "Нови места се резервираат само за закажан час.",
            "center-capacity" => "Новиот капацитет е помал од веќе резервираните места. Прво прераспределете ги резервациите.",
            "center-resource-stock" => "Нема доволно слободна количина опрема во избраното време. Освежете и изберете друга количина или термин.",
            "center-resource-room-busy" => "Просторијата е веќе резервирана во избраното време. Изберете друга просторија или термин.",
            "center-resource-in-use" => "Ресурсот се користи. Прво ослободете ги резервациите или прераспределете ги поврзаните ресурси.",
            "center-resource-scope" => "Ресурсот, локацијата, периодот или терминот се променети. Освежете и проверете ги повторно.",
            "center-resource-duplicate" => "Веќе постои активен ресурс со ист назив на оваа локација.",
            "center-resource-term-in-use" => "Терминот веќе има задржана ресурсна резервација. Променете ја постојната резервација.",
            "center-resource-time" => "Проверете го времето на терминот. Потребен е денешен или иден термин со недвосмислен локален час.",
            "center-resource-fields" => "Проверете ги ресурсот, количината, локацијата и причината за промената.",
            "center-resource-size" => "Ресурсниот список е над дозволениот опфат. Потребен е управен преглед.",
            "center-future-attendance" => "За иден термин е дозволено само најавено отсуство.",
            "center-future-session" => "Иден час не може да биде означен како одржан.",
            "center-term-full" => "Терминот го достигна капацитетот на групата.",
            "center-child-overlap" => "Детето веќе има избран термин во истото време.",
            "center-attendance-cancelled" => "Не се евидентира присуство за откажан термин или резервација.",
            "center-booking-inactive" => "Терминот е откажан или е надвор од активното запишување.",
            "center-booking-program" => "Терминот не одговара на групата или предметот во запишувањето.",
            "center-reference" => "Поврзаниот запис не е активен или не припаѓа на центарот.",
            "center-record-in-use" => "Записот има поврзани активни евиденции. Прво проверете ги врските.",
            "center-identity-linked" => "Веќе постои поврзување за овој запис или профил. Освежете и проверете ја постојната врска.",
            _ => null
        };
        // Access keywords are tested before input keywords, so "access-limit" gets RemoteAccess
        // even though it contains "limit". An unlisted "group-capacity" gets RemoteInput, and
        // "api-error" gets RemoteError, or RootyError when rooty is true.
        var messageText = special ?? (safe.Contains("denied", StringComparison.Ordinal) ||
            safe.Contains("access", StringComparison.Ordinal) ||
            safe.Contains("auth", StringComparison.Ordinal) ||
            safe.Contains("license", StringComparison.Ordinal)
            ? RemoteAccess
            : safe.Contains("invalid", StringComparison.Ordinal) || safe.Contains("fields", StringComparison.Ordinal) ||
              safe.Contains("required", StringComparison.Ordinal) || safe.Contains("limit", StringComparison.Ordinal) ||
              safe.Contains("capacity", StringComparison.Ordinal) || safe.Contains("retention", StringComparison.Ordinal)
                ? RemoteInput
                : rooty ? RootyError : RemoteError);
        // The sanitized code, not the caller's original string, is what the exception carries.
        return new AlmanacApiException(safe, messageText, uncertain);
    }

    // Strictly allow-listed, bounded integer capabilities only. Administrative IDs, workflow/allocation/consent
    // versions, school/person data, account/session data, and arbitrary JSON keys never enter diagnostics.
    static readonly string[] Capabilities =
    [
        "centerBulkAttendanceVersion", "centerAdmissionVersion", "centerIdentityVersion", "centerStructureVersion",
        "complaintsVersion", "educationCenterVersion", "groupConfigurationVersion", "kindergartenPortalVersion",
        "lessonLibraryVersion", "lessonWorkspaceVersion", "periodListVersion", "yearLifecycleVersion"
    ];

    /// <summary>
    /// Ordinal comparison means casing must match exactly; "User.Login" is treated as unknown and
    /// becomes "other".
    /// </summary>
    static readonly HashSet<string> Operations = new(StringComparer.Ordinal)
    {
        "user.login", "user.me", "user.google.login", "user.google.link", "user.update", "user.profile-picture.update",
        "root.data", "almanac.backups", "almanac.audit", "almanac.web-session.create", "almanac.web-session.revoke",
        "almanac.rooty", "almanac.schools", "almanac.school.data", "almanac.portal", "almanac.portal.save",
        "almanac.portal.workspace", "almanac.identity.link", "almanac.kindergarten", "almanac.access",
        "almanac.invitations", "almanac.lifecycle", "almanac.guardian-rights", "almanac.consents",
        "almanac.privacy-requests", "almanac.feedback.unread", "almanac.credits", "almanac.school.search",
        "almanac.school.connection.request", "almanac.school.creation.status"
    };

    /// <summary>
    /// Copies only capability keys whose value is a JSON integer from 0 to 1000. Missing keys,
    /// strings such as "3", floats and 1001 are all dropped. DeepClone keeps the result from
    /// sharing tokens with the profile.
    /// </summary>
    internal static JObject CapabilityFacts(JObject profile) => new(Capabilities
        .Where(k => profile[k]?.Type == JTokenType.Integer &&
            profile.Value<long>(k) is >= 0 and <= 1000)
        .Select(k => new JProperty(k, profile[k]!.DeepClone())));

    /// <summary>
    /// Switch arms are tested in order, so derived types must stay above their bases:
    /// AlmanacEditConflictException derives from AlmanacApiException and is listed first, otherwise
    /// conflicts would be reported as "api".
    /// </summary>
    private static string Category(Exception error) => error switch
    {
        AlmanacUncertainWriteException => "write-uncertain",
        AlmanacEditConflictException => "edit-conflict",
        AlmanacContractException => "contract",
        DesktopAccessException => "access",
        AlmanacIdentityException => "identity",
        AlmanacValueException => "validation",
        AlmanacApiException => "api",
        OperationCanceledException => "cancelled",
        HttpRequestException => "transport",
        JsonException => "serialization",
        UnauthorizedAccessException => "storage-access",
        IOException => "io",
        _ => "application"
    };

    /// <summary>
    /// Each value maps to a fixed "event" string in Record; any value not matched there is reported
    /// as "unhandled-failure".
    /// </summary>
    internal enum Event { StartupFailure, UnhandledFailure, EditorFailure }

    // Trace is negligible when no listener/debugger is present; no file, network, exception message, or
    // user/domain value is read or sent.
    internal static void Record(Event kind, Exception error)
    {
        // Any failure while building or writing the record is swallowed, so reporting a crash can
        // never throw from a failure handler.
        try
        {
            // Each call gets a new GUID and a round-trip UTC timestamp, and the HRESULT is written
            // as eight hex digits (-1 gives "FFFFFFFF"). Frames come from a StackTrace without
            // file info, keep only methods declared in namespaces starting with "Almanac", are
            // capped at 12, and are written as Type.Method.
            var item = new JObject
            {
                ["schemaVersion"] = 1,
                ["eventId"] = Guid.NewGuid().ToString("D"),
                ["atUtc"] = DateTimeOffset.UtcNow.ToString("O"),
                ["event"] = kind switch
                {
                    Event.StartupFailure => "startup-failure",
                    Event.EditorFailure => "editor-failure",
                    _ => "unhandled-failure"
                },
                ["category"] = Category(error),
                ["appVersion"] = typeof(App).Assembly.GetName().Version?.ToString() ?? "unknown",
                ["exceptionType"] = error.GetType().FullName,
                ["hresult"] = error.HResult.ToString("X8", CultureInfo.InvariantCulture),
                ["codeFrames"] = new JArray(new StackTrace(error, false).GetFrames()!
                    .Select(f => f.GetMethod())
                    .Where(m => m?.DeclaringType?.Namespace?.StartsWith("Almanac", StringComparison.Ordinal) == true)
                    .Take(12)
                    .Select(m => $"{m!.DeclaringType!.Name}.{m.Name}"))
            };
            // Written as one compact line so each event is a single trace entry.
            Trace.WriteLine(item.ToString(Formatting.None));
        }
        catch { }
    }

    /// <summary>
    /// The only numeric keys FeedbackForm and form snapshots keep.
    /// </summary>
    static readonly string[] Counters = ["subject_id", "area_id", "topic_id", "skill_id", "questions_loaded"];

    // Deliberately no key, default value, caller-selected object, or client timestamp passes through.
    internal static Dictionary<string, object?> FeedbackForm(IReadOnlyDictionary<string, object?>? source)
    {
        // Defaults that are returned even when the source is null or holds nothing usable.
        var item = new Dictionary<string, object?>
        {
            ["schema_version"] = 1,
            ["window"] = "School"
        };
        if (source == null) return item;
        // The window changes only for the exact string "CurriculumContentPage"; any other value
        // leaves "School".
        if (source.TryGetValue("window", out var surface) && surface is string window &&
            window == "CurriculumContentPage") item["window"] = window;
        foreach (var key in Counters)
        {
            // Absent counters are omitted rather than written as null.
            if (!source.TryGetValue(key, out var value)) continue;
            // A JValue integer is unwrapped first, so counters re-read from JSON (as
            // FeedbackSnapshot passes them) are accepted. Strings, floating-point values, uint,
            // ulong and anything else yield null.
            long? number = (value is JValue json && json.Type == JTokenType.Integer ? json.Value : value) switch
            {
                int x => x,
                long x => x,
                short x => x,
                byte x => x,
                _ => null
            };
            // Negative values and values above int.MaxValue are dropped, so 3000000000L is omitted
            // while 42 is stored as a long.
            if (number is >= 0 and <= int.MaxValue) item[key] = number.Value;
        }
        return item;
    }

    /// <summary>
    /// A role outside the six listed enum values becomes 0; the language is clamped, so 5000
    /// becomes 1000 and -3 becomes 0.
    /// </summary>
    internal static Dictionary<string, object?> FeedbackSender(int role, int language) => new()
    {
        ["schema_version"] = 1,
        ["role"] = role is (int)root.User_Role.Owner or (int)root.User_Role.Direktor or (int)root.User_Role.Manager or (int)root.User_Role.Teacher or (int)root.User_Role.Student or (int)root.User_Role.Parent ? role : 0,
        ["language_id"] = Math.Clamp(language, 0, 1000)
    };

    /// <summary>
    /// app_version is null when the assembly has no version, unlike Record, which writes "unknown".
    /// </summary>
    internal static Dictionary<string, object?> FeedbackSystem() => new()
    {
        ["schema_version"] = 1,
        ["app_version"] = typeof(App).Assembly.GetName().Version?.ToString(),
        ["platform"] = "windows",
        ["os_version"] = Environment.OSVersion.Version.ToString(),
        ["captured_at"] = DateTimeOffset.UtcNow.ToString("O")
    };

    // Defense in depth for all durable clients: strict JSON object, depth, size, known scalar keys only.
    internal static string FeedbackSnapshot(JToken? value, string kind)
    {
        // Any exception from parsing or filtering yields "{}".
        try
        {
            JObject root;
            // A JObject is used as is and a JSON string is parsed; any other token type, including
            // null, yields "{}".
            if (value is JObject o) root = o;
            else if (value?.Type == JTokenType.String)
            {
                var raw = value.Value<string>();
                // Strings over 65536 characters are rejected before any parsing work.
                if (raw == null || raw.Length > 65536) return "{}";
                // DateParseHandling.None keeps date-like text as strings, so captured_at is
                // validated by the exact "O" parse below. Nesting deeper than 4 makes the reader
                // throw, which ends in "{}".
                using var reader = new JsonTextReader(new StringReader(raw)) { DateParseHandling = DateParseHandling.None, MaxDepth = 4 };
                // A repeated property name throws instead of letting the last one win.
                root = JObject.Load(reader, new JsonLoadSettings { DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error });
                // Any token after the first object, as in "{}{}", rejects the whole snapshot.
                if (reader.Read()) return "{}";
            }
            else return "{}";

            // Form snapshots are rebuilt through FeedbackForm, so the window and counter rules
            // match fresh submissions exactly.
            if (kind == "form")
            {
                var values = new Dictionary<string, object?>();
                // Any string is copied here; FeedbackForm then keeps only "CurriculumContentPage".
                if (root["window"]?.Type == JTokenType.String) values["window"] = root.Value<string>("window");
                foreach (var key in Counters)
                    if (root[key] is JValue { Type: JTokenType.Integer } counter) values[key] = counter;
                return JObject.FromObject(FeedbackForm(values)).ToString(Formatting.Indented);
            }
            // Kinds other than "sender" and "system" get only schema_version.
            var item = new JObject { ["schema_version"] = 1 };
            if (kind == "sender")
            {
                // Uses the same role allow-list as FeedbackSender, but an invalid role is omitted
                // rather than replaced with 0.
                if (root["role"]?.Type == JTokenType.Integer && root.Value<long>("role") is (int)global::root.User_Role.Owner or (int)global::root.User_Role.Direktor or (int)global::root.User_Role.Manager or (int)global::root.User_Role.Teacher or (int)global::root.User_Role.Student or (int)global::root.User_Role.Parent)
                    item["role"] = root["role"]!.DeepClone();
                // An out-of-range language is omitted here rather than clamped.
                if (root["language_id"]?.Type == JTokenType.Integer && root.Value<long>("language_id") is >= 0 and <= 1000)
                    item["language_id"] = root["language_id"]!.DeepClone();
            }
            else if (kind == "system")
            {
                // The platform is always "windows", whatever the input says.
                item["platform"] = "windows";
                // A version must be at most 40 characters and parse as System.Version; the parsed
                // form is stored, so "v1" is dropped.
                foreach (var key in new[] { "app_version", "os_version" })
                    if (root[key]?.Type == JTokenType.String && root.Value<string>(key) is { Length: <= 40 } text &&
                        Version.TryParse(text, out var parsed)) item[key] = parsed.ToString();
                // Only the exact round-trip "O" format is accepted, and the value is rewritten in
                // UTC, so any offset becomes +00:00.
                if (root["captured_at"]?.Type == JTokenType.String &&
                    root.Value<string>("captured_at") is { Length: <= 40 } timestamp &&
                    DateTimeOffset.TryParseExact(timestamp, "O", CultureInfo.InvariantCulture, DateTimeStyles.None, out var moment))
                    item["captured_at"] = moment.ToUniversalTime().ToString("O");
            }
            return item.ToString(Formatting.Indented);
        }
        catch { return "{}"; }
    }
}
