/*
 * Checks that a portal response from the server matches a per-role field schema, and builds a new
 * JObject that holds only the fields that schema lists. It also picks the section a role opens
 * first for a navigation key, and checks that the ids a save action targets appear in a projected
 * scope. Project throws AlmanacContractException on any mismatch. RequireTarget throws
 * DesktopAccessException when a target cannot be found in the scope.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;
internal static class SchoolPortalContract
{
    /// <summary>
    /// Any role and key pair not listed here returns null.
    /// </summary>
    internal static string InitialSection(User_Role role, string key) => (role, key) switch
    {
        (User_Role.Teacher, "teaching_records" or "teacher_cabinet") => "person",
        (User_Role.Teacher, "homework_assignments") => "homework_assignments",
        (User_Role.Teacher, "official_grades") => "official_grades",
        (User_Role.Teacher, "teacher_attendance") => "attendance_entries",
        (User_Role.Student, "student_portal") => "homework_assignments",
        (User_Role.Student, "adaptive_practice") => "practice_questions",
        (User_Role.Parent, "parent_portal") => "students",
        _ => null,
    };
    /// <summary>
    /// Each property under roles[role] maps a section key to a JSON array of field names. The names
    /// are joined with spaces, and Project splits them back apart. A role with no entry throws
    /// instead of giving an empty schema.
    /// </summary>
    static Dictionary<string, string> Schema(int role)
    {
        var source = PublicResponsePrivacy.Schema.Value["roles"]?[role.ToString()] as JObject;
        if (source == null) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.");
        return source.Properties().ToDictionary(p => p.Name, p => string.Join(' ', ((JArray)p.Value).Values<string>()), StringComparer.Ordinal);
    }
    /// <summary>
    /// The uncertain flag is passed on to every contract exception and to
    /// PublicResponsePrivacy.Choices. Practice feedback is left out unless allowFeedback is true.
    /// </summary>
    internal static JObject Project(JObject result, bool uncertain, bool allowFeedback = false)
    {
        void Require(bool ok) { if (!ok) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", uncertain); }
        // The role must be a JSON integer whose text is 23, 24 or 25. Any other value is rejected
        // before the schema lookup.
        Require(result["role"]?.Type == JTokenType.Integer && result["role"].ToString() is "23" or "24" or "25");
        Require(result["publicPortalVersion"]?.Type == JTokenType.Integer && result.Value<int>("publicPortalVersion") == 1);
        int role = result.Value<int>("role");
        // Top-level fields of result that are not handled below are never copied into clean.
        var clean = new JObject { ["role"] = role, ["publicPortalVersion"] = 1 };
        // The scope pair is optional, but if either field is present both must be valid: version
        // 1, and a string of exactly 64 hex digits. A 63-character value fails.
        if (result["portalScope"] != null || result["portalScopeVersion"] != null) {
            Require(result["portalScopeVersion"]?.Type == JTokenType.Integer && result.Value<int>("portalScopeVersion") == 1);
            var scopeValue = result["portalScope"];
            Require(scopeValue?.Type == JTokenType.String && result.Value<string>("portalScope") is { Length: 64 } scope && scope.All(Uri.IsHexDigit));
            clean["portalScope"] = result["portalScope"].DeepClone();
            clean["portalScopeVersion"] = 1;
        }
        if (role == (int)User_Role.Parent) {
            Require(result["guardianRightsVersion"]?.Type == JTokenType.Integer && result.Value<int>("guardianRightsVersion") == 1);
            clean["guardianRightsVersion"] = 1;
        }
        // Every schema section is required except the listed optional ones. A missing optional
        // section is left out of clean rather than set to an empty array.
        foreach (var (key, fields) in Schema(role)) {
            if (result[key] == null) {
                if (key is "practice_goals" or "recommendations" or "assigned_tests" || (role == (int)User_Role.Parent && key == "practice_states")) continue;
                Require(false);
            }
            Require(result[key] is JArray); var values = (JArray)result[key];
            // Row ids must be positive integers. Duplicate ids are rejected for every role except
            // Teacher.
            Require(values.Count <= 10_000); var copied = new JArray(); var ids = new HashSet<long>();
            // For parent student rows, canView and canCommunicate must both be booleans and at
            // least one must be true. A row with both false rejects the whole response. An id too
            // large for a long fails TryParse and is rejected.
            foreach (var token in values) { Require(token is JObject); var source=(JObject)token; Require(source["id"]?.Type == JTokenType.Integer && long.TryParse(source["id"].ToString(), out var rowId) && rowId>0); Require(role==(int)User_Role.Teacher || ids.Add(source.Value<long>("id"))); if(role==(int)User_Role.Parent && key=="students") { Require(source["canView"]?.Type==JTokenType.Boolean && source["canCommunicate"]?.Type==JTokenType.Boolean); Require(source.Value<bool>("canView") || source.Value<bool>("canCommunicate"));}
                var row = new JObject();
                // Only schema-listed fields are copied, and missing ones are skipped rather than
                // set to null. Nested objects and arrays are rejected, and strings longer than
                // textMaxLength are rejected.
                foreach (var field in fields.Split(' ')) { var value = source[field]; if (value == null) continue;
                    Require(value.Type is JTokenType.String or JTokenType.Integer or JTokenType.Float or JTokenType.Boolean or JTokenType.Null); Require(value.Type!=JTokenType.String || value.Value<string>().Length<=PublicResponsePrivacy.Schema.Value.Value<int>("textMaxLength"));
                    row[field] = field == "choices_json" ? PublicResponsePrivacy.Choices(value, uncertain) : value.DeepClone(); }
                copied.Add(row);
            }
            // This check runs after the rows are copied, so a person section with zero rows or two
            // rows still fails the whole projection.
            if (key == "person") Require(values.Count == 1);
            clean[key] = copied;
        }
        // Feedback is copied only when the caller allows it and the role is Student. Otherwise it
        // is silently dropped rather than rejected.
        if (allowFeedback && result["practice_feedback"] is JObject f && role == (int)User_Role.Student)
        {
            // The explanation must be present as a string or as JSON null. If it is absent, the
            // nullable Type matches neither case and the check fails.
            Require(f["correct"]?.Type == JTokenType.Boolean && f["explanation"]?.Type is JTokenType.String or JTokenType.Null);
            Require(f["explanation"]?.Type != JTokenType.String || f.Value<string>("explanation").Length <= PublicResponsePrivacy.Schema.Value.Value<int>("textMaxLength"));
            clean["practice_feedback"] = new JObject { ["correct"] = f["correct"].DeepClone(), ["explanation"] = f["explanation"]?.DeepClone() };
        }
        return clean;
    }
    /// <summary>
    /// Each id that an action needs must be a positive JSON integer and must equal the id of some
    /// row in the named table of the scope.
    /// </summary>
    internal static void RequireTarget(JObject scope, string action, JObject fields)
    {
        bool Has(string table, string key) => fields[key]?.Type == JTokenType.Integer && fields.Value<long>(key) > 0 &&
            ((JArray)scope[table]).OfType<JObject>().Any(r => r.Value<long>("id") == fields.Value<long>(key));
        bool proven = action switch
        {
            "teacher.homework" => Has("classes", "classId") && Has("subjects", "subjectId"),
            "teacher.grade" => Has("students", "studentId") && Has("subjects", "subjectId"),
            "teacher.attendance" or "parent.message" or "parent.excuse" => Has("students", "studentId"),
            "student.practice.answer" => Has("practice_questions", "questionId"),
            _ => false,
        };
        // A stale parent capability must not authorize communication for a
        // child that the newly read public contract no longer exposes.
        if (proven && action is "parent.message" or "parent.excuse") proven = ((JArray)scope["students"]).OfType<JObject>().Any(r => r.Value<long>("id") == fields.Value<long>("studentId") && r.Value<bool?>("canCommunicate") == true);
        // Unknown actions are never proven, so they always end here with the same exception as a
        // missing target.
        if (!proven) throw new DesktopAccessException();
    }
}
