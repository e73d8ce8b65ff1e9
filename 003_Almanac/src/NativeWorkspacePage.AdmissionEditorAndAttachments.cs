/*
 * Backs the admissions editor of a workspace page and two attachment actions. An AdmissionEditor
 * carries the page, the main form, a custom-field form and the record being edited. Its helpers
 * rearrange or fill inputs, look up periods, group age ranges and program schedule slots through
 * the page's service, and SaveAsync assembles the edited fields into an "admission_save" portal
 * request. The attachment methods open native pickers tied to the owner window and move files
 * through LessonMediaService.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Almanac;

/// <summary>
/// Partial of NativeWorkspacePage — admissions editor and attachment actions.
/// </summary>
public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Its members dereference page, values, form and choices without null checks, so these must be
    /// assigned before any member is called.
    /// </summary>
    private sealed class AdmissionEditor
    {
        public NativeWorkspacePage page = null!;
        public JObject values = null!;
        public NativeForm form = null!;
        /// <summary>
        /// ApplyGuardian records the guardian id together with the child id selected at that
        /// moment. SaveAsync sends guardian_id only while child_id still matches, so choosing
        /// another child afterwards drops the guardian link.
        /// </summary>
        public string guardianId = null!;
        public string guardianChildId = null!;
        public JArray choices = null!;
        public AdmissionSchedulePicker? schedule;
        public bool hasLegacySubject;
        public NativeForm custom = null!;
        public string kind = null!;
        /// <summary>
        /// When set, SaveAsync forces child_id to this child's id and takes name, birth date and
        /// contact fields from values instead of the form.
        /// </summary>
        public JObject? fixedChild;
        public JObject? row;
        public JObject? parent;

        /// <summary>
        /// Finds the period whose name equals the year. For example, year "2024/25" returns that
        /// period's "end", or "" when no period matches or it has no end.
        /// </summary>
        internal string EndDate(string year) =>
            Items(page._listing, "periods").OfType<JObject>().FirstOrDefault(period => period.Value<string>("name") == year)?.Value<string>("end") ?? "";

        /// <summary>
        /// An archived period still counts as open when it is the year already stored in values, so
        /// the record's own year stays valid.
        /// </summary>
        internal bool IsOpenPeriod(JObject p) =>
            !p.Value<bool>("archived") || p.Value<string>("name") == values.Value<string>("year");

        /// <summary>
        /// Index is taken before removal. Removing the inputs only shifts children after the first
        /// of them, so index still marks where the first input sat. Every input must already be a
        /// child of form.
        /// </summary>
        internal Grid Columns(params FrameworkElement[] inputs)
        {
            int index = inputs.Min(input => form.Children.IndexOf(input));
            Grid grid = new() { ColumnSpacing = 10 };
            for (int column = 0; column < inputs.Length; column++)
            {
                FrameworkElement input = inputs[column];
                form.Children.Remove(input);
                input.VerticalAlignment = VerticalAlignment.Top;
                grid.ColumnDefinitions.Add(new ColumnDefinition());
                Grid.SetColumn(input, column);
                grid.Children.Add(input);
            }
            form.Children.Insert(index, grid);
            return grid;
        }

        /// <summary>
        /// A null guardian clears the id and the three contact fields.
        /// </summary>
        internal void ApplyGuardian(JObject? guardian)
        {
            guardianId = guardian?["id"]?.ToString() ?? "";
            guardianChildId = form.Value("child_id");
            form.Set("guardian_name", guardian?.Value<string>("name") ?? "");
            form.Set("phone", guardian?.Value<string>("phone") ?? "");
            form.Set("email", guardian?.Value<string>("email") ?? "");
        }

        /// <summary>
        /// Collects the distinct weekday and time slots of terms belonging to programs chosen for
        /// the selected group and year. Terms that are archived, cancelled, unparseable, or whose
        /// end is not after their start are skipped.
        /// </summary>
        internal async Task<(DayOfWeek Day, TimeOnly Start, TimeOnly End)[]> ScheduleSlotsAsync()
        {
            string group = form.Value("group_id"), year = form.Value("year");
            if (group.Length == 0) throw new InvalidOperationException(page.T("Изберете група."));
            var programIds = choices.OfType<JObject>().Where(choice => choice.Value<string>("module") == "ec_programs" && choice.Value<string>("year") == year && choice["groupId"]?.ToString() == group).Select(choice => choice["id"]!.ToString()).ToHashSet();
            var slots = new HashSet<(DayOfWeek Day, TimeOnly Start, TimeOnly End)>();
            var term = await page._service.ReadAllAsync("ec_terms", year);
            foreach (JObject t in term)
                if (t.Value<string>("state") != "archived" && page.F(t, "status") != "cancelled" && programIds.Contains(page.F(t, "program_id")) && AlmanacValues.TryWireDate(page.F(t, "date"), out DateOnly date) && AlmanacValues.TryWireTime(page.F(t, "start_time"), out TimeOnly start) && AlmanacValues.TryWireTime(page.F(t, "end_time"), out TimeOnly end) && end > start) slots.Add((date.DayOfWeek, start, end));
            // ((int)Day + 6) % 7 maps Monday (1) to 0 and Sunday (0) to 6, so the week sorts from
            // Monday.
            return slots.OrderBy(slot => ((int)slot.Day + 6) % 7).ThenBy(slot => slot.Start).ThenBy(slot => slot.End).ToArray();
        }

        /// <summary>
        /// Only groups with parseable ages where 0 &lt;= min &lt;= max get an entry. A group with
        /// min 5 and max 3 is left out.
        /// </summary>
        internal async Task<Dictionary<string, (int Min, int Max)>> GroupAgeRangesAsync()
        {
            Dictionary<string, (int Min, int Max)> ranges = [];
            foreach (JObject g in await page._service.ReadAllAsync("ec_groups"))
                if (int.TryParse(page.F(g, "minimum_age"), out int min) && int.TryParse(page.F(g, "maximum_age"), out int max) && min >= 0 && min <= max) ranges[g["id"]!.ToString()] = (min, max);
            return ranges;
        }

        internal async Task ApplyTemplateAsync()
        {
            // long.Parse throws when the template id is not numeric.
            string templateId = form.Value("template_id"); if (string.IsNullOrEmpty(templateId)) return;
            var template = await page._service.PortalAsync("admission_template_get", new JObject { ["id"] = long.Parse(templateId) });
            if (template["document"] is not JObject document) return;
            form.Set("language", template.Value<string>("language") ?? form.Value("language"));
            // Typed values are snapshotted before the custom form is cleared and rebuilt.
            var inputs = custom.Inputs.ToDictionary(p => p.Key, p => custom.Value(p.Key));
            // Invalid JSON in custom_values falls back to an empty object.
            JObject saved; try { saved = JObject.Parse(values.Value<string>("custom_values") ?? "{}"); } catch { saved = new JObject(); }
            custom.Children.Clear(); custom.Inputs.Clear();
            // Each custom_ key is created once, from its first occurrence. The value comes from
            // what was typed, then from the saved custom_values, then "".
            foreach (var node in NativeDocumentSchema.Walk(document).Where(n => n.Value<string>("type") == "contractField" && (n["attrs"]?.Value<string>("key")?.StartsWith("custom_") ?? false)).DistinctBy(n => n["attrs"]!["key"]!.ToString())) { string key = node["attrs"]!["key"]!.ToString(); custom.Text(key, node["attrs"]!.Value<string>("label") ?? key, inputs.GetValueOrDefault(key) ?? saved.Value<string>(key) ?? ""); }
        }

        internal void TypeSwitch()
        {
            // Field specs with an eighth element name an annex type. Those inputs are shown only
            // while annex_type equals it.
            foreach (JArray spec in NativeForm.Catalog["fields"]![kind]!.OfType<JArray>().Where(s => s.Count > 7)) form.Inputs[spec[0]!.ToString()].Visibility = spec[7]!.ToString() == form.Value("annex_type") ? Visibility.Visible : Visibility.Collapsed;
        }

        internal async Task SaveAsync(JObject fields)
        {
            if (kind == "application" && string.IsNullOrWhiteSpace(fields.Value<string>("end_date"))) fields["end_date"] = EndDate(fields.Value<string>("year") ?? "");
            if (kind == "application" && string.IsNullOrWhiteSpace(fields.Value<string>("service")))
            {
                string? programId = fields.Value<string>("program_id"), named = choices.OfType<JObject>().FirstOrDefault(choice => choice.Value<string>("module") == "ec_programs" && choice["id"]?.ToString() == programId)?.Value<string>("name");
                // With no matching program name, the service text is chosen by contract language,
                // and any language other than en, sq or ro gets the default text.
                fields["service"] = string.IsNullOrWhiteSpace(named) ? fields.Value<string>("language") switch { "en" => "Educational services", "sq" => "Shërbime arsimore", "ro" => "Servicii educaționale", _ => "Образовни услуги" } : named;
            }
            if (schedule != null) fields["schedule"] = schedule.Value();
            if (fixedChild != null)
            {
                fields["child_id"] = fixedChild["id"]!.ToString();
                foreach (string key in new[] { "first_name", "last_name", "birth_date", "guardian_name", "phone", "email" }) fields[key] = values[key]?.DeepClone();
            }
            if (kind == "application" && guardianId.Length > 0 && fields.Value<string>("child_id") == guardianChildId) fields["guardian_id"] = guardianId;
            if (kind == "application" && fields.Value<string>("child_id") == values.Value<string>("child_id")) { var address = values["address"]; if (address != null) fields["address"] = address.DeepClone(); }
            if (kind == "application") { var source = values["application_original"]; if (source != null) fields["application_original"] = source.DeepClone(); }
            // parentId prefers the parent's id, then the row's parentId, else 0. enrollmentId
            // prefers the row, then the parent, then a numeric enrollmentId field, else 0. The
            // field is then removed so it travels only at the payload level.
            JObject payload = Request(row); payload["kind"] = kind; payload["parentId"] = parent?["id"] ?? row?["parentId"] ?? 0; payload["enrollmentId"] = row?["enrollmentId"] ?? parent?["enrollmentId"] ?? (long.TryParse(fields.Value<string>("enrollmentId"), out long enrollmentId) ? enrollmentId : 0); fields.Remove("enrollmentId");
            // The request id moves from fields to the payload.
            payload["requestId"] = fields["_requestId"]; fields.Remove("_requestId");
            // Custom values are stored as one compact JSON string.
            if (custom != null) fields["custom_values"] = custom.Values().ToString(Formatting.None);
            payload["fields"] = fields;
            await page._service.PortalAsync("admission_save", payload);
        }

        /// <summary>
        /// Reloads the admissions list in the page's current mode.
        /// </summary>
        internal Task Reload() => page.AdmissionsAsync(page._mode);
    }

    async Task UploadAttachmentAsync(NativeForm form)
    {
        FileOpenPicker picker = new() { FileTypeFilter = { "*" } };
        // The picker needs the owner window handle before it can be shown.
        InitializeWithWindow.Initialize(picker, _navigation.OwnerHwnd);
        var file = await picker.PickSingleFileAsync();
        // A cancelled picker returns null and nothing is uploaded.
        if (file == null) return;
        JObject upload = await LessonMediaService.UploadAsync(_service, file.Path);
        form.Set("attachment_id", upload.Value<string>("attachmentId") ?? "");
        // The title defaults to the file name only when it is empty.
        if (form.Value("title").Length == 0) form.Set("title", file.Name);
    }

    async Task DownloadAttachmentAsync(JObject row)
    {
        FileSavePicker picker = new() { SuggestedFileName = F(row, "title") };
        picker.FileTypeChoices.Add(T("Датотека"), [".bin"]);
        InitializeWithWindow.Initialize(picker, _navigation.OwnerHwnd);
        var file = await picker.PickSaveFileAsync();
        // The save picker offers a single .bin type. If the user cancels, nothing is downloaded.
        if (file != null) await LessonMediaService.DownloadAsync(_service, F(row, "attachment_id"), file.Path);
    }
}
