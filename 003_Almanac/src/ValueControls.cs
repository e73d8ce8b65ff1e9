/*
 * Builds the date, time and number input controls used for form fields, each set to the given
 * language, and reads any supported control back as a string value. Number boxes carry hidden
 * metadata that decides how their text is checked and converted. The API client part keeps Google
 * sign-in state and one stored write per scope that can be sent again. Both the request overloads
 * and credential building attach the Google token and session only when the username matches the
 * signed-in Google user. Every access to the stored writes happens under one lock.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Runtime.CompilerServices;
using Windows.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using TranslateX;

namespace Almanac
{
    static class ValueControls
    {
        /// <summary>
        /// Integer picks the output format. InvalidOriginal holds an incoming value that failed
        /// wire-decimal parsing, so leaving that text unchanged is rejected on read. Currency is
        /// passed on to AlmanacAmount.
        /// </summary>
        sealed record NumberInput(bool Integer, string? InvalidOriginal, string? Currency);
        /// <summary>
        /// The weak table attaches metadata to a TextBox without keeping the box alive. Only boxes
        /// made by Number have an entry, and that entry is how TextValue and Set tell number boxes
        /// from plain text boxes.
        /// </summary>
        static readonly ConditionalWeakTable<TextBox, NumberInput> Numbers = new();

        /// <summary>
        /// readOnly disables the picker rather than making it read-only. The Gregorian calendar is
        /// set whatever the language's default calendar is.
        /// </summary>
        internal static CalendarDatePicker Date(
            string value,
            LanguageX language,
            string label = null,
            bool readOnly = false)
        {
            CalendarDatePicker picker = new()
            {
                Header = label,
                Language = AlmanacValues.LanguageTag(language),
                CalendarIdentifier = CalendarIdentifiers.Gregorian,
                PlaceholderText = KindergartenService.Translate("Избери датум", language),
                Date = AlmanacValues.PickerDate(value),
                IsEnabled = !readOnly,
                HorizontalAlignment = HorizontalAlignment.Stretch
            };
            return picker;
        }

        /// <summary>
        /// The clock is fixed to 24 hours for every language. The stored string is converted by
        /// PickerTime.
        /// </summary>
        internal static TimePicker Time(
            string value,
            LanguageX language,
            string label = null)
        {
            TimePicker picker = new()
            {
                Header = label,
                Language = AlmanacValues.LanguageTag(language),
                ClockIdentifier = "24HourClock",
                SelectedTime = AlmanacValues.PickerTime(value),
                HorizontalAlignment = HorizontalAlignment.Stretch
            };
            return picker;
        }

        /// <summary>
        /// The box shows the value in the language's input format. The decimal placeholder is zero
        /// formatted with "0.00" in the language's culture, so it uses that culture's decimal
        /// separator.
        /// </summary>
        internal static TextBox Number(
            string value,
            bool integer,
            LanguageX language,
            string label = null,
            bool readOnly = false,
            string currency = null)
        {
            TextBox text = new()
            {
                Header = label,
                Text = AlmanacValues.InputNumber(value, language),
                IsReadOnly = readOnly,
                PlaceholderText = integer
                    ? "0"
                    : 0m.ToString("0.00", AlmanacValues.Culture(language)),
                MaxLength = 64
            };
            if (currency is not null)
            {
                _ = AlmanacValues.CurrencyCode(currency);
            }
            // An empty value or a valid wire decimal stores null, so no text can match it later.
            // Any other non-empty value is kept as InvalidOriginal. Add throws if the box is
            // already registered, which cannot happen here because the box is new.
            Numbers.Add(
                text,
                new NumberInput(
                    integer,
                    value is not "" &&
                        !AlmanacValues.TryWireDecimal(value, out _)
                        ? value
                        : null,
                    currency));
            return text;
        }

        /// <summary>
        /// The control's type decides the result: picker date or time in wire form, the combo's
        /// identity value, a button's Tag, the checked state as "yes" or "no", or box text. An
        /// unchecked or indeterminate CheckBox gives "no", and any other control type gives an
        /// empty string.
        /// </summary>
        internal static string Value(FrameworkElement control, LanguageX language)
        {
            return control switch
            {
                CalendarDatePicker picker => AlmanacValues.WireDate(picker.Date),
                TimePicker picker => AlmanacValues.WireTime(picker.SelectedTime),
                ComboBox combo => IdentitySelection.Value(combo),
                Button button => button.Tag?.ToString() ?? "",
                TextBox text => TextValue(text),
                CheckBox check => check.IsChecked == true ? "yes" : "no",
                _ => ""
            };
        }

        /// <summary>
        /// A box's trimmed text, or null when it is empty.
        /// </summary>
        internal static string? NullableText(TextBox text) => text.Text.Trim() is { Length: > 0 } value ? value : null;

        /// <summary>
        /// Plain boxes and empty number boxes return the trimmed text, so a blank number field
        /// reads as "". Otherwise the text must parse as an input decimal and must differ from the
        /// stored invalid original. If not, an AlmanacValueException with uncertain false is
        /// thrown.
        /// </summary>
        static string TextValue(TextBox text)
        {
            string value = text.Text.Trim();
            if (!Numbers.TryGetValue(
                    text,
                    out NumberInput? number) || value == "")
            {
                return value;
            }
            if (value == number.InvalidOriginal ||
                !AlmanacValues.TryInputDecimal(value, out decimal parsed))
            {
                throw new AlmanacValueException(uncertain: false);
            }
            // Integer boxes format the parsed value through WireNumber. Other number boxes go
            // through AlmanacAmount with the box's currency.
            return number.Integer
                ? AlmanacValues.WireNumber(parsed, true)
                : new AlmanacAmount(parsed, number.Currency).WireValue;
        }

        /// <summary>
        /// Unregistered boxes get the wire string as-is. Number boxes keep their Integer and
        /// Currency settings, recompute InvalidOriginal from the new wire value, and then show it
        /// in the input format.
        /// </summary>
        internal static void Set(
            TextBox text,
            string wire,
            LanguageX language)
        {
            if (!Numbers.TryGetValue(
                    text,
                    out NumberInput? number))
            {
                text.Text = wire;
                return;
            }
            // The old entry is removed first because ConditionalWeakTable.Add throws on a key that
            // already exists.
            _ = Numbers.Remove(text);
            Numbers.Add(
                text,
                new NumberInput(
                    number.Integer,
                    wire is not "" &&
                        !AlmanacValues.TryWireDecimal(
                            wire,
                            out _)
                        ? wire
                        : null,
                    number.Currency));
            text.Text = AlmanacValues.InputNumber(wire, language);
        }

        /// <summary>
        /// Applies the same language tag and Gregorian calendar as Date to a picker that already
        /// exists.
        /// </summary>
        internal static void Apply(CalendarDatePicker picker, LanguageX language)
        {
            picker.Language = AlmanacValues.LanguageTag(language);
            picker.CalendarIdentifier = CalendarIdentifiers.Gregorian;
        }
    }

    static partial class AlmanacApiClient
    {
        const string DefaultEndpoint =
            "https://commands.example:50443/api/commands";
        /// <summary>
        /// Guards Replays. Every read and write of the dictionary below takes this lock.
        /// </summary>
        static readonly object ReplayGate = new();
        /// <summary>
        /// Keyed by scope, so each scope holds at most one stored write.
        /// </summary>
        static readonly Dictionary<string, Replay> Replays = [];
        /// <summary>
        /// One shared client for all requests. Redirect responses are returned rather than
        /// followed, and a request fails after 75 seconds.
        /// </summary>
        static readonly HttpClient Http = new(
            new HttpClientHandler { AllowAutoRedirect = false }) {
            Timeout = TimeSpan.FromSeconds(75)
        };
        /// <summary>
        /// Generated once per process, so it changes on every run of the app.
        /// </summary>
        static readonly Guid ClientSessionId = Guid.NewGuid();
        /// <summary>
        /// The token, username and session are applied to requests only when the request's username
        /// equals GoogleUsername. ClearGoogle resets all three.
        /// </summary>
        static string GoogleToken;
        static string GoogleUsername;
        static string GoogleSession;

        /// <summary>
        /// Lease and RequestId tie a stored write to one WriteRecovery entry. MessageId is reused
        /// when the write is resent under its old identity.
        /// </summary>
        sealed record Replay(
            string RequestId,
            string Operation,
            Newtonsoft.Json.Linq.JObject Payload,
            Guid MessageId,
            string Lease);

        /// <summary>
        /// True only when the entry is marked replay-safe and the stored write for the scope has
        /// the same request id and the same lease.
        /// </summary>
        internal static bool CanReplay(
            string scope,
            WriteRecovery.Entry entry)
        {
            lock (ReplayGate)
            {
                return entry.ReplaySafe &&
                    Replays.TryGetValue(scope, out Replay? replay) &&
                    replay.RequestId == entry.RequestId &&
                    replay.Lease == entry.Lease;
            }
        }

        /// <summary>
        /// Checks run in a fixed order before anything is sent: find the stored write, check the
        /// role against its action, check the institution, confirm it still matches the pending
        /// entry, then, for a teacher's portal save, read the portal again. The resend goes through
        /// the user overload with mutation false.
        /// </summary>
        internal static async System.Threading.Tasks.Task
            <Newtonsoft.Json.Linq.JObject> ReplayAsync(
            root.User user,
            root.User_Connection school,
            string scope,
            WriteRecovery.Entry entry)
        {
            Replay replay;
            lock (ReplayGate)
            {
                // A missing entry, for example after ClearGoogle emptied the table, throws an
                // uncertain-write exception instead of sending.
                replay = Replays.GetValueOrDefault(scope) ??
                    throw new AlmanacUncertainWriteException(
                        "Исходот од запишувањето е неизвесен. Отворете " +
                        "„Незавршени барања“. Освежување само по себе " +
                        "не докажува дали запишувањето завршило.",
                        null);
            }
            // The role is checked against the payload's action, and a missing action is checked as
            // an empty string.
            if (!DesktopAccessPolicy.CanReplay(
                    school.Role,
                    (string?)replay.Payload["action"] ?? ""))
            {
                throw new DesktopAccessException();
            }
            AlmanacIdentityContract.RequireSameInstitution(
                (string?)replay.Payload["companyGuid"],
                school.Company_ID);
            // The scope is recomputed from the username, operation and payload. A payload or
            // operation that no longer yields the same scope cannot be sent under it.
            if (!CanReplay(scope, entry) ||
                !WriteRecovery.PendingMatches(scope, entry) ||
                WriteRecovery.Scope(
                    user.Username,
                    replay.Operation,
                    replay.Payload) != scope)
            {
                throw new AlmanacUncertainWriteException(
                    "Има незавршено барање за овој опфат. " +
                    "Нов ID или изменета содржина не може да го замени.",
                    null);
            }
            // For a teacher's portal save, the portal is read again for the payload's date.
            // RequireTarget then checks that result against the payload before the save is resent.
            if ((string?)replay.Payload["action"] == "portal_save" &&
                school.Role == DesktopAccessPolicy.KindergartenTeacher)
            {
                Newtonsoft.Json.Linq.JObject requested =
                    new()
                    {
                        ["date"] = replay.Payload["date"]?.DeepClone()
                    };
                KindergartenDailyScope.RequireTarget(
                    await new KindergartenService(user, school)
                        .PortalAsync("portal", requested),
                    replay.Payload);
            }
            // If any listed contract handles the payload, the resend gets a new message id.
            // Otherwise it reuses the stored one. The check stops at the first contract that
            // returns true.
            Guid replayId = CenterIdentityContract.Handles(replay.Payload) ||
                CenterStaffWriteContract.Handles(replay.Payload) ||
                CenterFamilyContracts.Handles(replay.Payload) ||
                CenterActivityContract.Handles(replay.Payload) ||
                CenterSafetyContract.Handles(replay.Payload) ||
                CenterResourceContract.Handles(replay.Payload) ||
                CenterScheduleContract.Handles(replay.Payload) ||
                CenterMakeupContract.Handles(replay.Payload) ||
                CenterBulkAttendanceContract.Handles(replay.Payload) ||
                CenterVisitContract.Handles(replay.Payload) ||
                CenterFinanceLocationContract.Handles(replay.Payload) ||
                CenterFinanceContract.Handles(replay.Payload) ||
                CenterPayerContract.Handles(replay.Payload) ||
                CenterPricingContract.Handles(replay.Payload) ||
                CenterSessionContract.Handles(replay.Payload) ||
                CenterNoticeContract.Handles(replay.Payload)
                    ? Guid.NewGuid()
                    : replay.MessageId;
            // Sending a deep copy leaves the stored payload unchanged by anything done to the data
            // while it is sent.
            return await SendAsync(
                user,
                replay.Operation,
                (Newtonsoft.Json.Linq.JObject)
                    replay.Payload.DeepClone(),
                replayId,
                false);
        }

        /// <summary>
        /// The entry is removed only if its lease matches the ticket's lease. A newer write stored
        /// under the same scope with another lease stays in place.
        /// </summary>
        static void ForgetReplay(WriteRecovery.Ticket ticket)
        {
            lock (ReplayGate)
            {
                if (Replays.TryGetValue(ticket.Scope, out Replay? replay) &&
                    replay.Lease == ticket.Entry.Lease)
                {
                    _ = Replays.Remove(ticket.Scope);
                }
            }
        }

        internal static event Action<Newtonsoft.Json.Linq.JObject>
            FeedbackReceived;

        internal static Newtonsoft.Json.Linq.JObject LastFeedback { get; private set; }

        /// <summary>
        /// True with either a live token or a session restored without a token.
        /// </summary>
        internal static bool IsGoogle => GoogleToken is not null || GoogleSession is not null;

        /// <summary>
        /// The user id is checked and a username is required before any field changes, so a
        /// mismatched profile leaves the user untouched. Fields missing from the profile become
        /// null.
        /// </summary>
        internal static void ApplySavedProfile(
            root.User user,
            Newtonsoft.Json.Linq.JObject profile)
        {
            if ((int?)profile["userId"] != user.ID)
            {
                throw new System.IO.InvalidDataException(
                    "Серверскиот одговор не е компатибилен.");
            }
            string oldUsername = user.Username;
            string username = (string?)profile["username"] ??
                throw new System.IO.InvalidDataException(
                    "Серверскиот одговор не е компатибилен.");
            user.Username = username;
            user.Name = (string?)profile["name"];
            user.Surname = (string?)profile["surname"];
            user.EMail = (string?)profile["email"];
            user.Phone = (string?)profile["phone"];
            user.Address = (string?)profile["address"];
            user.City = (string?)profile["city"];
            user.Country = (string?)profile["country"];
            user.PID = (string?)profile["pid"];
            user.Language_ID = (int?)profile["languageId"];
            user.Image_Data =
                (string?)profile["profilePicture"];
            // If the username did not change, the remembered credentials are left as they are.
            if (oldUsername == username)
            {
                return;
            }
            // After a rename, the Google username and both remembered logins are moved to the new
            // name. This happens only where they pointed at the old name.
            if (GoogleUsername == oldUsername)
            {
                GoogleUsername = username;
            }
            (string Username, string Password)? remembered =
                RememberedLogin.Read();
            if (remembered is (var rememberedUsername, var rememberedPassword) &&
                rememberedUsername == oldUsername)
            {
                RememberedLogin.Save(username, rememberedPassword);
            }
            (string Username, string Token)? rememberedGoogle =
                RememberedGoogleSession.Read();
            if (rememberedGoogle is (var sessionUsername, var sessionToken) &&
                sessionUsername == oldUsername)
            {
                RememberedGoogleSession.Save(username, sessionToken);
            }
        }

        internal static string CurrentGoogleToken => GoogleToken;

        /// <summary>
        /// Clears everything tied to the session: Google credentials, the last feedback, every
        /// stored write and the desktop release state.
        /// </summary>
        internal static void ClearGoogle()
        {
            GoogleToken = null;
            GoogleUsername = null;
            GoogleSession = null;
            LastFeedback = null;
            lock (ReplayGate)
            {
                Replays.Clear();
            }
            DesktopRelease.Clear();
        }

        /// <summary>
        /// ClearGoogle runs first, so stored writes are dropped. The token stays null, and only the
        /// username and session are set.
        /// </summary>
        internal static void RestoreGoogle(string username, string session)
        {
            ClearGoogle();
            GoogleUsername = username;
            GoogleSession = session;
        }

        /// <summary>
        /// Google fields are included only for the signed-in Google username. Every other username
        /// gets nulls for both.
        /// </summary>
        internal static object Authentication(string username, string password)
        {
            return new
            {
                username,
                password,
                googleToken = username == GoogleUsername ? GoogleToken : null,
                authSession = username == GoogleUsername ? GoogleSession : null
            };
        }

        /// <summary>
        /// Requires a live token. The session is created through the string overload with an empty
        /// password, and the server must confirm rememberUntilSignOut. The returned username must
        /// match ordinally.
        /// </summary>
        internal static async System.Threading.Tasks.Task
            RememberGoogleAsync()
        {
            if (GoogleToken is null || string.IsNullOrWhiteSpace(GoogleUsername))
            {
                throw new InvalidOperationException("Потребна е најава.");
            }
            Newtonsoft.Json.Linq.JToken response = await SendAsync(
                GoogleUsername,
                "",
                "almanac.web-session.create",
                new { remember = true });
            if ((bool?)response["rememberUntilSignOut"] != true)
            {
                throw new InvalidOperationException(
                    "Потребно е ажурирање на серверот за запаметена Google " +
                    "најава.");
            }
            string username = (string?)response["username"] ??
                throw new System.IO.InvalidDataException(
                    "Потребна е најава.");
            string session = (string?)response["token"] ??
                throw new System.IO.InvalidDataException(
                    "Потребна е најава.");
            if (!string.Equals(
                    username,
                    GoogleUsername,
                    StringComparison.Ordinal))
            {
                throw new System.IO.InvalidDataException(
                    "Google сметката е променета. Најавете се повторно.");
            }
            // The order matters: the session is saved, then RestoreGoogle drops the token and
            // keeps only the session, then the password login and the browser login are forgotten.
            RememberedGoogleSession.Save(username, session);
            RestoreGoogle(username, session);
            RememberedLogin.Clear();
            GoogleBrowserLogin.Forget();
        }

        /// <summary>
        /// The server revoke is attempted only when there is a session. An expired-session error is
        /// ignored, but any other exception propagates before the local state below is cleared.
        /// </summary>
        internal static async System.Threading.Tasks.Task SignOutAsync(
            root.User user)
        {
            if (GoogleSession is not null)
            {
                try
                {
                    _ = await SendAsync(
                        user,
                        "almanac.web-session.revoke",
                        new { });
                }
                catch (AlmanacApiException exception)
                    when (exception.Code == "almanac-session-expired")
                {
                }
            }
            RememberedGoogleSession.Clear();
            RememberedLogin.Clear();
            GoogleBrowserLogin.Forget();
            ClearGoogle();
        }

        /// <summary>
        /// State is cleared before the call, so a failed login leaves no Google credentials behind.
        /// The token is stored only after success. link chooses linking over login, and the
        /// username comes from the response, which can be null.
        /// </summary>
        internal static async System.Threading.Tasks.Task<Newtonsoft.Json.Linq.JObject>
            GoogleLoginAsync(
                string token,
                string nonce,
                string username = "",
                string password = "",
                bool link = false)
        {
            ClearGoogle();
            Newtonsoft.Json.Linq.JObject feedback = await
                SendCoreAsync(
                    username,
                    password,
                    link ? "user.google.link" : "user.google.login",
                    new { nonce },
                    null,
                    token);
            GoogleToken = token;
            GoogleUsername = (string?)feedback["username"];
            return feedback;
        }

        /// <summary>
        /// Google credentials are attached only when the username matches GoogleUsername, and
        /// reconcileRead is passed through.
        /// </summary>
        public static async System.Threading.Tasks.Task
            <Newtonsoft.Json.Linq.JObject> SendAsync(
            string username,
            string password,
            string operation,
            object data,
            Guid? messageId = null,
            bool reconcileRead = true)
        {
            return await SendCoreAsync(
                username,
                password,
                operation,
                data,
                messageId,
                username == GoogleUsername ? GoogleToken : null,
                username == GoogleUsername ? GoogleSession : null,
                reconcileRead);
        }

        /// <summary>
        /// Round-trips the object through JSON and drops null members. For example, new { a = 1, b
        /// = (string)null } becomes {"a":1}.
        /// </summary>
        public static Newtonsoft.Json.Linq.JObject Fields(object data)
        {
            return Newtonsoft.Json.Linq.JObject.Parse(
                Newtonsoft.Json.JsonConvert.SerializeObject(
                    data,
                    new Newtonsoft.Json.JsonSerializerSettings
                    {
                        NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                    }));
        }

        /// <summary>
        /// Also passes the user id and the optional send and acknowledge hooks. mutation defaults
        /// to true.
        /// </summary>
        public static System.Threading.Tasks.Task
            <Newtonsoft.Json.Linq.JObject> SendAsync(
            root.User user,
            string operation,
            object data,
            Guid? messageId = null,
            bool mutation = true,
            Func<Guid, Newtonsoft.Json.Linq.JObject, System.Threading.Tasks.Task>
                beforeAcknowledge = null,
            Func<System.Threading.Tasks.Task> beforeSend = null)
        {
            return SendCoreAsync(
                user.Username,
                user.Password,
                operation,
                data,
                messageId,
                user.Username == GoogleUsername ? GoogleToken : null,
                user.Username == GoogleUsername ? GoogleSession : null,
                mutation,
                user.ID,
                beforeAcknowledge,
                beforeSend);
        }
    }

    /// <summary>
    /// Code is matched by callers, as SignOutAsync does with "almanac-session-expired". Uncertain
    /// marks a failure whose outcome is not known.
    /// </summary>
    class AlmanacApiException : InvalidOperationException
    {
        public AlmanacApiException(
            string code,
            string message,
            bool uncertain = false)
            : base(message)
        {
            Code = code;
            Uncertain = uncertain;
        }

        public string Code { get; }

        public bool Uncertain { get; }
    }
}
