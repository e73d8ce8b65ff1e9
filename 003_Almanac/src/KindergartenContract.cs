/*
 * Checks a server profile's JSON shape, then checks that a request only uses features whose
 * version entries the profile announces. Require always runs ValidateProfile first, so its later
 * casts and key lookups can rely on the shape checked there. It then maps the request's action,
 * command, entity and module keys to named version entries, which are passed to
 * AlmanacContract.RequireVersion. Education-center features also go through a local helper that
 * rejects any profile whose institutionType is not education_center. Failures detected here raise
 * AlmanacContractException with false as the second argument; success returns nothing.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Almanac
{
    // Checks that the server profile supports the requested action before it is sent.
    internal static class KindergartenContract
    {
        // The profile's modules, fields and options must be well formed and their keys unique.
        internal static void ValidateProfile(JObject profile)
        {
            // The token type is checked before Value<string> reads it, so a missing or numeric
            // institutionType is rejected instead of being converted to text.
            if (profile["institutionType"]?.Type != JTokenType.String
                || profile.Value<string>("institutionType") is not "school" and not "kindergarten" and not "education_center")
                throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // Types are exact: a revision written as 3.0 has type Float and fails. The pattern
            // also binds modules for the checks below.
            if (profile["revision"]?.Type != JTokenType.Integer
                || profile["canManage"]?.Type != JTokenType.Boolean
                || profile["modules"] is not JArray modules)
                throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // This must run before the Cast<JObject> calls below, which would throw
            // InvalidCastException on a non-object entry.
            if (modules.Any(module => module is not JObject moduleForm
                || moduleForm["key"]?.Type != JTokenType.String
                || moduleForm["fields"] is not JArray))
                throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            // Keys are compared ordinally and case-sensitively, so "Groups" and "groups" may
            // coexist but two "groups" entries fail. An empty module key passes here, unlike field
            // keys.
            if (modules.Cast<JObject>().GroupBy(module => module.Value<string>("key"), StringComparer.Ordinal)
                .Any(group => group.Count() != 1))
                throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
            foreach (JObject module in modules.Cast<JObject>())
            {
                // The cast cannot fail because the module check above required fields to be an
                // array.
                JArray fields = (JArray)module["fields"];
                // A field key must be a non-blank string, so " " fails. The required, ref and
                // options properties may be absent or explicit JSON null; any other type fails.
                if (fields.Any(field => field is not JObject fieldForm
                    || fieldForm["key"]?.Type != JTokenType.String
                    || string.IsNullOrWhiteSpace(fieldForm.Value<string>("key"))
                    || fieldForm["type"]?.Type != JTokenType.String
                    || fieldForm["required"] is { Type: not (JTokenType.Boolean or JTokenType.Null) }
                    || fieldForm["ref"] is { Type: not (JTokenType.String or JTokenType.Null) }
                    || fieldForm["options"] is { Type: not (JTokenType.Array or JTokenType.Null) }))
                    throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                // Field keys only need to be unique within one module; the same key may appear in
                // different modules.
                if (fields.Cast<JObject>().GroupBy(field => field.Value<string>("key"), StringComparer.Ordinal)
                    .Any(group => group.Count() != 1))
                    throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                foreach (JObject field in fields.Cast<JObject>())
                {
                    // A JSON null options value is a JValue, not a JArray, so it is skipped like a
                    // missing one.
                    if (field["options"] is not JArray options) continue;
                    // Only the value property of an option is checked; other option properties are
                    // not inspected.
                    if (options.Any(option => option is not JObject optionForm || optionForm["value"]?.Type != JTokenType.String))
                        throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                    if (options.Cast<JObject>().GroupBy(option => option.Value<string>("value"), StringComparer.Ordinal)
                        .Any(group => group.Count() != 1))
                        throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
                }
            }
        }

        // Every action and requested module must be covered by the versions the profile announces.
        internal static void Require(JObject profile, JObject request)
        {
            // Validating on every call makes later casts such as (JArray)profile["modules"] safe.
            ValidateProfile(profile);
            // A missing action becomes an empty string, so the StartsWith calls cannot throw; an
            // empty action matches none of the action comparisons written here.
            string action = request.Value<string>("action") ?? "";
            bool center = profile.Value<string>("institutionType") == "education_center";

            // The local helper captures center. A kindergarten or school profile gets the
            // unavailable-feature error before any version lookup for that feature happens.
            void CenterVersion(JObject form)
            {
                if (!center) throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.", false);
                // Every call site in this method passes the profile itself as form.
                AlmanacContract.RequireVersion(form, "educationCenterVersion");
            }

            // A center profile must announce educationCenterVersion whatever the action, so even a
            // "years" request fails without it.
            if (center) AlmanacContract.RequireVersion(profile, "educationCenterVersion");
            // The portal and its identity operations are available to kindergartens only.
            if (action == "portal" || action == "portal_save" || action == "identity_options" || action == "identity_link" || action == "identity_unlink")
            {
                // Schools and education centers are both rejected here, before the portal version
                // is looked up.
                if (profile.Value<string>("institutionType") != "kindergarten") throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.", false);
                AlmanacContract.RequireVersion(profile, "kindergartenPortalVersion");
            }
            // Matches "years" and any "year_" action, for example "year_close".
            if (action == "years" || action.StartsWith("year_", StringComparison.Ordinal)) AlmanacContract.RequireVersion(profile, "yearLifecycleVersion");
            if (action == "group_options" || action == "institution_save" || action == "language_add" || action == "language_delete") AlmanacContract.RequireVersion(profile, "groupConfigurationVersion");
            // Period actions need the center check first, then the period list version.
            if (action == "periods" || action.StartsWith("period_", StringComparison.Ordinal)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "periodListVersion"); }
            if (action.StartsWith("admission_", StringComparison.Ordinal)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerAdmissionVersion"); }
            if (action is "center_curriculum_get" or "center_curriculum_set") { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerCurriculumVersion"); }
            if (action.StartsWith("center_identity_", StringComparison.Ordinal)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerIdentityVersion"); }
            if (action == "center_staff_read") { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerStaffReadVersion"); }
            // The return ends Require, so staff write actions skip all later action checks and the
            // module checks entirely.
            if (action is "center_staff_workspace" or "center_staff_save" or "center_staff_status") { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerStaffWriteVersion"); return; }
            // center_family_read needs the read version; any other request these family contracts
            // handle needs the publication version.
            if (CenterFamilyContracts.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, action == "center_family_read" ? "centerFamilyReadVersion" : "centerPublicationVersion"); return; }
            if (CenterStaffMaterialsContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerStaffMaterialsVersion"); return; }
            if (CenterActivityContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerActivityVersion"); return; }
            // Finance requirements add up: action center_finance_report with entity credit_note
            // needs centerFinanceVersion, centerFinanceReportsVersion and centerCreditVersion.
            if (CenterFinanceContract.Handles(request))
            {
                CenterVersion(profile);
                AlmanacContract.RequireVersion(profile, "centerFinanceVersion");
                if (request.Value<string>("command") == "recover_refund") AlmanacContract.RequireVersion(profile, "centerRefundRecoveryVersion");
                if (action == "center_finance_report") AlmanacContract.RequireVersion(profile, "centerFinanceReportsVersion");
                if (action == "center_finance_export") AlmanacContract.RequireVersion(profile, "centerFinanceExportVersion");
                if (request.Value<string>("entity") == "bank_statement") AlmanacContract.RequireVersion(profile, "centerBankVersion");
                // A missing entity is passed to StaffEntity as an empty string rather than null.
                if (CenterFinanceContract.StaffEntity(request.Value<string>("entity") ?? "")) AlmanacContract.RequireVersion(profile, "centerStaffFinanceVersion");
                if (request.Value<string>("entity") == "contract_closure") AlmanacContract.RequireVersion(profile, "centerContractClosureVersion");
                if (request.Value<string>("entity") == "package_closure") AlmanacContract.RequireVersion(profile, "centerPackageClosureVersion");
                if (request.Value<string>("entity") == "credit_note") AlmanacContract.RequireVersion(profile, "centerCreditVersion");
                if (request.Value<string>("entity") == "refund_correction") AlmanacContract.RequireVersion(profile, "centerRefundCorrectionVersion");
                // The return means finance requests skip the module checks below.
                return;
            }
            if (CenterBulkAttendanceContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerBulkAttendanceVersion"); return; }
            if (CenterVisitContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerVisitVersion"); return; }
            if (CenterFinanceLocationContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerFinanceLocationVersion"); return; }
            if (CenterPayerContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerPayerVersion"); return; }
            if (CenterPricingContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerPricingVersion"); return; }
            if (CenterSessionContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerSessionReportVersion"); return; }
            if (CenterNoticeContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerNoticeVersion"); return; }
            if (CenterMakeupContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerMakeupVersion"); return; }
            // The planned absence version is required whenever the property exists on the request,
            // even when its value is JSON null, because Property finds the property itself.
            if (CenterScheduleContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerScheduleChangeVersion"); if (request.Property("expectedCenterPlannedAbsenceVersion") != null) AlmanacContract.RequireVersion(profile, "centerPlannedAbsenceVersion"); return; }
            if (CenterResourceContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerResourceVersion"); return; }
            if (CenterSafetyContract.Handles(request)) { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerSafetyVersion"); return; }
            // Complaint actions are not limited to centers and do not return, so the module checks
            // still run for them.
            if (action.StartsWith("complaint_", StringComparison.Ordinal)) AlmanacContract.RequireVersion(profile, "complaintsVersion");
            // Structure actions need both the structure version and the period list version.
            if (action is "center_structure_options" or "center_group_activate") { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "centerStructureVersion"); AlmanacContract.RequireVersion(profile, "periodListVersion"); }
            if (action is "center_lesson_page" or "center_lesson_get") { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "lessonLibraryVersion"); AlmanacContract.RequireVersion(profile, "lessonWorkspaceVersion"); }
            if (action is "center_material_upload" or "center_material_download" or "center_lesson_snapshot") { CenterVersion(profile); AlmanacContract.RequireVersion(profile, "lessonLibraryVersion"); }

            // The requested module, and for references every listed module, must be in the profile.
            List<string> envelopes = new();
            // A module that is not a string, or is an empty string, is ignored rather than
            // rejected.
            if (request["module"]?.Type == JTokenType.String)
            {
                string? requested = request.Value<string>("module");
                if (requested != null && requested.Length > 0) envelopes.Add(requested);
            }
            // Only "references" reads the modules array. A modules value that is not an array is
            // ignored, but a non-string entry inside it fails.
            if (action == "references" && request["modules"] is JArray requestedModules)
            {
                foreach (JToken module in requestedModules)
                {
                    if (module.Type != JTokenType.String) throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.", false);
                    envelopes.Add(module.ToString());
                }
            }
            // Distinct makes a key given both as module and in modules be checked once.
            foreach (string key in envelopes.Distinct(StringComparer.Ordinal))
            {
                // Matching uses ordinal string equality. Validation guarantees at most one module
                // has this key.
                JObject? envelope = ((JArray)profile["modules"]).OfType<JObject>().FirstOrDefault(module => module.Value<string>("key") == key);
                if (envelope == null) throw new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.", false);
                // CatalogCompatibility.Require runs for every requested module before the
                // prefix-specific checks.
                CatalogCompatibility.Require(profile, envelope, action);
                // Modules whose key starts with "ec_" need a center profile.
                if (key.StartsWith("ec_", StringComparison.Ordinal))
                {
                    CenterVersion(profile);
                    // The period list version is required unless periodIndependent is exactly
                    // true; a missing or false value both require it.
                    if (envelope.Value<bool?>("periodIndependent") != true) AlmanacContract.RequireVersion(profile, "periodListVersion");
                    if (key is "ec_group_catalog" or "ec_groups" or "ec_programs") AlmanacContract.RequireVersion(profile, "centerStructureVersion");
                    if (key is "ec_lessons" or "ec_lesson_topics" or "ec_materials" or "ec_program_lessons" or "ec_term_lessons") AlmanacContract.RequireVersion(profile, "lessonLibraryVersion");
                    if (key == "ec_lesson_topics") AlmanacContract.RequireVersion(profile, "lessonWorkspaceVersion");
                    // An ec_lessons request whose fields object contains document_json or topic_id
                    // needs the workspace version, even if that value is JSON null, because the
                    // indexer then returns a null JValue.
                    if (key == "ec_lessons" && request["fields"] is JObject lessonFields && (lessonFields["document_json"] != null || lessonFields["topic_id"] != null)) AlmanacContract.RequireVersion(profile, "lessonWorkspaceVersion");
                    // The continue skips the group and year checks, which apply only to keys
                    // without the "ec_" prefix.
                    continue;
                }
                if (key == "groups") AlmanacContract.RequireVersion(profile, "groupConfigurationVersion");
                // Any module with a field keyed "year" needs the year lifecycle version; the cast
                // is safe because fields was validated as an array.
                if (((JArray)envelope["fields"]).OfType<JObject>().Any(field => field.Value<string>("key") == "year")) AlmanacContract.RequireVersion(profile, "yearLifecycleVersion");
            }
        }
    }
}
