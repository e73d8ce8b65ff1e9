/*
 * Validates the values of outgoing requests for three operations and converts dates, times and
 * numbers between wire, picker and display forms. ValidateRequest checks top-level properties and
 * a nested "fields" object by normalized name against the date, time and decimal name sets, then
 * rejects ranges whose end precedes their start. AlmanacValues holds the parse and format helpers
 * and a clock that follows the latest server timestamp. Any bad value throws
 * AlmanacValueException, which carries one user-facing message.
 */
using Newtonsoft.Json.Linq;
using System.Diagnostics;
using System.Globalization;
using TranslateX;

namespace Almanac;

internal static class AlmanacValueContract
{
   /// <summary>
   /// Entries have no underscores because lookups go through Key, so "start_date" and "StartDate"
   /// both match "startdate".
   /// </summary>
   private static readonly HashSet<string> Dates = new(StringComparer.OrdinalIgnoreCase)
   {
      "date","birthdate","startdate","enddate","duedate","transferdate","entrydate","bookopened","bookclosed","certifieddate","admissiondate","withdrawaldate","authorizationdate","handoverdate","applicationdate","parentmeetingdate","certificatedate","signeddate","expires","licenceexpiry","employmentstart","employmentend","founderapprovaldate","mandatestart","mandateend","retirementdate","programdate","reportdate","effectivedate","pauseuntil","lastday","eventdate","expiresat"
   };
   private static readonly HashSet<string> Times = new(StringComparer.OrdinalIgnoreCase) {"arrivaltime","departuretime","sleepstart","sleepend","starttime","endtime"};
   private static readonly HashSet<string> Decimals = new(StringComparer.OrdinalIgnoreCase) {"amount","settlement","refund","programmehours","weeklyhours","gradevalue","totalcharges","totalpayments","balance","grade"};
   private static string Key(string value) => value.Replace("_", "", StringComparison.Ordinal);

   internal static void ValidateRequest(string operation, JObject request)
   {
      // Any other operation is sent without value checks.
      if (operation is not ("almanac.kindergarten" or "almanac.school.data" or "almanac.portal.save")) return;
      ValidateFields(request);
      if (request["fields"] is JObject fields)
      {
         ValidateFields(fields);
         // Range compares the two dates only when both parse, so a missing or empty bound is
         // accepted.
         Range(fields, "start_date", "end_date");
      }
      if (operation == "almanac.kindergarten" && request.Value<string>("action") == "period_save")
      {
         foreach (var name in new[] {"start", "end"})
            if (request[name] is {Type: JTokenType.String} && request.Value<string>(name) is {Length: > 0} value && !AlmanacValues.TryWireDate(value, out _)) throw new AlmanacValueException();
         Range(request, "start", "end");
      }
   }

   private static void ValidateFields(JObject fields)
   {
      foreach (var property in fields.Properties())
      {
         var value = property.Value;
         // A null or an empty string counts as no value, and every check below is skipped for it.
         if (value.Type == JTokenType.Null || value.Type == JTokenType.String && value.Value<string>() == "") continue;
         var key = Key(property.Name);
         // Scalars are rendered with the invariant culture, so the JSON number 12.5 becomes "12.5"
         // whatever the thread culture is.
         var text = value is JValue scalar ? scalar.ToString(CultureInfo.InvariantCulture) : value.ToString();
         // Dates and times must be JSON strings, while decimals may be numbers or strings because
         // only their text is tested.
         if (Dates.Contains(key) && (value.Type != JTokenType.String || !AlmanacValues.TryWireDate(text, out _))) throw new AlmanacValueException();
         if (Times.Contains(key) && (value.Type != JTokenType.String || !AlmanacValues.TryWireTime(text, out _))) throw new AlmanacValueException();
         if (Decimals.Contains(key) && !AlmanacValues.TryWireDecimal(text, out _)) throw new AlmanacValueException();
         // CurrencyCode throws unless the text is exactly three uppercase ASCII letters, and its
         // return value is not used.
         if (key.Equals("currency", StringComparison.OrdinalIgnoreCase) || key.Equals("currencycode", StringComparison.OrdinalIgnoreCase)) AlmanacValues.CurrencyCode(text);
      }
   }

   internal static void Range(JObject fields, string start, string end)
   {
      // Field picks the first property whose normalized name matches.
      string? Field(string name) => fields.Properties().FirstOrDefault(p => Key(p.Name).Equals(Key(name), StringComparison.OrdinalIgnoreCase))?.Value.Value<string>();
      if (AlmanacValues.TryWireDate(Field(start), out var left) && AlmanacValues.TryWireDate(Field(end), out var right) && right < left) throw new AlmanacValueException();
   }

   /// <summary>
   /// The date check runs first, and a date-time value is shown as its date only. A value that
   /// passes neither the date nor the number check is returned unchanged.
   /// </summary>
   internal static string DisplayField(string key, string value, LanguageX language, string? type = null) => (type == "date" || Dates.Contains(Key(key))) && AlmanacValues.TryCalendarDate(value, out var d) ? AlmanacValues.DisplayDate(d, language) : (type is "number" or "decimal" || Decimals.Contains(Key(key))) && AlmanacValues.TryWireDecimal(value, out var number) ? AlmanacValues.DisplayAmount(number, null, language) : value;
}

internal static partial class AlmanacValues
{
   internal const string AdmissionCurrency = "MKD";
   /// <summary>
   /// If the IANA id is unknown on the host, the Windows zone id is used instead.
   /// </summary>
   private static readonly Lazy<TimeZoneInfo> Zone = new(() => TimeZoneInfo.TryFindSystemTimeZoneById("Europe/Skopje", out var zone) ? zone : TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time"));
   /// <summary>
   /// Holds one read-only culture per language.
   /// </summary>
   private static readonly System.Collections.Concurrent.ConcurrentDictionary<LanguageX, CultureInfo> Cultures = new();
   private readonly static object ClockGate = new();
   /// <summary>
   /// The server time, the stopwatch tick when it arrived and the start of the request it came from
   /// are read and written only under ClockGate.
   /// </summary>
   private static DateTimeOffset? _serverUtc;
   private static long _receivedAt, _latestRequest;

   /// <summary>
   /// Server time is advanced by the monotonic elapsed time since receipt. The machine clock is
   /// used only until a server timestamp has been observed.
   /// </summary>
   internal static DateTimeOffset UtcNow { get { lock (ClockGate) return _serverUtc is {} server ? server + Stopwatch.GetElapsedTime(_receivedAt) : DateTimeOffset.UtcNow; } }
   internal static void ObserveServerTime(string timestamp, long requestStarted)
   {
      if (!TryInstant(timestamp, out var serverTime)) return;
      // A response to an older request cannot replace time taken from a newer one. An equal start
      // timestamp still updates the clock.
      lock (ClockGate) { if (requestStarted < _latestRequest) return; _latestRequest = requestStarted; _serverUtc = serverTime; _receivedAt = Stopwatch.GetTimestamp(); }
   }
   internal static DateTimeOffset BusinessNow => TimeZoneInfo.ConvertTime(UtcNow, Zone.Value);
   /// <summary>
   /// This is the calendar date in the business zone, not in the machine's local zone.
   /// </summary>
   internal static DateOnly Today => DateOnly.FromDateTime(BusinessNow.DateTime);
   internal static DateTime TodayDateTime => Today.ToDateTime(TimeOnly.MinValue);
   internal static DateTimeOffset TodayForPicker => ForPicker(Today);
   internal static string LanguageTag(LanguageX language) => language switch {LanguageX.Angliski => "en-GB", LanguageX.Albanski => "sq-AL", LanguageX.Romanski => "ro-RO", LanguageX.Turski => "tr-TR", LanguageX.Germanski => "de-DE", LanguageX.Francuski => "fr-FR", LanguageX.Italijanski => "it-IT", LanguageX.Ruski => "ru-RU", LanguageX.Spanski => "es-ES", LanguageX.Srpski => "sr-Cyrl-RS", LanguageX.Grcki => "el-GR", LanguageX.Kineski => "zh-CN", LanguageX.Arapski => "ar-EG", _ => "mk-MK"};
   /// <summary>
   /// Clones the culture and forces a Gregorian calendar, so dates never render in a culture's
   /// default alternative calendar. The copy is made read-only because the cached instance is
   /// shared.
   /// </summary>
   internal static CultureInfo Culture(LanguageX language) => Cultures.GetOrAdd(language, lang => { var c = (CultureInfo)CultureInfo.GetCultureInfo(LanguageTag(lang)).Clone(); c.DateTimeFormat.Calendar = new GregorianCalendar(); return CultureInfo.ReadOnly(c); });
   internal static string WireDate(DateOnly date) => date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
   internal static string WireDate(DateTimeOffset date) => WireDate(DateOnly.FromDateTime(date.DateTime));
   internal static string WireDate(DateTimeOffset? date) => date is {} d ? WireDate(d) : "";
   internal static bool TryWireDate(string? text, out DateOnly date) => DateOnly.TryParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out date);
   internal static bool TryCalendarDate(string? text, out DateOnly date)
   {
      if (TryWireDate(text, out date)) return true;
      // A full instant yields the date as written in its first ten characters, without shifting it
      // to UTC or the business zone.
      return text is {Length: > 10} && TryInstant(text, out _) && TryWireDate(text[..10], out date);
   }
   /// <summary>
   /// Noon with the local offset keeps the same calendar day under any conversion within twelve
   /// hours either way.
   /// </summary>
   internal static DateTimeOffset ForPicker(DateOnly date) { var local = date.ToDateTime(new TimeOnly(12, 0)); return new(local, TimeZoneInfo.Local.GetUtcOffset(local)); }
   internal static DateTimeOffset? PickerDate(string? text) => string.IsNullOrWhiteSpace(text) ? null : TryCalendarDate(text, out var date) ? ForPicker(date) : throw new AlmanacValueException();
   /// <summary>
   /// Wire form is tried first, then the language's short date pattern, then two fixed patterns.
   /// </summary>
   internal static bool TryInputDate(string? text, LanguageX language, out DateOnly date) => TryWireDate(text, out date) || DateOnly.TryParseExact(text, [Culture(language).DateTimeFormat.ShortDatePattern, "dd.MM.yyyy", "yyyyMMdd"], Culture(language), DateTimeStyles.None, out date);
   internal static bool TryWireTime(string? text, out TimeOnly time) => TimeOnly.TryParseExact(text, "HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, out time);
   internal static TimeSpan? PickerTime(string? text) => string.IsNullOrWhiteSpace(text) ? null : TryWireTime(text, out var time) ? time.ToTimeSpan() : throw new AlmanacValueException();
   /// <summary>
   /// Negative times, times of 24 hours or more, and times with seconds throw, so 08:30:15 is
   /// rejected while 08:30 gives "08:30".
   /// </summary>
   internal static string WireTime(TimeSpan? time) => !time.HasValue ? "" : time.Value < TimeSpan.Zero || time.Value >= TimeSpan.FromDays(1) || time.Value.Ticks % TimeSpan.TicksPerMinute != 0 ? throw new AlmanacValueException() : time.Value.ToString("hh\\:mm", CultureInfo.InvariantCulture);
   private static string InputDigits(string text)
   {
      var builder = new System.Text.StringBuilder();
      foreach (var c in text.Trim())
      {
         var digit = CharUnicodeInfo.GetDecimalDigitValue(c);
         // Any Unicode decimal digit becomes ASCII, and a comma or the Arabic decimal separator
         // becomes '.', so "١٢,٥" turns into "12.5".
         builder.Append(digit >= 0 ? (char)('0' + digit) : (c is ',' or '\u066B' ? '.' : c));
      }
      return builder.ToString();
   }
   internal static bool TryInputDecimal(string? text, out decimal value)
   {
      var canonical = InputDigits(text ?? "");
      value = 0;
      // Input may have a leading '+', or forms such as "5." and ".5". Thousands separators fail,
      // since "1.234,5" becomes "1.234.5".
      return System.Text.RegularExpressions.Regex.IsMatch(canonical, "^[+-]?(?:[0-9]+(?:\\.[0-9]*)?|\\.[0-9]+)$") && TryExactDecimal(canonical, out value);
   }
   internal static bool TryWireDecimal(string? text, out decimal value)
   {
      value = 0;
      // Wire form is strict: an optional minus, digits, and an optional point with at least one
      // digit after it.
      return text is not null && System.Text.RegularExpressions.Regex.IsMatch(text, "^-?[0-9]+(?:\\.[0-9]+)?$") && TryExactDecimal(text, out value);
   }
   private static bool TryExactDecimal(string text, out decimal value)
   {
      static string Canonical(string source)
      {
         var negative = source.StartsWith('-');
         var parts = source.TrimStart('+', '-').Split('.');
         var whole = parts[0].TrimStart('0');
         if (whole == "") whole = "0";
         var fraction = parts.Length > 1 ? parts[1].TrimEnd('0') : "";
         // Canonical drops leading and trailing zeros and the sign of zero, so "-00.50" gives
         // "-0.5" and "-0.0" gives "0".
         return (negative && (whole != "0" || fraction != "") ? "-" : "") + whole + (fraction == "" ? "" : "." + fraction);
      }
      if (!decimal.TryParse(text, NumberStyles.AllowLeadingSign | NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out value)) return false;
      // A text that parses but loses digits, such as one with more fractional digits than decimal
      // can hold, ends in a different canonical form and is rejected.
      return Canonical(text) == Canonical(WireNumber(value));
   }
   internal static string WireNumber(decimal number, bool integer = false)
   {
      // In integer mode the value must be whole and lie within the long range.
      if (integer && (decimal.Truncate(number) != number || number < long.MinValue || number > long.MaxValue)) throw new AlmanacValueException();
      // The format uses no exponent and drops trailing zeros, so 1.50m gives "1.5".
      return number.ToString(integer ? "0" : "0.############################", CultureInfo.InvariantCulture);
   }
   /// <summary>
   /// Text that is not a valid wire decimal is returned as is.
   /// </summary>
   internal static string? InputNumber(string? wire, LanguageX language) => TryWireDecimal(wire, out var value) ? value.ToString("0.############################", Culture(language)) : wire;
   /// <summary>
   /// The text must start with an ISO date and time. A missing offset is read as UTC, and the
   /// result is normalized to UTC.
   /// </summary>
   internal static bool TryInstant(string? text, out DateTimeOffset instant) { instant = default; return text != null && System.Text.RegularExpressions.Regex.IsMatch(text, "^[0-9]{4}-[0-9]{2}-[0-9]{2}[T ][0-9]{2}:[0-9]{2}:[0-9]{2}") && DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out instant); }
   /// <summary>
   /// Shown in the business zone with the culture's short date and time.
   /// </summary>
   internal static string? DisplayInstant(string? text, LanguageX language) => !TryInstant(text, out var instant) ? text : TimeZoneInfo.ConvertTime(instant, Zone.Value).ToString("g", Culture(language));
   internal static string DisplayDate(DateOnly date, LanguageX language) => date.ToString("d", Culture(language));
   internal static string CurrencyCode(string text) => System.Text.RegularExpressions.Regex.IsMatch(text, "^[A-Z]{3}$") ? text : throw new AlmanacValueException();
   internal static string DisplayAmount(decimal amount, string? declaredCurrency, LanguageX language)
   {
      // A malformed declared currency throws instead of being displayed.
      return amount.ToString("0.############################", Culture(language)) + (string.IsNullOrEmpty(declaredCurrency) ? "" : " " + CurrencyCode(declaredCurrency));
   }
}

internal readonly record struct AlmanacAmount(decimal Value, string? DeclaredCurrency)
{
	internal string WireValue
	{
	// The currency is validated even though only the number is returned.
	get { if (DeclaredCurrency is not null) AlmanacValues.CurrencyCode(DeclaredCurrency); return AlmanacValues.WireNumber(Value); }
	}
}

/// <summary>
/// The error code and the uncertain flag are passed to the base exception.
/// </summary>
internal sealed class AlmanacValueException(bool uncertain = false) : AlmanacApiException("client-value-invalid", MessageText, uncertain)
{
   internal const string MessageText = "Проверете ги датумот, времето, бројот или валутата. Броевите внесувајте ги без разделувачи за илјадници.";
}
