/*
 * Prints an admission record by asking the portal service for its print data, then taking one of
 * two paths. An unconfirmed contract is printed from a document template: the user picks the
 * snapshot saved with the contract or a listed template, fills any empty custom_ fields, and the
 * template is printed with the merged values. Every other kind, and every confirmation, gets a
 * built document instead: two headings, a table of allowed string fields and a signature line,
 * with the text translated into the record's language.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac
{
    public partial class NativeWorkspacePage
    {
        async Task PrintContractPdfAsync(JObject row, bool confirmation)
        {
            // The confirmation flag is sent as "yes" or "no"; the response supplies the kind,
            // language, number and fields used below.
            var data = await _service.PortalAsync("admission_print", new JObject { ["id"] = row["id"], ["confirmation"] = confirmation ? "yes" : "no" });
            string language = F(data, "language");
            if (((string?)data["kind"]) == "contract" && !confirmation)
            {
                JObject? snapshot = null;
                // A missing or malformed snapshot leaves snapshot null, so only listed templates
                // are offered and none is preselected.
                try { snapshot = JObject.Parse(F(data, "template_snapshot")); } catch { }
                NativeForm f = new(_language);
                // Each option pairs the template id with its name and revision, for example ("7",
                // "Standard · v3").
                List<(string, string)> templates = Items(_listing, "templates").OfType<JObject>()
                    .Select(t => (t["id"]?.ToString() ?? "", ((string?)t["name"] ?? "") + " · v" + t["revision"]?.ToString())).ToList();
                // The saved snapshot goes first under the id "saved", so the callback can tell it
                // apart from real template ids.
                if (snapshot != null) templates.Insert(0, ("saved", ((string?)snapshot["name"] ?? "") + " · " + T("Зачуван со договорот")));
                f.Choice("template", "Шаблон за печатење", templates, snapshot == null ? "" : "saved", true);
                JObject? selected = snapshot;
                // Cancelling this dialog ends printing.
                if (!await EditAsync("Печатење договор", f, v =>
                {
                    // Runs when the dialog is accepted; an id that matches no template leaves
                    // selected null, and nothing is printed.
                    selected = (string?)v["template"] == "saved" ? snapshot : Items(_listing, "templates").OfType<JObject>().FirstOrDefault(t => t["id"]?.ToString() == (string?)v["template"]);
                    return Task.CompletedTask;
                })) return;
                if (selected?["document"] is not JObject doc) return;
                // The template's own language, when set, wins over the record's language.
                JObject printValues = NativeDocumentSchema.Values(data, ((string?)selected?["language"]) ?? language);
                NativeForm custom = new(_language);
                // Each field key is handled once, even if the template places it several times.
                foreach (var field in NativeDocumentSchema.Walk(doc).Where(n => (string?)n["type"] == "contractField").DistinctBy(n => (string?)n["attrs"]?["key"]))
                {
                    string key = field["attrs"]?["key"]?.ToString() ?? "";
                    // Only custom_ keys that have no value yet are asked for.
                    if (key.StartsWith("custom_") && string.IsNullOrWhiteSpace((string?)printValues[key]))
                        custom.Text(key, field["attrs"]?["label"]?.ToString() ?? key);
                }
                // The extra dialog appears only when such fields exist; entered values are merged
                // into printValues, and cancelling aborts printing.
                if (custom.Inputs.Count > 0 && !await EditAsync("Дополнителни полиња", custom, v => { printValues.Merge(v); return Task.CompletedTask; })) return;
                // The record number becomes the print title, with "Almanac" used when there is
                // none.
                await PrintNativeAsync(NativeDocumentSchema.ForPrint(doc, (string?)data["number"] ?? "Almanac", ((string?)selected?["language"]) ?? language, printValues));
                return;
            }
            // Unknown or missing language codes fall back to Makedonski.
            LanguageX printLanguage = language switch { "en" => LanguageX.Angliski, "sq" => LanguageX.Albanski, "ro" => LanguageX.Romanski, _ => LanguageX.Makedonski };
            string PrintText(string s) => new EmbeddedPrintScope { page = this, printLanguage = printLanguage }.TranslateForPrint(s);
            // A confirmation's title depends on the enrolled flag; otherwise the kind picks it,
            // and unknown kinds are titled as a contract.
            string title = PrintText(confirmation ? ((bool)data["confirmationEnrolled"] == true ? "Потврда за запишување" : "Потврда за одобрен прием") :
                ((string?)data["kind"]) switch { "application" => "Барање за запишување", "admission" => "Одлука за прием на дете", "annex" => "Анекс на договор", "termination" => "Одлука за предвремен прекин на престојот", _ => "Договор" });
            // The fields are cloned so that removing properties below leaves the response
            // untouched.
            JObject fallback = (JObject)(data["fields"]?.DeepClone() ?? new JObject());
            var permitted = new HashSet<string>("first_name last_name child_name guardian_name year contract_number admission_number group_name program_name service start_date end_date decision_date".Split(' '));
            if (!confirmation)
            {
                // A non-confirmation print also allows the first entry of each catalog field for
                // its kind, plus the decision and signing fields.
                foreach (var field in (NativeForm.Catalog["fields"]?[(string?)data["kind"] ?? ""] as JArray ?? []).OfType<JArray>())
                    permitted.Add(field[0].ToString());
                permitted.UnionWith("decision_reason signer signed_date signed_original notice_original notice_date".Split(' '));
            }
            // Id fields are always removed, even when the catalog lists them.
            permitted.ExceptWith(["child_id", "guardian_id", "group_id", "program_id"]);
            // ToArray copies the matches first, so properties can be removed while looping.
            foreach (var property in fallback.Properties().Where(p => !permitted.Contains(p.Name)).ToArray()) property.Remove();
            var content = new JArray
            {
                new JObject { ["type"] = "heading", ["content"] = new JArray(new JObject { ["type"] = "text", ["text"] = F(data, "institution_name") }) },
                new JObject { ["type"] = "heading", ["content"] = new JArray(new JObject { ["type"] = "text", ["text"] = title + " · " + data["number"]?.ToString() }) },
            };
            var rows = new JArray();
            // Only non-empty strings become rows; names starting with "_" and stored template or
            // document data are skipped.
            foreach (var p in fallback.Properties().Where(p => p.Value.Type == JTokenType.String && ((string?)p.Value) != "" && !p.Name.StartsWith('_') && p.Name is not ("template_snapshot" or "custom_values" or "document_json")))
                rows.Add(new JObject { ["type"] = "tableRow", ["content"] = new JArray(
                    new JObject { ["type"] = "tableHeader", ["content"] = new JArray(new JObject { ["type"] = "paragraph", ["content"] = new JArray(new JObject { ["type"] = "text", ["text"] = Label(p.Name, printLanguage) }) }) },
                    new JObject { ["type"] = "tableCell", ["content"] = new JArray(new JObject { ["type"] = "paragraph", ["content"] = new JArray(new JObject { ["type"] = "text", ["text"] = p.Value?.ToString() }) }) }) });
            content.Add(new JObject { ["type"] = "table", ["content"] = rows });
            content.Add(new JObject { ["type"] = "paragraph", ["content"] = new JArray(new JObject { ["type"] = "text", ["text"] = PrintText("Родител / старател") + " __________________     " + PrintText("Директор / управител") + " __________________" }) });
            await PrintNativeAsync(NativeDocumentSchema.ForPrint(new JObject { ["type"] = "doc", ["content"] = content }, title, language));
        }
    }
}
