/*
 * Decides which desktop tasks and stored actions each user role may perform, and signals a refusal
 * by throwing DesktopAccessException. The roles allowed for each task come from a JSON catalog
 * that is read once, on first use. If that catalog is unreadable or has the wrong header, every
 * task lookup fails, so access is denied by default. Allows is the base check. Require, CanReplay,
 * RequirePortal and RequireKindergarten add role limits, profile flags and SensitiveDataAccess
 * checks on top of it. RequirePortalResult and RequireDailyResult check that fields in server
 * replies match the caller's role.
 */
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Linq;
using root;

namespace Almanac;

internal static class DesktopAccessPolicy
{
    /// <summary>The role of a kindergarten teacher, whose daily saves are re-checked against a fresh portal read.</summary>
    internal const User_Role KindergartenTeacher = User_Role.Teacher;
    /// <summary>
    /// The fixed message carried by every DesktopAccessException. Nothing in this class varies the
    /// message per task.
    /// </summary>
    internal const string Denied = "Немате право за оваа задача со избраната улога. Потребно е соодветно серверско овластување.";
    /// <summary>
    /// Lazy runs the factory at most once, on the first read of Value, and every later check reuses
    /// the parsed catalog. Any exception, such as a missing file, bad JSON, or a missing or
    /// non-numeric version, is caught inside the factory. The fallback is then cached instead of
    /// the exception.
    /// </summary>
    private static readonly Lazy<JObject> Rules = new(() =>
    {
        try
        {
            var data = JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "desktop-access.json")));
            // The catalog is accepted only when version is 1, default is "deny" and tasks is an
            // array. Any other shape yields an empty object, which has no "tasks", so Allows
            // returns false for every role and task.
            return (int)data["version"] == 1 && (string)data["default"] == "deny" && data["tasks"] is JArray t ? data : new JObject();
        }
        catch { return new JObject(); }
    });
    /// <summary>
    /// Translates a role into the lowercase name used in the catalog's allow lists. Any role not
    /// listed maps to null, which makes Allows refuse it.
    /// </summary>
    private static string Role(User_Role role) => role switch
    {
        User_Role.Owner => "owner",
        User_Role.Direktor => "director",
        User_Role.Manager => "manager",
        User_Role.Teacher => "teacher",
        User_Role.Student => "student",
        User_Role.Parent => "parent",
        _ => null
    };
    /// <summary>
    /// True only for the six roles that have a catalog name.
    /// </summary>
    internal static bool Known(User_Role role) => Role(role) != null;
    internal static bool Allows(User_Role role, string task)
    {
        var actor = Role(role);
        // Collects every catalog entry whose id equals the task exactly. Entries that are not JSON
        // objects are ignored.
        var rows = Rules.Value["tasks"] is JArray all ? all.OfType<JObject>().Where(t => (string)t["id"] == task).ToArray() : [];
        // Access needs exactly one matching entry, so a missing id and a duplicated id both deny.
        // A missing or non-array allow list counts as empty. Names are compared ordinally, so case
        // matters. Example: Teacher with task teacher_portal and allow ["teacher","parent"] gives
        // true, but "Teacher" in the list would not match.
        return actor != null && rows.Length == 1 && (rows[0]["allow"] as JArray ?? new JArray()).Values<string>().Contains(actor, StringComparer.Ordinal);
    }
    /// <summary>
    /// Turns a false from Allows into a DesktopAccessException, which callers use as a guard before
    /// doing work.
    /// </summary>
    internal static void Require(User_Role role, string task) { if (!Allows(role, task)) throw new DesktopAccessException(); }

    /// <summary>
    /// CanReplay decides whether a stored action may be sent again for this role. Unknown actions
    /// return false. Finance replays also need financial Write, and location saves also need
    /// Owner or Direktor.
    /// </summary>
    internal static bool CanReplay(User_Role role, string action) => action switch
    {
        "portal_save" => Allows(role, "kg_daily_write"),
        "admission_save" or "admission_submit" => Allows(role, "admissions_prepare"),
        "admission_sign" or "admission_reject" or "admission_return" or "admission_approve" or "admission_template_save" => Allows(role, "admissions_approve"),
        "center_identity_link" or "center_identity_unlink" => Allows(role, "governance"),
        "center_finance_save" => Allows(role, "finance") && SensitiveDataAccess.Allows(role, "financial", SensitiveDataAccess.Operation.Write),
        "center_attendance_save" => Allows(role, "center_bulk_attendance"),
        "center_visit_save" => Allows(role, "center_visits"),
        "center_finance_location_save" => role is User_Role.Owner or User_Role.Direktor && Allows(role, "finance") && SensitiveDataAccess.Allows(role, "financial", SensitiveDataAccess.Operation.Write),
        "center_payer_save" => Allows(role, "finance") && SensitiveDataAccess.Allows(role, "financial", SensitiveDataAccess.Operation.Write),
        "center_price_save" => Allows(role, "finance") && SensitiveDataAccess.Allows(role, "financial", SensitiveDataAccess.Operation.Write),
        "center_session_save" => role == User_Role.Teacher && Allows(role, "teacher_portal"),
        "center_staff_save" => role == User_Role.Teacher && Allows(role, "teacher_portal"),
        "center_activity_save" or "center_activity_review" => role == User_Role.Teacher && Allows(role, "teacher_portal"),
        "center_activity_answer" or "center_activity_report" => role == User_Role.Student && Allows(role, "student_portal"),
        "center_activity_moderate" => Allows(role, "governance"),
        "center_notice_save" => Allows(role, "governance"),
        "center_notice_seen" => role is User_Role.Teacher or User_Role.Student or User_Role.Parent && Allows(role, role == User_Role.Student ? "student_portal" : role == User_Role.Parent ? "parent_portal" : "teacher_portal"),
        "center_makeup_save" => Allows(role, "governance"),
        "center_schedule_save" => Allows(role, "governance"),
        "center_resource_save" => Allows(role, "governance"),
        "center_safety_save" => Allows(role, "governance") && SensitiveDataAccess.Allows(role, "health", SensitiveDataAccess.Operation.Write) && SensitiveDataAccess.Allows(role, "guardianship", SensitiveDataAccess.Operation.Write),
        "center_publication_save" or "center_publication_revoke" => Allows(role, "governance"),
        _ => false
    };

    /// <summary>
    /// The reply's numeric role must equal the enum value of the caller's role. A reply for a
    /// different role is rejected even if its content would otherwise be valid.
    /// </summary>
    internal static void RequirePortalResult(User_Role role, JObject result) { if (result.Value<int>("role") != (int)role) throw new DesktopAccessException(); }
    /// <summary>
    /// Maps the caller to the section kind that a daily reply must report: staff for Teacher,
    /// guardian for Parent, admin for administrators. Any other role gets no section and is always
    /// rejected.
    /// </summary>
    internal static void RequireDailyResult(User_Role role, JObject result)
    {
        // The explicit role cases are checked before SchoolModuleAccess.IsAdministrator, so
        // Teacher and Parent never reach that call.
        var sections = role switch { User_Role.Teacher => "staff", User_Role.Parent => "guardian", _ => SchoolModuleAccess.IsAdministrator(role) ? "admin" : "" };
        // canWrite must be a real JSON boolean, so a string "true" fails. It must be true for
        // staff and admin and false for guardian. Example: Parent with kind guardian and canWrite
        // false passes, while the same reply with canWrite true throws.
        if (sections == "" || (string)result["kind"] != sections || result["canWrite"]?.Type != JTokenType.Boolean || (bool)result["canWrite"] != (sections != "guardian")) throw new DesktopAccessException();
    }
    internal static void RequirePortal(User_Role role, string action = null)
    {
        // Each portal role has its own catalog task. Other roles get no portal task name and fall
        // through to Require with it.
        var task = role == User_Role.Teacher ? "teacher_portal" : role == User_Role.Student ? "student_portal" : role == User_Role.Parent ? "parent_portal" : "";
        Require(role, task);
        // When an action is given, it must be on the role's own list, and any non-portal role is
        // always rejected by the trailing true. A null action skips this list entirely.
        if (action != null && (role == User_Role.Teacher ? action is not ("teacher.homework" or "teacher.attendance" or "teacher.grade") : role == User_Role.Student ? action != "student.practice.answer" : role == User_Role.Parent ? action is not ("parent.message" or "parent.excuse") : true)) throw new DesktopAccessException();
    }

    /// <summary>
    /// Contract checks run in a fixed order, and the first contract whose Handles accepts the data
    /// decides the outcome and returns. Most branches validate the input first and then require
    /// expectedActorRole to equal the caller's role. Requests that no contract claims fall through
    /// to the action- and module-based rules at the end.
    /// </summary>
    internal static void RequireKindergarten(User_Role role, JObject data, JObject profile)
    {
        if (CenterFinanceContract.Handles(data))
        {
            CenterFinanceContract.ValidateInput(data);
            // canManage must be exactly true; a missing, null or false flag denies. Finance needs
            // both the finance task and financial data rights.
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "finance");
            // The operation follows the action: center_finance_export needs Export,
            // center_finance_save needs Write, and any other finance action needs only Read.
            SensitiveDataAccess.Require(role, "financial", (string)data["action"] == "center_finance_export" ? SensitiveDataAccess.Operation.Export : (string)data["action"] == "center_finance_save" ? SensitiveDataAccess.Operation.Write : SensitiveDataAccess.Operation.Read);
            return;
        }
        if (CenterBulkAttendanceContract.Handles(data))
        {
            CenterBulkAttendanceContract.ValidateInput(data);
            // Teacher is exempt from the canManage profile check here. Every other role needs a
            // managing profile.
            if (data.Value<int>("expectedActorRole") != (int)role || (role != User_Role.Teacher && (profile == null || ((bool?)profile["canManage"]) != true))) throw new DesktopAccessException();
            Require(role, "center_bulk_attendance");
            return;
        }
        if (CenterVisitContract.Handles(data))
        {
            CenterVisitContract.ValidateInput(data);
            // Visits use the same Teacher exemption from the canManage check as bulk attendance.
            if (data.Value<int>("expectedActorRole") != (int)role || (role != User_Role.Teacher && (profile == null || ((bool?)profile["canManage"]) != true))) throw new DesktopAccessException();
            Require(role, "center_visits");
            return;
        }
        if (CenterFinanceLocationContract.Handles(data))
        {
            CenterFinanceLocationContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "finance");
            // Only center_finance_location_save needs financial Write; every other location action
            // is checked for Read.
            SensitiveDataAccess.Require(role, "financial", (string)data["action"] == "center_finance_location_save" ? SensitiveDataAccess.Operation.Write : SensitiveDataAccess.Operation.Read);
            return;
        }
        if (CenterPayerContract.Handles(data))
        {
            CenterPayerContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "finance");
            // Only center_payer_save needs financial Write; other payer actions need Read.
            SensitiveDataAccess.Require(role, "financial", (string)data["action"] == "center_payer_save" ? SensitiveDataAccess.Operation.Write : SensitiveDataAccess.Operation.Read);
            return;
        }
        if (CenterPricingContract.Handles(data))
        {
            CenterPricingContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "finance");
            // Only center_price_save needs financial Write; other pricing actions need Read.
            SensitiveDataAccess.Require(role, "financial", (string)data["action"] == "center_price_save" ? SensitiveDataAccess.Operation.Write : SensitiveDataAccess.Operation.Read);
            return;
        }
        if (CenterSessionContract.Handles(data))
        {
            CenterSessionContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role) throw new DesktopAccessException();
            // Teachers reach sessions through their portal without any profile check. Every other
            // role needs governance and a managing profile.
            if (role == User_Role.Teacher) { Require(role, "teacher_portal"); return; }
            Require(role, "governance");
            if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            return;
        }
        if (CenterNoticeContract.Handles(data))
        {
            CenterNoticeContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role) throw new DesktopAccessException();
            // Owner, Direktor and Manager manage notices through governance with a managing
            // profile. Other roles pass through RequirePortal with no action, so only the portal
            // task is checked.
            if (role is User_Role.Owner or User_Role.Direktor or User_Role.Manager)
            { Require(role, "governance"); if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException(); }
            else RequirePortal(role);
            return;
        }
        if (CenterMakeupContract.Handles(data))
        {
            CenterMakeupContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "governance");
            return;
        }
        if (CenterScheduleContract.Handles(data))
        {
            CenterScheduleContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "governance");
            return;
        }
        if (CenterResourceContract.Handles(data))
        {
            CenterResourceContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role || profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            Require(role, "governance");
            return;
        }
        if (CenterSafetyContract.Handles(data))
        {
            CenterSafetyContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role) throw new DesktopAccessException();
            if (role == User_Role.Teacher)
            {
                // Teachers get staff-level safety reads through the portal plus a dedicated task,
                // with no health or guardianship checks.
                RequirePortal(role);
                Require(role, "center_safety_staff_read");
                return;
            }
            Require(role, "governance");
            if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            // Every non-teacher safety request needs read rights on both health and guardianship.
            // A save also needs write rights on both, so a role with read-only health access can
            // view but not save.
            SensitiveDataAccess.Require(role, "health", SensitiveDataAccess.Operation.Read);
            SensitiveDataAccess.Require(role, "guardianship", SensitiveDataAccess.Operation.Read);
            if ((string)data["action"] == "center_safety_save")
            {
                SensitiveDataAccess.Require(role, "health", SensitiveDataAccess.Operation.Write);
                SensitiveDataAccess.Require(role, "guardianship", SensitiveDataAccess.Operation.Write);
            }
            return;
        }
        if (CenterActivityContract.Handles(data))
        {
            CenterActivityContract.ValidateInput(data);
            if (data.Value<int>("expectedActorRole") != (int)role) throw new DesktopAccessException();
            // This branch relies on the numeric order of User_Role. Every role whose value is at
            // or below Manager takes the governance path, and all others go through the portal
            // checks.
            if ((int)role <= (int)User_Role.Manager) { Require(role, "governance"); if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException(); }
            else RequirePortal(role);
            return;
        }
        if (CenterFamilyContracts.Handles(data))
        {
            // A family read is the only family action open to portal roles; every other family
            // action needs governance and a managing profile.
            if ((string)data["action"] == "center_family_read")
            {
                // A family read is limited to Student and Parent, each through their own portal
                // task.
                if ((int)role is not ((int)User_Role.Student or (int)User_Role.Parent)) throw new DesktopAccessException();
                RequirePortal(role);
            }
            else
            {
                Require(role, "governance");
                if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
            }
            return;
        }
        var centerAction = (string)data["action"];
        // These staff workspace actions are settled before SensitiveDataAccess.RequireKindergarten
        // runs, so they are limited to Teacher with the teacher portal task only.
        if (centerAction is "center_staff_workspace" or "center_staff_save" or "center_staff_status" or "center_staff_lessons" or "center_staff_lesson" or "center_staff_material") { if (role != User_Role.Teacher) throw new DesktopAccessException(); Require(role, "teacher_portal"); return; }
        // Every request still unmatched at this point goes through the data-level sensitivity
        // check before any action rule is applied.
        SensitiveDataAccess.RequireKindergarten(role, data);
        var action = (string)data["action"] ?? "";
        // Saving, finalizing or archiving consents is refused with a contract exception rather
        // than an access denial. This happens whatever the caller's role.
        if ((string)data["module"] == "consents" && action is "save" or "finalize" or "archive") throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.", false);
        // Reading the profile needs only the home task and no profile flag.
        if (action == "profile") { Require(role, "home"); return; }
        if (action == "center_staff_read") { if (role != User_Role.Teacher) throw new DesktopAccessException(); Require(role, "teacher_portal"); return; }
        if (action is "center_staff_workspace" or "center_staff_save" or "center_staff_status" or "center_staff_lessons" or "center_staff_lesson" or "center_staff_material") { if (role != User_Role.Teacher) throw new DesktopAccessException(); Require(role, "teacher_portal"); return; }
        if (action.StartsWith("center_identity_", StringComparison.Ordinal)) { Require(role, "governance"); if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException(); return; }
        // Daily portal reads and saves are checked only against their catalog tasks, without a
        // profile flag.
        if (action == "portal") { Require(role, "kg_daily_read"); return; }
        if (action == "portal_save") { Require(role, "kg_daily_write"); return; }
        if (action.StartsWith("complaint_", StringComparison.Ordinal))
        {
            // Only these four complaint actions exist; any other complaint_ action is denied
            // before the task is checked.
            if (action is not ("complaint_page" or "complaint_options" or "complaint_history" or "complaint_save")) throw new DesktopAccessException();
            Require(role, "complaints");
            return;
        }
        if (action.StartsWith("admission_", StringComparison.Ordinal))
        {
            if (action is not ("admission_page" or "admission_save" or "admission_sign" or "admission_get" or "admission_search" or "admission_submit" or "admission_reject" or "admission_return" or "admission_history" or "admission_approve" or "admission_print" or "admission_template_page" or "admission_template_save" or "admission_template_get" or "admission_template_history")) throw new DesktopAccessException();
            // Signing, approving, rejecting, returning and every admission_template_ action count
            // as approval work. Example: admission_template_page needs admissions_approve and
            // canApproveAdmissions, while admission_print needs admissions_prepare and
            // canPrepareAdmissions.
            var approval = action is "admission_approve" or "admission_reject" or "admission_return" or "admission_sign" || action.StartsWith("admission_template_", StringComparison.Ordinal);
            Require(role, approval ? "admissions_approve" : "admissions_prepare");
            if (profile == null || ((bool?)profile[approval ? "canApproveAdmissions" : "canPrepareAdmissions"]) != true) throw new DesktopAccessException();
            return;
        }
        // The fallback task comes from the module first: health maps to health, and charges,
        // payments or reports map to finance. Otherwise the listed setup actions and any action
        // starting with year or period map to governance, and everything else maps to
        // administration. Example: module classes with action year_close maps to governance.
        var task = (string)data["module"] switch { "health" => "health", "charges" or "payments" or "reports" => "finance", _ => action is "set_type" or "institution_save" or "identity_options" or "language_add" or "language_delete" or "identity_unlink" or "identity_link" || action.StartsWith("year", StringComparison.Ordinal) || action.StartsWith("period", StringComparison.Ordinal) ? "governance" : "administration" };
        Require(role, task);
        // Every fallback task also needs a managing profile, so a role allowed by the catalog is
        // still refused without canManage.
        if (profile == null || ((bool?)profile["canManage"]) != true) throw new DesktopAccessException();
    }
}

/// <summary>
/// The single exception type for refusals, built with a fixed error code and the shared denial
/// message.
/// </summary>
internal sealed class DesktopAccessException : AlmanacApiException
{
    public DesktopAccessException() : base("client-access-denied", DesktopAccessPolicy.Denied, false) { }
}
