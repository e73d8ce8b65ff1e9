/*
 * Validates both sides of the center-pricing exchange: the outgoing query for each center_price
 * action and the server's JSON reply. It returns a new object built only from reply keys that
 * passed the checks. Validate is the entry point. It checks the query with ValidateInput, matches
 * the reply's identity and permission flags in Header, then routes save replies and nested status
 * receipts through Receipt, list replies through Item and Cursor, and options and get replies
 * through References and Item. Every rule goes through Check, which throws on the first failure,
 * and Validate turns any exception into one AlmanacContractException. InputAmount,
 * InputPackageUnits, InputFields and SameEditableFields apply the same field rules to user-entered
 * prices.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    /// <summary>
    /// Holds no mutable state: every member is static and the only fields are read-only key lists,
    /// so methods can be called in any order.
    /// </summary>
    internal static class CenterPricingContract
    {
        /// <summary>
        /// Read-only actions; together with center_price_save they form the whole set Handles
        /// accepts, and ValidateInput and Validate branch on these exact strings.
        /// </summary>
        internal static readonly string[] Reads =
        [
            "center_price_options",
            "center_price_page",
            "center_price_get",
            "center_price_status",
            "center_price_history"
        ];

        /// <summary>
        /// Exact editable field set of a price. Fields requires precisely these keys, plus periodId
        /// and periodName for reply items. SameEditableFields uses this list to cut a saved field
        /// set down to what a user can edit.
        /// </summary>
        private static readonly string[] FieldKeys =
        [
            "code",
            "name",
            "programId",
            "unit",
            "packageUnits",
            "currency",
            "free",
            "amount",
            "validFrom",
            "validUntil"
        ];

        /// <summary>
        /// True only for the five read actions and center_price_save; a missing action reads as
        /// null and matches none of them.
        /// </summary>
        internal static bool Handles(JObject q)
        {
            return Reads.Contains(q.Value<string>("action")) ||
                q.Value<string>("action") == "center_price_save";
        }

        /// <summary>
        /// Single failure point for all validation: a false condition throws at once, so later
        /// checks in a method run only after earlier ones passed.
        /// </summary>
        private static void Check(bool ok)
        {
            if (!ok)
            {
                throw new AlmanacValueException(false);
            }
        }

        /// <summary>
        /// Reads a required JSON integer and range-checks it. The default min of 1 keeps ids
        /// positive unless a caller passes 0. A missing key, a string such as "5" or a float such
        /// as 5.0 all fail the type check before the value is read.
        /// </summary>
        private static long N(
            JObject o,
            string k,
            long min = 1,
            long max = long.MaxValue)
        {
            Check(
                o[k]?.Type == JTokenType.Integer
            );
            long v = o.Value<long>(k);
            Check(v >= min && v <= max);
            return v;
        }

        /// <summary>
        /// Reads a required JSON string of at most max characters. Unless empty is true, a blank or
        /// whitespace-only value fails. The returned text is not trimmed.
        /// </summary>
        private static string S(
            JObject o,
            string k,
            int max,
            bool empty = false)
        {
            Check(o[k]?.Type == JTokenType.String);
            string s = o.Value<string>(k);
            Check(
                s.Length <= max &&
                (empty || !String.IsNullOrWhiteSpace(s))
            );
            return s;
        }

        /// <summary>
        /// Requires a real JSON boolean; the string "true" or the number 1 both fail.
        /// </summary>
        private static bool B(JObject o, string k)
        {
            Check(o[k]?.Type == JTokenType.Boolean);
            return o.Value<bool>(k);
        }

        /// <summary>
        /// Reads a date string of at most 10 characters that AlmanacValues.TryWireDate accepts.
        /// When empty is true, "" is also allowed and is returned unchanged.
        /// </summary>
        private static string Date(
            JObject o,
            string k,
            bool empty = false)
        {
            string s = S(o, k, 10, empty);
            Check(
                empty && s == "" ||
                AlmanacValues.TryWireDate(s, out _)
            );
            return s;
        }

        /// <summary>
        /// Accepts exactly 64 uppercase hexadecimal characters, the form Convert.ToHexString gives
        /// a SHA-256 hash in Receipt; lowercase hex fails.
        /// </summary>
        private static string Digest(JObject o, string k)
        {
            string s = S(o, k, 64);
            Check(
                Regex.IsMatch(
                    s,
                    "^[A-F0-9]{64}$",
                    RegexOptions.CultureInvariant
                )
            );
            return s;
        }

        /// <summary>
        /// Reads requestId and requires the canonical lowercase hyphenated GUID form. TryParseExact
        /// with "D" accepts uppercase hex, but the round-trip comparison with ToString("D"), which
        /// writes lowercase, rejects it. The all-zero GUID is rejected too.
        /// </summary>
        private static string Uuid(JObject o)
        {
            string s = S(o, "requestId", 36);
            Check(
                Guid.TryParseExact(
                    s,
                    "D",
                    out Guid id
                ) &&
                id != Guid.Empty &&
                s == id.ToString("D")
            );
            return s;
        }

        /// <summary>
        /// Builds a new object with only the listed keys, in list order, each value deep-cloned so
        /// the result can be changed without touching the source. Every result this class returns
        /// is limited to checked keys this way.
        /// </summary>
        private static JObject Keep(
            JObject o,
            params string[] keys)
        {
            return new JObject(
                keys.Select(k =>
                    new JProperty(k, o[k]?.DeepClone())
                )
            );
        }

        /// <summary>
        /// Validates a price in its fixed wire form and returns it in hundredths. The pattern needs
        /// one to nine integer digits without leading zeros and exactly two decimals: "0.00" and
        /// "12.50" pass, while "012.50", "12.5" and "1,000.00" fail. Example: "12.50" gives 1250.
        /// </summary>
        private static long Money(string text, bool free)
        {
            Check(
                Regex.IsMatch(
                    text,
                    "^(0|[1-9][0-9]{0,8})\\.[0-9]{2}$",
                    RegexOptions.CultureInvariant
                ) &&
                decimal.TryParse(
                    text,
                    NumberStyles.AllowDecimalPoint,
                    CultureInfo.InvariantCulture,
                    out _
                )
            );
            // Parse cannot fail here, because TryParse already succeeded on the same text with the
            // same options.
            decimal value = decimal.Parse(
                text,
                NumberStyles.AllowDecimalPoint,
                CultureInfo.InvariantCulture
            );
            // The free flag sets the sign rule: a free price must be exactly 0.00, and a paid one
            // must be strictly positive.
            Check(
                value <= 999999999.99M &&
                (free
                    ? value == 0
                    : value > 0)
            );
            // The multiplication is exact because only two decimals are allowed; 999999999.99
            // becomes 99999999999, well inside long.
            return (long)(value * 100);
        }

        /// <summary>
        /// Normalizes user-typed numbers. It trims outer whitespace, maps every Unicode decimal
        /// digit to its ASCII digit, and turns a comma or U+066B, the Arabic decimal separator,
        /// into a period. Other characters are kept so the callers' patterns reject them. Example:
        /// " 12,5 " becomes "12.5".
        /// </summary>
        private static string InputDigits(string text)
        {
            return new string(
                text.Trim().Select(c =>
                {
                    int digit =
                        CharUnicodeInfo.GetDecimalDigitValue(c);
                    return digit >= 0
                        ? (char)('0' + digit)
                        : (c == ',' || c == '\u066B')
                            ? '.'
                            : c;
                })
                .ToArray()
            );
        }

        /// <summary>
        /// Turns a user-typed amount into the two-decimal wire text, then passes it through Money
        /// so the free rule applies. Leading zeros and zero, one or two decimals are accepted here
        /// and normalized: "007" becomes "7.00" and "12,5" becomes "12.50". Text with a thousands
        /// separator, such as "1.000,50", becomes "1.000.50" and fails.
        /// </summary>
        internal static string InputAmount(string text, bool free)
        {
            string digits = InputDigits(text);
            Check(
                Regex.IsMatch(
                    digits,
                    "^[0-9]{1,9}(\\.[0-9]{1,2})?$",
                    RegexOptions.CultureInvariant
                ) &&
                decimal.TryParse(
                    digits,
                    NumberStyles.AllowDecimalPoint,
                    CultureInfo.InvariantCulture,
                    out decimal _
                )
            );
            decimal value = decimal.Parse(
                digits,
                NumberStyles.AllowDecimalPoint,
                CultureInfo.InvariantCulture
            );
            // The "0.00" format gives exactly the shape Money expects, so Money can only reject on
            // the free rule, for example "0" with free false.
            string result = value.ToString(
                "0.00",
                CultureInfo.InvariantCulture
            );
            Money(result, free);
            return result;
        }

        /// <summary>
        /// Parses a user-typed package size: one to five digits after normalization, then a range
        /// of 1 to 10000. "00012" gives 12, while "0" and "20000" pass the pattern but fail the
        /// range.
        /// </summary>
        internal static int InputPackageUnits(string text)
        {
            string digits = InputDigits(text);
            Check(
                Regex.IsMatch(
                    digits,
                    "^[0-9]{1,5}$",
                    RegexOptions.CultureInvariant
                ) &&
                int.TryParse(
                    digits,
                    NumberStyles.None,
                    CultureInfo.InvariantCulture,
                    out _
                )
            );
            int count = int.Parse(
                digits,
                NumberStyles.None,
                CultureInfo.InvariantCulture
            );
            Check(count >= 1 && count <= 10000);
            return count;
        }

        /// <summary>
        /// Validates an editable field set and returns a copy with exactly FieldKeys in FieldKeys
        /// order. Reply-only keys such as periodId make it fail. Values come back as given, not
        /// normalized.
        /// </summary>
        internal static JObject InputFields(JObject f)
        {
            return Fields(f, false);
        }

        /// <summary>
        /// Compares a candidate field set with saved fields after cutting the saved set down to
        /// FieldKeys. This drops periodId and periodName, so both sides can pass the input check.
        /// If either side fails validation, the method throws instead of returning false.
        /// </summary>
        internal static bool SameEditableFields(
            JObject candidate,
            JObject saved)
        {
            return JToken.DeepEquals(
                InputFields(candidate),
                InputFields(Keep(saved, FieldKeys))
            );
        }

        /// <summary>
        /// Shared field validator. Output false checks an editable set; output true checks a reply
        /// item's fields, which also carry periodId and periodName. The key check is exact: the
        /// count must match and every name must be allowed. Because a JObject cannot repeat names,
        /// no key can be missing or extra.
        /// </summary>
        private static JObject Fields(
            JObject f,
            bool output)
        {
            string[] keys = output
                ? FieldKeys.Concat(new[]
                {
                    "periodId",
                    "periodName"
                }).ToArray()
                : FieldKeys;
            Check(
                f.Properties().Count() == keys.Length &&
                f.Properties().All(p =>
                    keys.Contains(p.Name)
                )
            );
            // Codes start with an uppercase letter or a digit, then continue with uppercase
            // letters, digits, '_' or '-', at most 40 characters in all: "A-1" passes, while "a-1"
            // and "-A" fail.
            Check(
                Regex.IsMatch(
                    S(f, "code", 40),
                    "^[A-Z0-9][A-Z0-9_-]{0,39}$",
                    RegexOptions.CultureInvariant
                )
            );
            S(f, "name", 150);
            N(f, "programId");
            Check(S(f, "currency", 3) == "MKD");
            // The 12-character limit is exactly the length of the largest allowed price,
            // 999999999.99. The hundredths Money returns are not kept.
            Money(S(f, "amount", 12), B(f, "free"));
            string unit = S(f, "unit", 16);
            Check(
                unit == "course" ||
                unit == "month" ||
                unit == "session" ||
                unit == "package"
            );
            // packageUnits is 0 for course, month and session prices and 1 to 10000 for package
            // prices, the range InputPackageUnits produces.
            long packageSize = N(f, "packageUnits", 0, 10000);
            Check(
                unit == "package"
                    ? packageSize > 0
                    : packageSize == 0
            );
            // validFrom may equal validUntil. The dates are compared as strings in ordinal order,
            // not parsed.
            Check(
                String.CompareOrdinal(
                    Date(f, "validFrom"),
                    Date(f, "validUntil")
                ) <= 0
            );
            // Only reply items name their period, so these keys are read only in output mode.
            if (output)
            {
                N(f, "periodId");
                S(f, "periodName", 30);
            }
            return Keep(f, keys);
        }

        /// <summary>
        /// Checks an outgoing query before its reply is read. Each required key is read through N,
        /// S, Uuid or Digest, so a missing or mistyped value throws. Each allowed key is also added
        /// to keys, and the final check rejects any property not added. The action therefore fixes
        /// the exact key set; for example, center_price_get needs exactly companyGuid, action,
        /// expectedActorUserId, expectedActorRole and id.
        /// </summary>
        internal static void ValidateInput(JObject q)
        {
            Check(Handles(q));
            // companyGuid is at most 36 characters and must also be accepted by
            // InstitutionId.Read.
            InstitutionId.Read(S(q, "companyGuid", 36));
            N(
                q,
                "expectedActorUserId",
                max: int.MaxValue
            );
            // Roles are limited to 1 to 3, the range the approve rules below and Header's
            // canApprove rule work within.
            N(
                q,
                "expectedActorRole",
                max: 3
            );
            string action = S(q, "action", 40);
            var keys = new HashSet<string>
            {
                "companyGuid",
                "action",
                "expectedActorUserId",
                "expectedActorRole"
            };
            // Status lookups and saves carry a requestId, which Receipt and the status branch of
            // Validate require the reply to echo.
            if (
                action == "center_price_status" ||
                action == "center_price_save"
            )
            {
                keys.Add("requestId");
                Uuid(q);
            }
            if (
                action == "center_price_get" ||
                action == "center_price_history"
            )
            {
                keys.Add("id");
                N(q, "id");
            }
            // beforeId 0 asks for the first page; otherwise Validate requires every listed id to
            // be below it.
            if (
                action == "center_price_page" ||
                action == "center_price_history"
            )
            {
                keys.Add("beforeId");
                N(q, "beforeId", 0);
            }
            if (action == "center_price_page")
            {
                keys.Add("state");
                string state = S(q, "state", 16);
                Check(
                    state == "all" ||
                    state == "draft" ||
                    state == "approved" ||
                    state == "superseded" ||
                    state == "withdrawn"
                );
            }
            // A save also carries the contract version (only 1 is accepted), the item id, the
            // revision it expects to replace, a 64-hex scope digest and a non-blank reason of up
            // to 1000 characters.
            if (action == "center_price_save")
            {
                keys.Add("expectedCenterPricingVersion");
                keys.Add("id");
                keys.Add("expectedRevision");
                keys.Add("expectedScope");
                keys.Add("command");
                keys.Add("reason");
                Check(
                    N(
                        q,
                        "expectedCenterPricingVersion",
                        max: 1
                    ) == 1
                );
                Digest(q, "expectedScope");
                S(q, "reason", 1000);
                string command = S(q, "command", 16);
                Check(
                    command == "create" ||
                    command == "update" ||
                    command == "approve" ||
                    command == "withdraw"
                );
                // Revisions stop at int.MaxValue - 1 because Receipt reads them as int and expects
                // the saved revision to be exactly one higher.
                long id = N(q, "id", 0);
                long revision = N(
                    q,
                    "expectedRevision",
                    0,
                    int.MaxValue - 1
                );
                // A create starts from id 0 and revision 0; every other command must name an
                // existing item and its current revision. Example: updating item 7 at revision 3
                // needs id 7 and expectedRevision 3.
                Check(
                    command == "create"
                        ? id == 0 && revision == 0
                        : id > 0 && revision > 0
                );
                // Only Owner or Direktor may send approve; other roles fail here, before any reply
                // is read.
                if (command == "approve")
                {
                    int role = q.Value<int>("expectedActorRole");
                    Check(role == (int)root.User_Role.Owner || role == (int)root.User_Role.Direktor);
                }
                // Only create and update send fields. They are checked in input mode, so periodId
                // and periodName are not allowed.
                if (
                    command == "create" ||
                    command == "update"
                )
                {
                    keys.Add("fields");
                    Check(q["fields"] is JObject);
                    Fields((JObject)q["fields"], false);
                }
                // A create either starts a new price, with supersedesId 0 and
                // expectedParentRevision 0, or supersedes an existing one, in which case both must
                // be set. One zero with one non-zero fails.
                if (command == "create")
                {
                    keys.Add("supersedesId");
                    keys.Add("expectedParentRevision");
                    Check(
                        (
                            N(
                                q,
                                "supersedesId",
                                0
                            ) == 0
                        )
                        ==
                        (
                            N(
                                q,
                                "expectedParentRevision",
                                0,
                                int.MaxValue - 1
                            ) == 0
                        )
                    );
                }
            }
            // Rejects any key the action did not allow, which is why every branch above adds its
            // keys before this check.
            Check(q.Properties().All(p =>
                keys.Contains(p.Name)
            ));
        }

        /// <summary>
        /// Checks the header every reply shares and returns a copy of its header keys as the base
        /// of each result. The reply must echo the query's institution, actor id and actor role and
        /// the given action, and its currency must be MKD. Its flags must agree: canPrepare is the
        /// inverse of licenseReadOnly, and canApprove is true exactly when canPrepare is true and
        /// the role is 1 or 2.
        /// </summary>
        private static JObject Header(
            JObject q,
            JObject r,
            string action)
        {
            Check(
                AlmanacContract.Supports(
                    r,
                    "centerPricingVersion"
                )
            );
            AlmanacIdentityContract.RequireSameInstitution(
                S(r, "companyGuid", 36),
                q.Value<string>("companyGuid")
            );
            Check(
                N(
                    r,
                    "actorUserId",
                    max: int.MaxValue
                ) ==
                    N(
                        q,
                        "expectedActorUserId",
                        max: int.MaxValue
                    ) &&
                N(
                    r,
                    "actorRole",
                    max: 3
                ) ==
                    N(
                        q,
                        "expectedActorRole",
                        max: 3
                    ) &&
                S(r, "action", 40) == action &&
                S(r, "currency", 3) == "MKD"
            );
            Date(r, "businessDate");
            // Example: licenseReadOnly true requires canPrepare false, and the next rule then
            // forces canApprove false as well.
            Check(B(r, "canPrepare") == !B(
                r,
                "licenseReadOnly"
            ));
            bool approve = B(r, "canApprove");
            // Plain Value reads are enough here: B above already proved canPrepare is a boolean,
            // and N proved actorRole is an integer.
            bool expected = r.Value<bool>("canPrepare") &&
                (
                    r.Value<int>("actorRole") == 1 ||
                    r.Value<int>("actorRole") == 2
                );
            Check(approve == expected);
            return Keep(
                r,
                "centerPricingVersion",
                "companyGuid",
                "actorUserId",
                "actorRole",
                "action",
                "businessDate",
                "currency",
                "canPrepare",
                "canApprove",
                "licenseReadOnly"
            );
        }

        /// <summary>
        /// Public entry to the price item check; it returns the same checked copy Item builds.
        /// </summary>
        internal static JObject Snapshot(JObject p)
        {
            return Item(p);
        }

        /// <summary>
        /// Validates one price item and returns a copy holding its fixed keys plus fields checked
        /// in output mode. It keeps the lifecycle rules: approver and approval time are set
        /// together; supersedesId and parentRevision are set together, and an item cannot supersede
        /// itself. Drafts are unapproved, while approved and superseded items have an approver and
        /// a revision of 2 or more. Withdrawn items may be either approved or not.
        /// </summary>
        private static JObject Item(JObject p)
        {
            long id = N(p, "id");
            N(p, "revision", max: int.MaxValue);
            N(p, "createdBy", max: int.MaxValue);
            long approvedBy = N(
                p,
                "approvedBy",
                0,
                int.MaxValue
            );
            string approvedAt = S(
                p,
                "approvedAtUtc",
                40,
                true
            );
            // Example: approvedBy 12 with an empty approvedAtUtc fails, and so does approvedBy 0
            // with a timestamp.
            Check((approvedBy == 0) == (approvedAt == ""));
            if (approvedBy > 0)
            {
                // The approval time only has to parse with the invariant culture; its exact form
                // and time zone are not checked further.
                Check(
                    DateTimeOffset.TryParse(
                        approvedAt,
                        CultureInfo.InvariantCulture,
                        DateTimeStyles.None,
                        out _
                    )
                );
            }
            long supersedes = N(
                p,
                "supersedesId",
                0
            );
            long parentRevision = N(
                p,
                "parentRevision",
                0,
                int.MaxValue - 1
            );
            Check(
                (supersedes == 0) ==
                (parentRevision == 0) &&
                supersedes != id
            );
            string state = S(p, "state", 16);
            Check(
                state == "draft" ||
                state == "approved" ||
                state == "superseded" ||
                state == "withdrawn"
            );
            if (state == "draft")
            {
                Check(approvedBy == 0);
            }
            if (
                state == "approved" ||
                state == "superseded"
            )
            {
                // revision fits in int because N capped it at int.MaxValue above.
                Check(
                    approvedBy > 0 &&
                    p.Value<int>("revision") >= 2
                );
            }
            JObject f = p["fields"] as JObject;
            Check(f != null);
            JObject o = Keep(
                p,
                "id",
                "revision",
                "state",
                "createdBy",
                "approvedBy",
                "approvedAtUtc",
                "supersedesId",
                "parentRevision"
            );
            o["fields"] = Fields(f, true);
            return o;
        }

        /// <summary>
        /// Checks the period and program lists sent with options and get replies and stores checked
        /// copies in result. Each list may hold up to 1000 entries. Periods need unique ids and
        /// unique names, must be unarchived, and must start no later than they end when both dates
        /// are given. Each program must point, through periodId and year, to a listed period whose
        /// id and name both match, so periods are processed first.
        /// </summary>
        private static void References(
            JObject r,
            JObject result)
        {
            JArray periods = r["periods"] as JArray;
            JArray programs = r["programs"] as JArray;
            Check(
                periods != null &&
                periods.Count <= 1000 &&
                programs != null &&
                programs.Count <= 1000
            );
            var periodItems = new JArray();
            var ids = new HashSet<long>();
            var names = new HashSet<string>(
                StringComparer.Ordinal
            );
            foreach (JToken token in periods)
            {
                Check(token is JObject);
                JObject p = (JObject)token;
                Check(
                    ids.Add(
                        N(p, "id")
                    ) &&
                    names.Add(
                        S(p, "name", 30)
                    )
                );
                N(
                    p,
                    "revision",
                    max: int.MaxValue
                );
                Check(!B(p, "archived"));
                // Both period dates are optional; when either one is empty the order check is
                // skipped.
                string from = Date(p, "startDate", true);
                string until = Date(p, "endDate", true);
                Check(
                    from == "" ||
                    until == "" ||
                    String.CompareOrdinal(
                        from,
                        until
                    ) <= 0
                );
                periodItems.Add(
                    Keep(
                        p,
                        "id",
                        "name",
                        "revision",
                        "archived",
                        "startDate",
                        "endDate"
                    )
                );
            }
            var programItems = new JArray();
            // The same set is reused for program ids, so a program id may repeat a period id.
            ids.Clear();
            foreach (JToken token in programs)
            {
                Check(token is JObject);
                JObject p = (JObject)token;
                Check(ids.Add(N(p, "id")));
                N(
                    p,
                    "revision",
                    max: int.MaxValue
                );
                // A program name may be empty and can run to 12000 characters.
                S(p, "name", 12000, true);
                string state = S(p, "state", 16);
                Check(
                    state == "draft" ||
                    state == "final"
                );
                string year = S(p, "year", 30);
                long pid = N(p, "periodId");
                // Example: a program with periodId 4 and year "Period A" passes only if period 4
                // in this reply is named "Period A".
                Check(
                    periodItems.OfType<JObject>().Any(y =>
                        y.Value<long>("id") == pid &&
                        y.Value<string>("name") == year
                    )
                );
                programItems.Add(
                    Keep(
                        p,
                        "id",
                        "revision",
                        "state",
                        "name",
                        "year",
                        "periodId"
                    )
                );
            }
            result["periods"] = periodItems;
            result["programs"] = programItems;
        }

        /// <summary>
        /// Checks a page's paging fields and writes items, hasMore and nextBeforeId into result.
        /// hasMore may be true only on a full page of 50 items. nextBeforeId must be the last
        /// item's id, or 0 for an empty page. Example: items with ids 90, 85 and 80 require
        /// nextBeforeId 80, and a later query with beforeId 80 then admits only ids below 80.
        /// </summary>
        private static void Cursor(
            JObject r,
            JObject result,
            JArray items)
        {
            bool more = B(r, "hasMore");
            Check(
                !more ||
                items.Count == 50
            );
            Check(
                N(
                    r,
                    "nextBeforeId",
                    0,
                    long.MaxValue
                ) ==
                (
                    items.Count == 0
                        ? 0
                        : items.Last.Value<long>("id")
                )
            );
            result["items"] = items;
            result["hasMore"] = more;
            result["nextBeforeId"] =
                r["nextBeforeId"].DeepClone();
        }

        /// <summary>
        /// Validates a save receipt and returns its checked copy. The receipt is either the direct
        /// reply to center_price_save or the one nested in a completed status reply. It checks the
        /// header, the command and the state it leaves, the role rules and the optional supersede
        /// effect. For direct saves it also matches the item against the query and recomputes the
        /// request hash.
        /// </summary>
        private static JObject Receipt(
            JObject q,
            JObject r)
        {
            JObject effectiveQuery = q;
            // For status lookups the role is taken from the receipt itself: a clone of the query
            // gets the reply's actorRole, so Header's role comparison matches and only the actor
            // user id must equal the caller's. The original query is left unchanged.
            if (
                q.Value<string>("action") ==
                    "center_price_status"
            )
            {
                N(
                    r,
                    "actorRole",
                    max: 3
                );
                effectiveQuery = (JObject)q.DeepClone();
                effectiveQuery["expectedActorRole"] =
                    r["actorRole"].DeepClone();
            }
            // A receipt always carries action center_price_save, even when it arrives inside a
            // status reply.
            JObject result = Header(
                effectiveQuery,
                r,
                "center_price_save"
            );
            // The operation tag must be almanac.kindergarten, the same prefix the request hash
            // uses below, and the receipt must echo the query's requestId.
            Check(
                S(r, "operation", 40) ==
                    "almanac.kindergarten" &&
                Uuid(r) == Uuid(q)
            );
            Digest(r, "requestHash");
            N(r, "eventId");
            string command = S(r, "command", 16);
            Check(
                command == "create" ||
                command == "update" ||
                command == "approve" ||
                command == "withdraw"
            );
            Check(
                r["item"] is JObject &&
                r["effects"] is JArray effects &&
                effects.Count <= 1
            );
            JObject item = Item((JObject)r["item"]);
            string state = item.Value<string>("state");
            // Each command has one resulting state: create and update leave a draft, approve
            // leaves an approved item, and withdraw leaves a withdrawn one.
            Check(
                command == "create" &&
                    state == "draft" ||
                command == "update" &&
                    state == "draft" ||
                command == "approve" &&
                    state == "approved" ||
                command == "withdraw" &&
                    state == "withdrawn"
            );
            // An approval must come from Owner or Direktor, and the item must record the acting
            // user as its approver.
            if (command == "approve")
            {
                int role = r.Value<int>("actorRole");
                Check(
                    (role == (int)root.User_Role.Owner || role == (int)root.User_Role.Direktor) &&
                    item.Value<int>("approvedBy") ==
                    r.Value<int>("actorUserId")
                );
            }
            // A create records its actor as creator and starts the item at revision 1.
            if (command == "create")
            {
                Check(
                    item.Value<int>("createdBy") ==
                    r.Value<int>("actorUserId") &&
                    item.Value<int>("revision") == 1
                );
            }
            // A Manager may withdraw only an item that was never approved.
            if (
                command == "withdraw" &&
                r.Value<int>("actorRole") == (int)root.User_Role.Manager
            )
            {
                Check(item.Value<int>("approvedBy") == 0);
            }
            var resultEffects = new JArray();
            // Exactly one effect is expected when an approve promotes an item that supersedes
            // another, and none otherwise; the earlier check already capped effects at one.
            bool expected =
                command == "approve" &&
                item.Value<long>(
                        "supersedesId"
                    ) > 0;
            Check(
                ((JArray)r["effects"]).Count ==
                    (expected ? 1 : 0)
            );
            foreach (JToken token in
                (JArray)r["effects"])
            {
                Check(token is JObject);
                JObject effect = (JObject)token;
                Check(
                    N(effect, "eventId") !=
                        r.Value<long>("eventId") &&
                    effect["item"] is JObject
                );
                JObject old = Item(
                    (JObject)effect["item"]
                );
                // The effect must be the superseded predecessor. Its id is supersedesId, and its
                // revision is one past the parentRevision the new item was based on. It is now
                // superseded, has the same programId and code, and its validUntil is strictly
                // before the new validFrom. Example: parentRevision 3 requires the old item at
                // revision 4.
                Check(
                    old.Value<long>("id") ==
                        item.Value<long>(
                            "supersedesId"
                        ) &&
                    old.Value<int>("revision") ==
                        item.Value<int>(
                            "parentRevision"
                        ) + 1 &&
                    old.Value<string>(
                        "state"
                    ) == "superseded" &&
                    old["fields"].Value<long>(
                        "programId"
                    ) ==
                        item["fields"].Value<long>(
                            "programId"
                        ) &&
                    old["fields"].Value<string>(
                        "code"
                    ) ==
                        item["fields"].Value<string>(
                            "code"
                        ) &&
                    String.CompareOrdinal(
                        old["fields"].Value<string>(
                            "validUntil"
                        ),
                        item["fields"].Value<string>(
                            "validFrom"
                        )
                    ) < 0
                );
                resultEffects.Add(
                    new JObject
                    {
                        ["eventId"] =
                            effect["eventId"].DeepClone(),
                        ["item"] = old
                    }
                );
            }
            // Only a direct save reply is matched against its query; a status query has no
            // command, revision or fields, so these checks are skipped there.
            if (
                q.Value<string>("action") ==
                    "center_price_save"
            )
            {
                // The new revision must be one above the expected one: expectedRevision 3 gives 4,
                // and a create from 0 gives 1. Non-create commands must return the same item id.
                Check(
                    command ==
                        q.Value<string>("command") &&
                    item.Value<int>(
                        "revision"
                    ) ==
                        q.Value<int>(
                            "expectedRevision"
                        ) + 1 &&
                    (
                        command == "create" ||
                        item.Value<long>("id") ==
                            q.Value<long>("id")
                    )
                );
                // The hash is the uppercase hex SHA-256 of "almanac.kindergarten" and a newline
                // followed by the query as compact JSON. Any change to the query's properties,
                // their order or their values gives a different hash.
                string expectedHash = Convert.ToHexString(
                    System.Security.Cryptography.SHA256
                        .HashData(
                            System.Text.Encoding.UTF8.GetBytes(
                                "almanac.kindergarten\n" +
                                q.ToString(
                                    Formatting.None
                                )
                            )
                        )
                );
                Check(
                    r.Value<string>(
                        "requestHash"
                    ) == expectedHash
                );
                if (command == "create")
                {
                    Check(
                        item.Value<long>("supersedesId") ==
                            q.Value<long>(
                                "supersedesId"
                            ) &&
                        item.Value<int>("parentRevision") ==
                            q.Value<int>(
                                "expectedParentRevision"
                            )
                    );
                }
                if (
                    command == "create" ||
                    command == "update"
                )
                {
                    // Each submitted field must come back as stored. Strings are compared after
                    // trimming the submitted text, so " Basic " must be stored as "Basic", while
                    // numbers and booleans must match exactly.
                    foreach (
                        JProperty p in
                        ((JObject)q["fields"]).Properties()
                    )
                    {
                        JToken stored =
                            item["fields"][p.Name];
                        Check(
                            p.Value.Type ==
                                JTokenType.String
                                ? stored.Value<string>()
                                    ==
                                    p.Value.Value<string>()
                                    .Trim()
                                : JToken.DeepEquals(
                                    stored,
                                    p.Value
                                )
                        );
                    }
                }
            }
            // The receipt's identifying fields are copied only after all checks, and each one was
            // validated above.
            foreach (
                string k in new[]
                {
                    "operation",
                    "requestId",
                    "requestHash",
                    "command",
                    "eventId"
                }
            )
            {
                result[k] = r[k].DeepClone();
            }
            result["item"] = item;
            result["effects"] = resultEffects;
            return result;
        }

        /// <summary>
        /// Validates the query, then the reply for that action, and returns a new object built only
        /// from checked parts of the reply. Any failure, whether from Check, a cast or a
        /// conversion, is replaced by an AlmanacContractException. That exception carries a fixed
        /// user-facing message and the uncertain flag, passed through unchanged, so callers see one
        /// exception type for every mismatch.
        /// </summary>
        internal static JObject Validate(
            JObject q,
            JObject r,
            bool uncertain)
        {
            try
            {
                ValidateInput(q);
                string action =
                    q.Value<string>("action");
                if (action == "center_price_save")
                {
                    return Receipt(q, r);
                }
                JObject result = Header(
                    q,
                    r,
                    action
                );
                if (
                    action ==
                        "center_price_status"
                )
                {
                    Check(
                        Uuid(r) ==
                        Uuid(q)
                    );
                    string status = S(
                        r,
                        "status",
                        16
                    );
                    Check(
                        status ==
                            "unknown" ||
                        status ==
                            "completed"
                    );
                    result["requestId"] =
                        r["requestId"]
                            .DeepClone();
                    result["status"] =
                        status;
                    // An unknown status must send receipt as an explicit JSON null. A missing
                    // receipt key fails, because r["receipt"]?.Type is then null rather than
                    // JTokenType.Null.
                    if (status == "unknown")
                    {
                        Check(
                            r["receipt"]?.Type ==
                                JTokenType.Null
                        );
                        result["receipt"] =
                            JValue.CreateNull();
                    }
                    else
                    {
                        Check(
                            r["receipt"] is JObject
                        );
                        result["receipt"] =
                            Receipt(
                                q,
                                (JObject)r[
                                    "receipt"
                                ]
                            );
                    }
                    return result;
                }
                // Page and history replies list at most 50 items in strictly falling id order, all
                // below beforeId when it is non-zero. Example: beforeId 100 admits 99, 95, 90 but
                // rejects 100 and the order 95, 99.
                if (
                    action ==
                        "center_price_page" ||
                    action ==
                        "center_price_history"
                )
                {
                    Check(
                        r["items"] is JArray
                            items &&
                        items.Count <= 50
                    );
                    var output = new JArray();
                    // Starts above every possible id, so the first item always passes the
                    // descending check.
                    long previous = long.MaxValue;
                    if (
                        action ==
                            "center_price_history"
                    )
                    {
                        // A history reply must name the price the query asked for.
                        Check(
                            N(r, "priceId") ==
                                N(q, "id")
                        );
                    }
                    foreach (JToken token in (JArray)r["items"])
                    {
                        Check(
                            token is JObject
                        );
                        JObject i =
                            (JObject)token;
                        long id = N(
                            i,
                            "id"
                        );
                        Check(
                            id < previous &&
                            (
                                q.Value<long>(
                                    "beforeId"
                                ) == 0 ||
                                id <
                                q.Value<long>(
                                    "beforeId"
                                )
                            )
                        );
                        previous = id;
                        // Page items are full price items filtered by state, where "all" matches
                        // every state.
                        if (
                            action ==
                                "center_price_page"
                        )
                        {
                            JObject item =
                                Item(i);
                            Check(
                                q.Value<string>(
                                    "state"
                                ) == "all" ||
                                item.Value<string>(
                                    "state"
                                ) ==
                                    q.Value<string>(
                                        "state"
                                    )
                            );
                            output.Add(item);
                        }
                        else
                        {
                            // Each history entry records one change. Its command set also includes
                            // supersede, which a save never sends. The entry's snapshot must be
                            // the queried price at the entry's revision.
                            N(
                                i,
                                "revision",
                                max: int.MaxValue
                            );
                            N(
                                i,
                                "actorUserId",
                                max: int.MaxValue
                            );
                            N(
                                i,
                                "actorRole",
                                max: 3
                            );
                            string command = S(
                                i,
                                "command",
                                16
                            );
                            Check(
                                command ==
                                    "create" ||
                                command ==
                                    "update" ||
                                command ==
                                    "approve" ||
                                command ==
                                    "supersede" ||
                                command ==
                                    "withdraw"
                            );
                            S(
                                i,
                                "reason",
                                1000
                            );
                            // createdAtUtc is at most 40 characters and must parse as a date and
                            // time with the invariant culture.
                            Check(
                                DateTimeOffset.TryParse(
                                    S(
                                        i,
                                        "createdAtUtc",
                                        40
                                    ),
                                    CultureInfo.InvariantCulture,
                                    DateTimeStyles.None,
                                    out _
                                )
                            );
                            Check(
                                i["snapshot"] is JObject
                            );
                            JObject snapshot =
                                Item((JObject)i["snapshot"]);
                            Check(
                                snapshot.Value<long>(
                                    "id"
                                ) ==
                                    q.Value<long>(
                                        "id"
                                    ) &&
                                snapshot.Value<int>(
                                    "revision"
                                ) ==
                                    i.Value<int>(
                                        "revision"
                                    )
                            );
                            JObject entry =
                                Keep(
                                    i,
                                    "id",
                                    "revision",
                                    "actorUserId",
                                    "actorRole",
                                    "command",
                                    "reason",
                                    "createdAtUtc"
                                );
                            entry["snapshot"] =
                                snapshot;
                            output.Add(entry);
                        }
                    }
                    // Cursor receives the checked output, so for history nextBeforeId is compared
                    // with the last entry's own id, not the price id.
                    Cursor(
                        r,
                        result,
                        output
                    );
                    if (
                        action ==
                            "center_price_history"
                    )
                    {
                        result["priceId"] =
                            r["priceId"]
                                .DeepClone();
                    }
                    return result;
                }
                // Only center_price_options and center_price_get reach this point; both carry the
                // period and program lists and a source scope digest.
                References(r, result);
                Digest(r, "sourceScope");
                result["sourceScope"] =
                    r["sourceScope"]
                        .DeepClone();
                if (
                    action ==
                        "center_price_get"
                )
                {
                    Check(
                        r["item"] is JObject
                    );
                    JObject item =
                        Item(
                            (JObject)r[
                                "item"
                            ]
                        );
                    Check(
                        item.Value<long>(
                            "id"
                        ) ==
                            q.Value<long>(
                                "id"
                            )
                    );
                    // A parent is present exactly when the item supersedes another. The reply must
                    // then send it, and otherwise send an explicit JSON null.
                    JObject parent = null;
                    if (
                        item.Value<long>(
                            "supersedesId"
                        ) == 0
                    )
                    {
                        Check(
                            r["parent"]?.Type ==
                                JTokenType.Null
                        );
                    }
                    else
                    {
                        Check(
                            r["parent"] is JObject
                        );
                        parent = Item(
                            (JObject)r[
                                "parent"
                            ]
                        );
                        Check(
                            parent.Value<long>(
                                "id"
                            ) ==
                                item.Value<long>(
                                    "supersedesId"
                                )
                        );
                    }
                    // A superseding draft stays editable only while its parent is still approved
                    // at the revision the draft was based on. Example: parentRevision 3 with the
                    // parent now at revision 4 makes parentOk false.
                    bool parentOk =
                        parent == null ||
                        (
                            parent.Value<int>(
                                "revision"
                            ) ==
                                item.Value<int>(
                                    "parentRevision"
                                ) &&
                            parent.Value<string>(
                                "state"
                            ) ==
                                "approved"
                        );
                    // canEdit and canApproveItem must equal what these rules give: editing needs
                    // canPrepare, a draft and a current parent, and approving needs all of that
                    // plus canApprove.
                    bool edit =
                        result.Value<bool>(
                            "canPrepare"
                        ) &&
                        item.Value<string>(
                            "state"
                        ) ==
                            "draft" &&
                        parentOk;
                    Check(
                        B(r, "canEdit") ==
                            edit &&
                        B(
                            r,
                            "canApproveItem"
                        ) ==
                            (
                                edit &&
                                result.Value<bool>(
                                    "canApprove"
                                )
                            )
                    );
                    // Withdrawing a draft needs only canPrepare, while withdrawing an approved or
                    // superseded item also needs canApprove. A withdrawn item is never
                    // withdrawable.
                    bool withdraw =
                        result.Value<bool>(
                            "canPrepare"
                        ) &&
                        (
                            item.Value<string>(
                                "state"
                            ) ==
                                "draft" ||
                            result.Value<bool>(
                                "canApprove"
                            ) &&
                            (
                                item.Value<string>(
                                    "state"
                                ) ==
                                    "approved" ||
                                item.Value<string>(
                                    "state"
                                ) ==
                                    "superseded"
                            )
                        );
                    Check(
                        B(r, "canWithdraw") ==
                            withdraw
                    );
                    result["item"] = item;
                    // A null parent is stored as a JSON null, so every get result has a parent
                    // key.
                    result["parent"] = parent;
                    foreach (
                        string k in new[]
                        {
                            "canEdit",
                            "canApproveItem",
                            "canWithdraw"
                        }
                    )
                    {
                        result[k] =
                            r[k].DeepClone();
                    }
                }
                return result;
            }
            catch
            {
                // The original exception is not kept; only the fixed message and the uncertain
                // flag reach the caller.
                throw new AlmanacContractException(
                    "Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.",
                    uncertain
                );
            }
        }
    }
}
