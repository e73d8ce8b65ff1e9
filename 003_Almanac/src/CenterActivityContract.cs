/*
 * Checks outgoing center-activity requests, then checks each server result against the request
 * that produced it and returns a new object holding only fields that have been validated.
 * ValidateInput builds a whitelist of keys while it checks each action's fields, and rejects any
 * property left outside it. Validate reruns ValidateInput first. It then sends write actions to
 * Receipt, and read actions to Header plus the shape checks in Meta, Response, Reports, Options
 * and History. Every helper fails through Check. Validate's catch turns any failure, including
 * casts and null dereferences on malformed results, into one AlmanacContractException carrying the
 * caller's uncertain flag.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac
{
    internal static class CenterActivityContract
    {
        /// <summary>
        /// Actions in Writes return a receipt that Validate hands to Receipt; actions in Reads go
        /// through Header and the per-action read checks.
        /// </summary>
        internal static readonly string[] Writes = ["center_activity_save", "center_activity_answer", "center_activity_review", "center_activity_report", "center_activity_moderate"];
        internal static readonly string[] Reads = ["center_activity_teacher_read", "center_activity_child_read", "center_activity_reports_read", "center_activity_get", "center_activity_status", "center_activity_history", "center_activity_admin_read", "center_activity_admin_get"];
        
        /// <summary>
        /// A missing action casts to null, which matches neither list, so the request is not
        /// handled.
        /// </summary>
        internal static bool Handles(JObject d)
        {
            return Writes.Contains((string)d["action"]) || Reads.Contains((string)d["action"]);
        }

        /// <summary>
        /// Single failure point for every validator below; each failed rule ends up here.
        /// </summary>
        private static void Check(bool ok)
        {
            if (!ok)
            {
                throw new AlmanacValueException(false);
            }
        }

        /// <summary>
        /// The integer must also parse as a long, so integer tokens too large for long fail before
        /// the cast. The range is inclusive. With the default min of 1, zero is rejected unless a
        /// caller passes min 0.
        /// </summary>
        private static long N(JObject o, string k, long min = 1, long max = long.MaxValue)
        {
            Check(o[k]?.Type == JTokenType.Integer && long.TryParse(o[k].ToString(), out _));
            long n = (long)o[k];
            Check(n >= min && n <= max);
            return n;
        }

        /// <summary>
        /// Only a JSON string token passes; a number is rejected even though it could be converted.
        /// Blank or whitespace-only text passes only when empty is true.
        /// </summary>
        private static string S(JObject o, string k, int max = 1000, bool empty = false)
        {
            Check(o[k]?.Type == JTokenType.String);
            string s = (string)o[k];
            Check(s.Length <= max && (empty || !string.IsNullOrWhiteSpace(s)));
            return s;
        }

        private static void Flag(JObject o, string k)
        {
            Check(o[k]?.Type == JTokenType.Boolean);
        }

        /// <summary>
        /// Exactly 64 hex digits of either case, since Uri.IsHexDigit accepts both.
        /// </summary>
        private static string Hash(JObject o, string k)
        {
            string s = S(o, k, 64);
            Check(s.Length == 64 && s.All(Uri.IsHexDigit));
            return s;
        }

        /// <summary>
        /// Because &amp;&amp; binds tighter than ||, the empty string passes only when empty is
        /// true. Any other value, including whitespace allowed by S, must parse exactly as
        /// yyyy-MM-dd.
        /// </summary>
        private static string Date(JObject o, string k, bool empty = false)
        {
            string v = S(o, k, 10, empty);
            Check(empty && v.Length == 0 || DateOnly.TryParseExact(v, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _));
            return v;
        }

        /// <summary>
        /// The parsed offset must be zero, so a timestamp ending in Z or +00:00 passes and one with
        /// +02:00 fails.
        /// </summary>
        private static void Instant(JObject o, string k)
        {
            Check(DateTimeOffset.TryParse(S(o, k, 50), CultureInfo.InvariantCulture, DateTimeStyles.None, out var t) && t.Offset == TimeSpan.Zero);
        }

        /// <summary>
        /// The round-trip comparison with ToString("D") accepts only the lowercase hyphenated form.
        /// An uppercase or braced GUID fails even though it parses, and so does the all-zero GUID.
        /// </summary>
        private static string RequestId(JObject o)
        {
            string id = S(o, "requestId", 36);
            Check(Guid.TryParseExact(id, "D", out Guid g) && g != Guid.Empty && id == g.ToString("D"));
            return id;
        }

        /// <summary>
        /// Builds a fresh object from deep clones of the listed keys, so later edits to the output
        /// do not touch the source. A missing key makes o[k] null and DeepClone throws, so callers
        /// check every key first.
        /// </summary>
        private static JObject Keep(JObject o, params string[] keys)
        {
            return new JObject(keys.Select(k => new JProperty(k, o[k].DeepClone())));
        }

        /// <summary>
        /// Scope is derived from the request's companyGuid, so every identifier in a result is read
        /// against the requesting institution.
        /// </summary>
        private static IdentityScope Scope(JObject o)
        {
            return IdentityScope.For((string)o["companyGuid"], "education_center");
        }

        /// <summary>
        /// Only positive ids are passed to EntityId.Read. With min 0, a zero means "no entity"
        /// (create, withdraw, a history request for all children) and skips that read.
        /// </summary>
        private static long Entity(JObject o, string key, string module, long min = 1)
        {
            long id = N(o, key, min);
            if (id > 0)
            {
                EntityId.Read(Scope(o), module, o[key]);
            }
            return id;
        }

        private static void Kind(string kind)
        {
            Check(kind == "poll" || kind == "selfassessment" || kind == "challenge");
        }

        /// <summary>
        /// Unknown actions map to false. The admin actions accept the numeric range Owner through
        /// Manager. Status accepts the five listed roles. Because ValidateInput limits role to
        /// Owner..Parent, any role outside these arms is rejected.
        /// </summary>
        private static bool RoleAllowed(string action, long role)
        {
            return action switch {
                "center_activity_teacher_read" or "center_activity_save" or "center_activity_review" => role == (int)User_Role.Teacher,
                "center_activity_reports_read" or "center_activity_answer" or "center_activity_report" or "center_activity_child_read" => role == (int)User_Role.Student,
                "center_activity_admin_read" or "center_activity_admin_get" or "center_activity_moderate" => role is >= (int)User_Role.Owner and <= (int)User_Role.Manager,
                "center_activity_get" or "center_activity_history" => role is (int)User_Role.Teacher or (int)User_Role.Student,
                "center_activity_status" => role is (int)User_Role.Owner or (int)User_Role.Direktor or (int)User_Role.Manager or (int)User_Role.Teacher or (int)User_Role.Student,
                _ => false };
        }

        /// <summary>
        /// Input options come from a client save; output options come from a stored activity. A
        /// poll always needs 2 to 8 options. A challenge needs none, and so does a self-assessment
        /// in input. A stored self-assessment needs exactly 3. For example, a client saving a
        /// self-assessment must send an empty array.
        /// </summary>
        private static JArray Options(JArray values, string kind, bool input)
        {
            Kind(kind);
            JArray output = new JArray();
            HashSet<string> ids = new HashSet<string>();
            if (kind == "poll") Check(values.Count >= 2 && values.Count <= 8);
            else Check(values.Count == (kind == "selfassessment" && !input ? 3 : 0));
            foreach (JToken value in values)
            {
                Check(value is JObject);
                JObject o = (JObject)value;
                string id = S(o, "id", 32);
                // Ids are lowercase letters and digits only. HashSet.Add returns false on a
                // repeated id, which fails the check.
                Check(Regex.IsMatch(id, "^[a-z0-9]{1,32}$") && ids.Add(id));
                S(o, "text", 200);
                // Client input may not carry extra option properties; stored rows may, but Keep
                // drops them from the output.
                if (input) Check(o.Properties().All(p => p.Name is "id" or "text"));
                output.Add(Keep(o, "id", "text"));
            }
            // With the count already fixed at 3 and ids unique, SetEquals means the ids are
            // exactly understood, help and more.
            if (kind == "selfassessment" && !input) Check(ids.SetEquals(new[] { "understood", "help", "more" }));
            return output;
        }

        /// <summary>
        /// Checks run in order and throw on the first failure. The whitelist check at the end runs
        /// only after every branch has added its allowed keys.
        /// </summary>
        internal static void ValidateInput(JObject d)
        {
            Check(Handles(d));
            InstitutionId.Read(S(d, "companyGuid", 36));
            N(d, "expectedActorUserId", 1, int.MaxValue);
            string action = S(d, "action", 40);
            // Bounding the role to Owner..Parent lets Validate later cast it to int without
            // overflow.
            long role = N(d, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Parent);
            Check(RoleAllowed(action, role));
            HashSet<string> keys = new HashSet<string>(["companyGuid", "action", "expectedActorUserId", "expectedActorRole"]);
            if (action is "center_activity_teacher_read" or "center_activity_child_read" or "center_activity_reports_read" or "center_activity_admin_read")
            {
                keys.Add("page");
                // Each paged read needs a page from 0 to 100000. The teacher list also pins a date
                // and term.
                N(d, "page", 0, 100000);
                if (action == "center_activity_teacher_read")
                {
                    keys.UnionWith(["date", "termId"]);
                    Date(d, "date");
                    Entity(d, "termId", "ec_terms");
                }
            }
            else if (action == "center_activity_status")
            {
                // Status lookups carry only a requestId beyond the four common keys.
                keys.Add("requestId");
                RequestId(d);
            }
            else if (action == "center_activity_get" || action == "center_activity_admin_get" || action == "center_activity_history")
            {
                keys.UnionWith(["activityId", "expectedRevision"]);
                Entity(d, "activityId", "center_activities");
                N(d, "expectedRevision", 1, int.MaxValue);
                // Only a teacher's get may carry responsePage. A student's get that includes it
                // fails the final whitelist check.
                if (action == "center_activity_get" && role == (int)User_Role.Teacher)
                {
                    keys.Add("responsePage");
                    N(d, "responsePage", 0, 100000);
                }
                if (action == "center_activity_admin_get")
                {
                    keys.Add("reportPage");
                    N(d, "reportPage", 0, 100000);
                }
                if (action == "center_activity_history")
                {
                    keys.UnionWith(["childId", "beforeId"]);
                    // A student must name a positive child. Other roles may send 0 to ask for
                    // history across children.
                    Entity(d, "childId", "ec_children", role == (int)User_Role.Student ? 1 : 0);
                    // A beforeId of 0 means no upper bound; History then accepts any id.
                    N(d, "beforeId", 0, long.MaxValue);
                }
            }
            else
            {
                // Write actions share the idempotency key, the contract version and the activity
                // concurrency fields.
                keys.UnionWith(["requestId", "expectedCenterActivityVersion", "activityId", "expectedRevision"]);
                RequestId(d);
                // Only contract version 1 is accepted, even though the range check allows more.
                Check(N(d, "expectedCenterActivityVersion", 1, long.MaxValue) == 1);
                // The command is read before it is validated, so a missing or non-string command
                // does not count as create. It fails later in the save branch or the whitelist
                // check.
                bool create = action == "center_activity_save" && (string)d["command"] == "create";
                Entity(d, "activityId", "center_activities", create ? 0 : 1);
                // Capping at int.MaxValue - 1 lets Receipt expect expectedRevision + 1 without
                // passing int.MaxValue.
                N(d, "expectedRevision", create ? 0 : 1, int.MaxValue - 1);
                // A create must send activityId 0 and expectedRevision 0; both were already
                // checked as integers, so the casts succeed.
                if (create) Check((long)d["activityId"] == 0 && (long)d["expectedRevision"] == 0);
                switch (action)
                {
                    case "center_activity_save":
                        keys.UnionWith(["date", "termId", "expectedStaffScope", "command"]);
                        string work = Date(d, "date");
                        Entity(d, "termId", "ec_terms");
                        Hash(d, "expectedStaffScope");
                        string command = S(d, "command", 16);
                        // Only create and edit carry content; the other commands carry a reason.
                        Check(command is "create" or "edit" or "publish" or "close" or "withdraw");
                        if (command is "create" or "edit")
                        {
                            keys.UnionWith(["fields", "childIds"]);
                            Check(d["fields"] is JObject);
                            JObject fields = (JObject)d["fields"];
                            // The fields object may hold only the six content keys. Each one is
                            // then required by the checks below.
                            Check(fields.Properties().All(p => p.Name is "kind" or "title" or "instructions" or "setting" or "dueDate" or "options"));
                            string k = S(fields, "kind", 24);
                            Kind(k);
                            S(fields, "title", 150);
                            S(fields, "instructions", 4000);
                            string s = S(fields, "setting", 12);
                            Check(s is "home" or "center");
                            string due = Date(fields, "dueDate", true);
                            // Ordinal comparison works because both values are fixed-width
                            // yyyy-MM-dd. An empty dueDate means no due date.
                            Check(due.Length == 0 || string.CompareOrdinal(due, work) >= 0);
                            Check(fields["options"] is JArray);
                            Options((JArray)fields["options"], k, true);
                            // Between 1 and 200 target children. Each one must be a distinct
                            // positive integer and is passed to EntityId.Read.
                            Check(d["childIds"] is JArray array && array.Count >= 1 && array.Count <= 200);
                            HashSet<long> children = new HashSet<long>();
                            foreach (JToken id in (JArray)d["childIds"])
                            {
                                Check(id.Type == JTokenType.Integer && long.TryParse(id.ToString(), out long x) && x > 0 && children.Add(x));
                                EntityId.Read(Scope(d), "ec_children", id);
                            }
                        }
                        else
                        {
                            keys.Add("reason");
                            // A publish may carry an empty reason; edit-free commands such as
                            // close and withdraw need non-blank text.
                            S(d, "reason", 1000, command == "publish");
                        }
                        break;
                    case "center_activity_answer":
                        keys.UnionWith(["expectedActivityScope", "childId", "expectedResponseRevision", "choice", "text"]);
                        Hash(d, "expectedActivityScope");
                        Entity(d, "childId", "ec_children");
                        // A first answer sends expectedResponseRevision 0.
                        N(d, "expectedResponseRevision", 0, int.MaxValue - 1);
                        string choice = S(d, "choice", 32, true);
                        string text = S(d, "text", 1000, true);
                        // Exactly one of choice and text must be non-blank. Choice "a" with empty
                        // text passes; both filled, or both blank, fails.
                        Check(string.IsNullOrWhiteSpace(choice) != string.IsNullOrWhiteSpace(text));
                        break;
                    case "center_activity_review":
                        keys.UnionWith(["expectedStaffScope", "childId", "expectedResponseRevision", "feedback", "internalNote", "decision"]);
                        Hash(d, "expectedStaffScope");
                        Entity(d, "childId", "ec_children");
                        // A review needs an existing response, so the expected response revision
                        // starts at 1.
                        N(d, "expectedResponseRevision", 1, int.MaxValue - 1);
                        S(d, "feedback", 1000);
                        S(d, "internalNote", 1000, true);
                        string decision = S(d, "decision", 16);
                        Check(decision is "reply" or "accept" or "decline" or "return");
                        break;
                    case "center_activity_report":
                        keys.UnionWith(["expectedActivityScope", "childId", "kind", "detail"]);
                        Hash(d, "expectedActivityScope");
                        Entity(d, "childId", "ec_children");
                        string reportKind = S(d, "kind", 24);
                        Check(reportKind is "technical" or "inappropriate" or "help" or "other");
                        S(d, "detail", 1000, true);
                        break;
                    case "center_activity_moderate":
                        keys.UnionWith(["command", "reason", "reportId", "expectedReportRevision", "reply", "childId"]);
                        string moderationCommand = S(d, "command", 24);
                        Check(moderationCommand is "withdraw" or "resolve_report");
                        S(d, "reason", 1000);
                        // Withdraw uses min 0 so its report fields may be zero. Resolve_report
                        // requires a positive report, report revision and child, and a non-blank
                        // reply.
                        long reportId = Entity(d, "reportId", "center_activity_reports", moderationCommand == "withdraw" ? 0 : 1);
                        long reportRevision = N(d, "expectedReportRevision", moderationCommand == "withdraw" ? 0 : 1, int.MaxValue - 1);
                        long childId = Entity(d, "childId", "ec_children", moderationCommand == "withdraw" ? 0 : 1);
                        string reply = S(d, "reply", 1000, moderationCommand == "withdraw");
                        // A withdraw must not refer to any report, so all report fields must be
                        // zero and the reply empty.
                        if (moderationCommand == "withdraw") Check(reportId == 0 && reportRevision == 0 && childId == 0 && reply.Length == 0);
                        break;
                }
            }
            // Any property that the branches above did not allow fails here.
            Check(d.Properties().All(p => keys.Contains(p.Name)));
        }

        /// <summary>
        /// The result must echo the requesting institution, actor, role and action. The returned
        /// header holds only the seven base keys, and callers add their own keys to it.
        /// </summary>
        private static JObject Header(JObject request, JObject result, string action)
        {
            Check(AlmanacContract.Supports(result, "centerActivityVersion"));
            AlmanacIdentityContract.RequireSameInstitution(S(result, "companyGuid", 36), (string)request["companyGuid"]);
            Check(N(result, "actorUserId", 1, int.MaxValue) == N(request, "expectedActorUserId", 1, int.MaxValue) && N(result, "actorRole", (int)User_Role.Owner, (int)User_Role.Parent) == N(request, "expectedActorRole", (int)User_Role.Owner, (int)User_Role.Parent) && S(result, "action", 40) == action);
            Flag(result, "canWrite");
            Date(result, "businessDate");
            return Keep(result, "centerActivityVersion", "companyGuid", "actorUserId", "actorRole", "action", "canWrite", "businessDate");
        }

        /// <summary>
        /// Same as Entity, but the scope is passed in explicitly so nested result rows are checked
        /// against the request's institution.
        /// </summary>
        private static long RowId(IdentityScope scope, JObject row, string key, string module, long min = 1)
        {
            long id = N(row, key, min);
            if (id > 0) EntityId.Read(scope, module, row[key]);
            return id;
        }

        /// <summary>
        /// With child true, only published or closed activities may appear, so a draft or withdrawn
        /// row fails. With detail true, options are checked as stored output, so a self-assessment
        /// must carry its three fixed ids.
        /// </summary>
        private static JObject Meta(IdentityScope scope, JObject row, bool detail, bool child = false)
        {
            RowId(scope, row, "id", "center_activities");
            N(row, "revision", 1, int.MaxValue);
            RowId(scope, row, "termId", "ec_terms");
            Date(row, "date");
            string kind = S(row, "kind", 24);
            Kind(kind);
            S(row, "title", 150);
            string setting = S(row, "setting", 12);
            Check(setting is "home" or "center");
            Date(row, "dueDate", true);
            string state = S(row, "state", 16);
            Check(state is "draft" or "published" or "closed" or "withdrawn");
            if (child) Check(state is "published" or "closed");
            JObject output = Keep(row, "id", "revision", "termId", "date", "kind", "title", "setting", "dueDate", "state");
            if (detail)
            {
                S(row, "instructions", 4000);
                Check(row["options"] is JArray);
                output["instructions"] = row["instructions"].DeepClone();
                output["options"] = Options((JArray)row["options"], kind, false);
            }
            return output;
        }

        /// <summary>
        /// Enforces the response states. Revision 0 means state none with every field empty. A
        /// challenge answer is text; other kinds answer with a choice. Submitted has no feedback.
        /// Returned needs decision return; reviewed needs reply, accept or decline, and both need
        /// feedback.
        /// </summary>
        private static JObject Response(JObject row, string kind, bool teacher)
        {
            long revision = N(row, "revision", 0, int.MaxValue);
            string state = S(row, "state", 16);
            Check(state is "none" or "submitted" or "returned" or "reviewed");
            string choice = S(row, "choice", 32, true), text = S(row, "text", 1000, true), feedback = S(row, "feedback", 1000, true), decision = S(row, "decision", 16, true);
            if (revision == 0) Check(state == "none" && choice.Length == 0 && text.Length == 0 && feedback.Length == 0 && decision.Length == 0);
            else
            {
                Check(state != "none");
                Check(kind == "challenge" ? choice.Length == 0 && !string.IsNullOrWhiteSpace(text) : text.Length == 0 && !string.IsNullOrWhiteSpace(choice));
                if (state == "submitted") Check(feedback.Length == 0 && decision.Length == 0);
                else
                {
                    Check(!string.IsNullOrWhiteSpace(feedback));
                    Check(state == "returned" ? decision == "return" : decision is "reply" or "accept" or "decline");
                }
            }
            JObject output = Keep(row, "revision", "state", "choice", "text", "feedback", "decision");
            if (teacher)
            {
                // Only the teacher view includes internalNote; the student copy never contains it.
                S(row, "internalNote", 1000, true);
                output["internalNote"] = row["internalNote"].DeepClone();
            }
            return output;
        }

        /// <summary>
        /// For an answered poll or self-assessment, the chosen id must be one of the activity's
        /// option ids. It relies on activity having passed Meta with detail, so that options exist.
        /// </summary>
        private static void ResponseOption(JObject response, JObject activity)
        {
            if ((long)response["revision"] > 0 && (string)activity["kind"] != "challenge") Check(((JArray)activity["options"]).OfType<JObject>().Any(o => (string)o["id"] == (string)response["choice"]));
        }

        /// <summary>
        /// Up to 25 reports with strictly descending ids. An activity of 0 accepts reports from any
        /// activity. An open report has an empty reply and a resolved one has a non-blank reply.
        /// Only the admin view adds childId and detail.
        /// </summary>
        private static JArray Reports(IdentityScope scope, JArray values, bool admin, long activity = 0)
        {
            Check(values.Count <= 25);
            JArray output = new JArray();
            // Starting at long.MaxValue lets any first id pass. Ids 9, 7, 3 pass; 9, 9 fails.
            long previous = long.MaxValue;
            foreach (JToken value in values)
            {
                Check(value is JObject);
                JObject r = (JObject)value;
                long id = RowId(scope, r, "id", "center_activity_reports");
                Check(id < previous);
                previous = id;
                long rowActivity = RowId(scope, r, "activityId", "center_activities");
                Check(activity == 0 || activity == rowActivity);
                string kind = S(r, "kind", 24);
                Check(kind is "technical" or "inappropriate" or "help" or "other");
                string state = S(r, "state", 16);
                Check(state is "open" or "resolved");
                string reply = S(r, "reply", 1000, true);
                Check(state == "open" ? reply.Length == 0 : !string.IsNullOrWhiteSpace(reply));
                N(r, "revision", 1, int.MaxValue);
                Instant(r, "at");
                JObject item = Keep(r, "id", "activityId", "kind", "state", "reply", "revision", "at");
                if (admin)
                {
                    RowId(scope, r, "childId", "ec_children");
                    S(r, "detail", 1000, true);
                    item["childId"] = r["childId"].DeepClone();
                    item["detail"] = r["detail"].DeepClone();
                }
                output.Add(item);
            }
            return output;
        }

        /// <summary>
        /// With status true, the receipt came from a status lookup whose own action is
        /// center_activity_status, so only the action-independent checks run. The request-echo
        /// checks run only for a direct write.
        /// </summary>
        private static JObject Receipt(JObject request, JObject row, bool status)
        {
            string action = S(row, "action", 40);
            Check(Writes.Contains(action));
            JObject output = Header(request, row, action);
            // The role is checked against the receipt's own action, which matters for status
            // lookups.
            Check(RoleAllowed(action, N(row, "actorRole", (int)User_Role.Owner, (int)User_Role.Parent)));
            RequestId(row);
            Check((string)row["requestId"] == (string)request["requestId"] && S(row, "operation", 40) == "almanac.kindergarten");
            Hash(row, "requestHash");
            IdentityScope scope = Scope(request);
            long activity = RowId(scope, row, "activityId", "center_activities");
            long activityRevision = N(row, "activityRevision", 1, int.MaxValue);
            long child = RowId(scope, row, "childId", "ec_children", 0);
            long response = N(row, "responseRevision", 0, int.MaxValue);
            long report = RowId(scope, row, "reportId", "center_activity_reports", 0);
            long reportRevision = N(row, "reportRevision", 0, int.MaxValue);
            N(row, "eventId", 1, long.MaxValue);
            // Each write action fixes which ids must be present. A review needs responseRevision
            // of at least 2, because its expected response revision starts at 1 and rises by one.
            // A moderation is either a withdraw with no report and a raised activity revision, or
            // a resolve with report and child.
            bool shape = action switch {
                "center_activity_save" => child == 0 && response == 0 && report == 0 && reportRevision == 0,
                "center_activity_answer" => child > 0 && response > 0 && report == 0 && reportRevision == 0,
                "center_activity_review" => child > 0 && response >= 2 && report == 0 && reportRevision == 0,
                "center_activity_report" => child > 0 && response == 0 && report > 0 && reportRevision == 1,
                "center_activity_moderate" => response == 0 && ((report == 0 && child == 0 && reportRevision == 0 && activityRevision >= 2) || (report > 0 && child > 0 && reportRevision >= 2)),
                _ => false };
            Check(shape);
            if (!status)
            {
                Check(action == (string)request["action"]);
                long optional = N(request, "activityId", 0, long.MaxValue);
                Check(optional == 0 || activity == optional);
                long expected = N(request, "expectedRevision", 0, long.MaxValue);
                // SHA-256 over UTF-8 of the fixed prefix, a newline and the compact request JSON.
                // Convert.ToHexString returns uppercase, and the comparison is ordinal, so the
                // receipt must use uppercase hex and the same property order.
                string contract = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes("almanac.kindergarten\n" + request.ToString(Formatting.None))));
                Check((string)row["requestHash"] == contract);
                if (action == "center_activity_save")
                {
                    // A save raises the activity revision by one; a create goes from 0 to 1.
                    Check(activityRevision == expected + 1);
                }
                else if (action == "center_activity_answer" || action == "center_activity_review")
                {
                    // An answer or review leaves the activity revision unchanged and raises the
                    // response revision. A first answer sent with 0 must return 1.
                    Check(activityRevision == expected && child == N(request, "childId", 1, long.MaxValue) && response == N(request, "expectedResponseRevision", 0, long.MaxValue) + 1);
                }
                else if (action == "center_activity_report")
                {
                    Check(activityRevision == expected && child == N(request, "childId", 1, long.MaxValue));
                }
                else
                {
                    bool withdraw = (string)request["command"] == "withdraw";
                    // A withdraw raises the activity revision and leaves the report revision at 0.
                    // A resolve keeps the activity revision and raises the report revision;
                    // expectedReportRevision 1 must come back as 2.
                    Check(activityRevision == expected + (withdraw ? 1 : 0) && report == N(request, "reportId", 0, long.MaxValue) && child == N(request, "childId", 0, long.MaxValue) && reportRevision == (withdraw ? 0 : N(request, "expectedReportRevision", 1, long.MaxValue) + 1));
                }
            }
            // The receipt fields are appended to the header from Header.
            foreach (string key in new[] { "requestId", "requestHash", "operation", "activityId", "activityRevision", "childId", "responseRevision", "reportId", "reportRevision", "eventId" }) output[key] = row[key].DeepClone();
            return output;
        }

        /// <summary>
        /// Runs only when the server claims the action is allowed. The claim then requires a
        /// writable header, a published activity, a response not yet reviewed, and a due date not
        /// before businessDate. A null response makes the state check pass.
        /// </summary>
        private static void CanAnswer(JObject header, JObject activity, JObject response, bool flag)
        {
            if (!flag) return;
            Check((bool)header["canWrite"] && (string)activity["state"] == "published" && (string)response?["state"] != "reviewed");
            string due = (string)activity["dueDate"];
            Check(due.Length == 0 || string.CompareOrdinal(due, (string)header["businessDate"]) >= 0);
        }

        /// <summary>
        /// Entry point for checking a server result. The request is revalidated first, so the later
        /// casts on request fields are known to succeed.
        /// </summary>
        internal static JObject Validate(JObject request, JObject result, bool uncertain)
        {
            try
            {
                ValidateInput(request);
                string action = (string)request["action"];
                // Write actions return only the validated receipt.
                if (Writes.Contains(action)) return Receipt(request, result, false);
                JObject output = Header(request, result, action);
                IdentityScope scope = Scope(request);
                int role = (int)request["expectedActorRole"];
                if (action == "center_activity_status")
                {
                    RequestId(result);
                    Check((string)result["requestId"] == (string)request["requestId"]);
                    string status = S(result, "status", 16);
                    Check(status is "completed" or "unknown");
                    output["requestId"] = result["requestId"].DeepClone();
                    output["status"] = status;
                    if (status == "completed")
                    {
                        Check(result["receipt"] is JObject);
                        output["receipt"] = Receipt(request, (JObject)result["receipt"], true);
                    }
                    else
                    {
                        // An unknown status needs an explicit JSON null receipt; a missing key
                        // yields null and fails this check.
                        Check(result["receipt"]?.Type == JTokenType.Null);
                        output["receipt"] = JValue.CreateNull();
                    }
                    return output;
                }
                if (action == "center_activity_history") return History(request, result, output, scope, role);
                if (action is "center_activity_teacher_read" or "center_activity_child_read" or "center_activity_admin_read" or "center_activity_reports_read")
                {
                    // The page must echo the requested page.
                    Check(N(result, "page", 0, long.MaxValue) == N(request, "page", 0, long.MaxValue));
                    Flag(result, "hasMore");
                    Check(result["items"] is JArray array && array.Count <= 25);
                    output["page"] = result["page"].DeepClone();
                    output["hasMore"] = result["hasMore"].DeepClone();
                    if (action == "center_activity_reports_read")
                    {
                        RowId(scope, result, "childId", "ec_children");
                        output["childId"] = result["childId"].DeepClone();
                        output["items"] = Reports(scope, (JArray)result["items"], false);
                        // hasMore may be true only on a full page of 25.
                        Check(!(bool)result["hasMore"] || ((JArray)output["items"]).Count == 25);
                        return output;
                    }
                    // The teacher list must echo the requested date and term. It carries up to 200
                    // distinct children along with the staff scope.
                    if (role == (int)User_Role.Teacher)
                    {
                        Date(result, "date");
                        Check((string)result["date"] == (string)request["date"] && N(result, "termId", 1, long.MaxValue) == N(request, "termId", 1, long.MaxValue));
                        Hash(result, "staffScope");
                        Check(result["children"] is JArray children && children.Count <= 200);
                        JArray childOutput = new JArray();
                        HashSet<long> childIds = new HashSet<long>();
                        foreach (JToken value in (JArray)result["children"])
                        {
                            Check(value is JObject);
                            JObject child = (JObject)value;
                            Check(childIds.Add(RowId(scope, child, "id", "ec_children")));
                            S(child, "name", 500);
                            childOutput.Add(Keep(child, "id", "name"));
                        }
                        output["children"] = childOutput;
                        foreach (string key in new[] { "date", "termId", "staffScope" }) output[key] = result[key].DeepClone();
                    }
                    if (role == (int)User_Role.Student)
                    {
                        RowId(scope, result, "childId", "ec_children");
                        Flag(result, "assisted");
                        output["childId"] = result["childId"].DeepClone();
                        output["assisted"] = result["assisted"].DeepClone();
                    }
                    JArray items = new JArray();
                    HashSet<long> ids = new HashSet<long>();
                    foreach (JToken value in (JArray)result["items"])
                    {
                        Check(value is JObject);
                        JObject a = (JObject)value;
                        Check(ids.Add(N(a, "id", 1, long.MaxValue)));
                        // Student lists reject activities that are neither published nor closed.
                        JObject item = Meta(scope, a, false, role == (int)User_Role.Student);
                        if (role == (int)User_Role.Teacher)
                        {
                            // Each teacher item must belong to the requested term and date.
                            Check((long)a["termId"] == (long)request["termId"] && (string)a["date"] == (string)request["date"]);
                        }
                        if (role == (int)User_Role.Student)
                        {
                            long revision = N(a, "responseRevision", 0, int.MaxValue);
                            string state = S(a, "responseState", 16);
                            Check(state is "none" or "submitted" or "returned" or "reviewed");
                            // A revision of 0 goes with state none, and only with that state.
                            Check((revision == 0) == (state == "none"));
                            Flag(a, "canAnswer");
                            // A small object holding only the state lets CanAnswer apply its
                            // reviewed rule without a full response row.
                            CanAnswer(output, item, new JObject { ["state"] = state }, (bool)a["canAnswer"]);
                            foreach (string key in new[] { "responseRevision", "responseState", "canAnswer" }) item[key] = a[key].DeepClone();
                        }
                        else if (role <= (int)User_Role.Manager)
                        {
                            N(a, "teacherUserId", 1, int.MaxValue);
                            N(a, "openReports", 0, int.MaxValue);
                            item["teacherUserId"] = a["teacherUserId"].DeepClone();
                            item["openReports"] = a["openReports"].DeepClone();
                        }
                        items.Add(item);
                    }
                    // Student lists are exempt from the full-page rule.
                    if (role != (int)User_Role.Student) Check(!(bool)result["hasMore"] || items.Count == 25);
                    output["items"] = items;
                    return output;
                }
                Check(result["activity"] is JObject);
                JObject current = Meta(scope, (JObject)result["activity"], true, role == (int)User_Role.Student);
                // The activity must be exactly the requested id at exactly the expected revision;
                // a newer revision fails.
                Check(N(current, "id", 1, long.MaxValue) == N(request, "activityId", 1, long.MaxValue) && N(current, "revision", 1, long.MaxValue) == N(request, "expectedRevision", 1, long.MaxValue));
                output["activity"] = current;
                if (action == "center_activity_admin_get")
                {
                    N(result, "teacherUserId", 1, int.MaxValue);
                    Check(N(result, "reportPage", 0, long.MaxValue) == N(request, "reportPage", 0, long.MaxValue));
                    Flag(result, "hasMoreReports");
                    Check(result["reports"] is JArray);
                    // Passing the activity id means every report must belong to this activity.
                    JArray reports = Reports(scope, (JArray)result["reports"], true, (long)current["id"]);
                    Check(!(bool)result["hasMoreReports"] || reports.Count == 25);
                    foreach (string key in new[] { "teacherUserId", "reportPage", "hasMoreReports" }) output[key] = result[key].DeepClone();
                    output["reports"] = reports;
                    return output;
                }
                // Every other read action has returned above, so only get remains.
                Check(action == "center_activity_get");
                if (role == (int)User_Role.Student)
                {
                    RowId(scope, result, "childId", "ec_children");
                    Flag(result, "assisted");
                    Flag(result, "canAnswer");
                    Hash(result, "activityScope");
                    Check(result["response"] is JObject);
                    // The student sees only their own response, without the internal note.
                    JObject childResponse = Response((JObject)result["response"], (string)current["kind"], false);
                    ResponseOption(childResponse, current);
                    CanAnswer(output, current, childResponse, (bool)result["canAnswer"]);
                    Check(result["reports"] is JArray);
                    Flag(result, "hasMoreReports");
                    JArray childReports = Reports(scope, (JArray)result["reports"], false, (long)current["id"]);
                    Check(!(bool)result["hasMoreReports"] || childReports.Count == 25);
                    foreach (string key in new[] { "childId", "assisted", "canAnswer", "activityScope", "hasMoreReports" }) output[key] = result[key].DeepClone();
                    output["response"] = childResponse;
                    output["reports"] = childReports;
                    return output;
                }
                Hash(result, "staffScope");
                Flag(result, "canReturn");
                // canReturn is checked with the same rules as canAnswer, without a response row.
                CanAnswer(output, current, null, (bool)result["canReturn"]);
                long page = N(result, "responsePage", 0, 100000);
                Check(page == N(request, "responsePage", 0, long.MaxValue));
                // Both counts lie between 0 and 200, and responses cannot exceed targets.
                long target = N(result, "targetCount", 0, 200), totalResponses = N(result, "totalResponses", 0, 200);
                Check(totalResponses <= target);
                Flag(result, "hasMoreResponses");
                // With target 60, page 1 gives 60 > 50, so hasMoreResponses must be true; page 2
                // gives 60 > 75, so it must be false.
                Check((bool)result["hasMoreResponses"] == target > (page + 1) * 25);
                Check(result["targets"] is JArray targetValues);
                JArray targets = (JArray)result["targets"];
                // Rows expected on this page: with target 60, page 2 holds min(25, 60 - 50) = 10
                // rows and page 3 holds 0.
                Check(targets.Count == Math.Min(25L, Math.Max(0L, target - page * 25)));
                JArray targetOutput = new JArray();
                HashSet<long> targetIds = new HashSet<long>();
                foreach (JToken value in targets)
                {
                    Check(value is JObject);
                    JObject t = (JObject)value;
                    Check(targetIds.Add(RowId(scope, t, "childId", "ec_children")));
                    S(t, "name", 500);
                    Check(t["response"] is JObject);
                    JObject teacherResponse = Keep(t, "childId", "name");
                    teacherResponse["response"] = Response((JObject)t["response"], (string)current["kind"], true);
                    ResponseOption((JObject)teacherResponse["response"], current);
                    targetOutput.Add(teacherResponse);
                }
                Check(result["targetIds"] is JArray idValues);
                HashSet<long> allIds = new HashSet<long>();
                foreach (JToken value in ((JArray)result["targetIds"]))
                {
                    Check(value.Type == JTokenType.Integer && long.TryParse(value.ToString(), out long rowId) && rowId > 0 && allIds.Add(rowId));
                    EntityId.Read(scope, "ec_children", value);
                }
                // targetIds lists every target across all pages, so its size equals targetCount
                // and contains this page's children. The stored count may be larger but not
                // smaller.
                Check(allIds.Count == target && targetIds.IsSubsetOf(allIds) && N(result, "storedTargetCount", 0, 200) >= target);
                Check(result["totals"] is JArray);
                JArray totalOutput = new JArray();
                // A challenge has no options, so its totals must be an empty array.
                HashSet<string> choices = ((JArray)current["options"]).OfType<JObject>().Select(o => (string)o["id"]).ToHashSet();
                HashSet<string> seen = new HashSet<string>();
                long counted = 0;
                foreach (JToken value in (JArray)result["totals"])
                {
                    Check(value is JObject);
                    JObject t = (JObject)value;
                    string id = S(t, "id", 32);
                    Check(choices.Contains(id) && seen.Add(id));
                    counted += N(t, "count", 0, 200);
                    totalOutput.Add(Keep(t, "id", "count"));
                }
                // Each option appears once in totals. Counts never exceed totalResponses, and for
                // polls and self-assessments they equal it exactly.
                Check(seen.SetEquals(choices) && counted <= totalResponses && ((string)current["kind"] == "challenge" || counted == totalResponses));
                foreach (string key in new[] { "staffScope", "canReturn", "responsePage", "hasMoreResponses", "targetCount", "totalResponses", "storedTargetCount", "targetIds" }) output[key] = result[key].DeepClone();
                output["targets"] = targetOutput;
                output["totals"] = totalOutput;
                return output;
            }
            catch
            {
                // Every failure, including cast errors and null dereferences on malformed results,
                // is reported as one contract exception with a fixed user-facing message.
                throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain);
            }
        }

        /// <summary>
        /// Checks a page of up to 20 history events for one activity, newest first. The payload
        /// keys kept depend on the viewer's role.
        /// </summary>
        private static JObject History(JObject request, JObject result, JObject output, IdentityScope scope, int role)
        {
            // childId 0 echoes a request that asked for history across children.
            Check(N(result, "activityId", 1, long.MaxValue) == N(request, "activityId", 1, long.MaxValue) && N(result, "childId", 0, long.MaxValue) == N(request, "childId", 0, long.MaxValue));
            Flag(result, "hasMore");
            N(result, "nextBeforeId", 0, long.MaxValue);
            Check(result["items"] is JArray array && array.Count <= 20);
            JArray items = new JArray();
            long previous = long.MaxValue;
            foreach (JToken value in (JArray)result["items"])
            {
                Check(value is JObject);
                JObject item = (JObject)value;
                long id = N(item, "id", 1, long.MaxValue);
                // Ids strictly descend and stay below beforeId, unless beforeId is 0.
                Check(id < previous && ((long)request["beforeId"] == 0 || id < (long)request["beforeId"]));
                previous = id;
                long child = RowId(scope, item, "childId", "ec_children", 0);
                // An event has either no child (0) or the requested child.
                Check(child == 0 || child == (long)request["childId"]);
                N(item, "actorId", 1, int.MaxValue);
                long actorRole = N(item, "actorRole", (int)User_Role.Owner, (int)User_Role.Parent);
                Check(actorRole is (int)User_Role.Owner or (int)User_Role.Direktor or (int)User_Role.Manager or (int)User_Role.Teacher or (int)User_Role.Student);
                string kind = S(item, "kind", 24);
                Check(kind is "create" or "answer" or "review" or "report" or "edit" or "publish" or "close" or "withdraw" or "report-resolved" or "moderation");
                // Teachers never receive report events.
                Check(!(role == (int)User_Role.Teacher && (kind is "report" or "report-resolved")));
                N(item, "activityRevision", 1, int.MaxValue);
                // No event may come from a newer activity revision than the one being viewed.
                Check((long)item["activityRevision"] <= (long)request["expectedRevision"]);
                N(item, "responseRevision", 0, int.MaxValue);
                Instant(item, "at");
                Check(item["payload"] is JObject);
                JObject payload = (JObject)item["payload"], safe = new JObject();
                // Students receive only response and reply text; staff also get reason, content
                // and internalNote. Each kept field must be a string within its limit: 4000 for
                // instructions, 150 for title, 1000 for the rest. Empty strings are allowed.
                foreach (string name in role == (int)User_Role.Student ? new[] { "command", "state", "choice", "text", "feedback", "decision", "reply" } : new[] { "command", "state", "reason", "title", "kind", "instructions", "setting", "dueDate", "choice", "text", "feedback", "decision", "internalNote" })
                {
                    // An explicit JSON null is a token, not a C# null, so it reaches S and fails
                    // the string check.
                    if (payload[name] is not null)
                    {
                        S(payload, name, name == "instructions" ? 4000 : name == "title" ? 150 : 1000, true);
                        safe[name] = payload[name].DeepClone();
                    }
                }
                if (role == (int)User_Role.Student && payload["reportId"] is not null)
                {
                    RowId(scope, payload, "reportId", "center_activity_reports");
                    safe["reportId"] = payload["reportId"].DeepClone();
                }
                // Option lists in teacher history are checked as stored output, using the
                // payload's own kind, which must then be present.
                if (role == (int)User_Role.Teacher && payload["options"] is JArray options)
                {
                    string opKind = S(payload, "kind", 24);
                    safe["options"] = Options(options, opKind, false);
                }
                JObject entry = Keep(item, "id", "childId", "actorId", "actorRole", "kind", "activityRevision", "responseRevision", "at");
                entry["payload"] = safe;
                items.Add(entry);
            }
            // When hasMore is true there must be exactly 20 items, and nextBeforeId must equal the
            // last and smallest id so the next page continues below it. Otherwise nextBeforeId
            // must be 0.
            Check((bool)result["hasMore"] ? items.Count == 20 && (long)result["nextBeforeId"] == previous : (long)result["nextBeforeId"] == 0);
            output["activityId"] = result["activityId"].DeepClone();
            output["childId"] = result["childId"].DeepClone();
            output["items"] = items;
            output["hasMore"] = result["hasMore"].DeepClone();
            output["nextBeforeId"] = result["nextBeforeId"].DeepClone();
            return output;
        }
    }
}
