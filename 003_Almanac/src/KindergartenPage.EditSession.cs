/*
 * Helpers and per-dialog state for editing records on the kindergarten page. Small converters
 * shape rows for pickers and exports, and handlers copy picker and toggle choices into the page's
 * hidden controls. RecordEditContext ties a module key, the page, its edit definition and the row
 * being edited together. RecordEditSession reads every field control into a payload, checks it and
 * fills in derived titles, then sends it through the page service; a conflict reply locks the
 * editor. ChildIdentitySync keeps a name line in step with the name boxes, and ParentRowPick holds
 * the row a dialog picked for a parent.
 */
namespace Almanac;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Newtonsoft.Json.Linq;

public sealed partial class KindergartenPage
{
    /// <summary>Projects a period row onto the id/name/start/end shape the period picker reads.</summary>
    private static JObject PeriodOption(JObject y) => new JObject
    {
        ["id"] = y["id"],
        ["name"] = y["fields"]?["name"],
        ["start"] = y["fields"]?["start_date"],
        ["end"] = y["fields"]?["end_date"]
    };

    /// <summary>The row's <c>sequence</c> field, or 0 when it is missing or not a number.</summary>
    private static int SequenceOf(JObject r) => int.TryParse(r["fields"]?["sequence"]?.ToString(), out var sequence) ? sequence : 0;

    /// <summary>Prefixes a value that a spreadsheet would read as a formula with an apostrophe.</summary>
    private static string ExportCell(string v) => Csv(v.Length > 0 && "=+-@".Contains(v[0]) ? "'" + v : v);

    /// <summary>
    /// Shows one of two glyphs depending on the toggle; an unset (null) toggle state counts as
    /// unchecked.
    /// </summary>
    private static void UpdateArchivedGlyph(FontIcon glyph, ToggleButton toggle)
        => glyph.Glyph = toggle.IsChecked.GetValueOrDefault() ? "\uE73E" : "\uE711";

    private void OnArchivedToggled(FontIcon glyph, ToggleButton toggle)
    {
        UpdateArchivedGlyph(glyph, toggle);
        // Mirrors the visible toggle into the page's own archived toggle, again with null read as
        // false.
        _archived.IsChecked = toggle.IsChecked.GetValueOrDefault();
    }

    private void ApplyYearPickAndReload(ComboBox picker)
    {
        // Uses the picked item's Tag as the year text, or empty when nothing is picked or the item
        // is not a ComboBoxItem.
        _year.Text = (picker.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "";
        ReloadChildFilters();
    }

    private void ApplyYearPick(ComboBox picker)
        => _year.Text = (picker.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "";


    /// <summary>
    /// Index 2 maps to education_center and index 1 to kindergarten. Any other index, including -1
    /// for no pick, maps to school.
    /// </summary>
    private void SaveInstitutionType(ComboBox type) => RunAsync(async () =>
    {
        // The service reply replaces the cached profile, so the next call sends the revision the
        // server returned.
        _profile = await _service.SendAsync("set_type", null, null, 0L, _profile.Value<int>("revision"), "", 0, "", "",
            type.SelectedIndex == 2 ? "education_center" : type.SelectedIndex == 1 ? "kindergarten" : "school", "", "");
        InstitutionTypeChanged?.Invoke(this, EventArgs.Empty);
        _status.Message = T("Зачувано.");
        _status.Severity = InfoBarSeverity.Success;
        _status.IsOpen = true;
    }, true);

    /// <summary>Sends a review action for one row with the decision and reason the admin typed.</summary>
    private async Task SendReviewAsync(string action, JObject row, TextBox decision, TextBox reason)
    {
        // Id and revision come from the row, and both text boxes are trimmed before sending.
        await _service.SendAsync(action, _module, null, row.Value<long>("id"), row.Value<int>("revision"), "", 0,
            decision.Text.Trim(), reason.Text.Trim(), null, "", "");
    }

    private sealed class RecordEditContext
    {
        public string Module;
        public KindergartenPage Page;
        public JObject EditDefinition;
        public JObject Row;

        /// <summary>
        /// A definition matches when its key equals this context's module key.
        /// </summary>
        internal bool IsModuleDefinition(JObject d) => d.Value<string>("key") == Module;

        /// <summary>Shows only the fields whose <c>appliesToAnnexes</c> list holds the picked annex.</summary>
        internal void UpdateAnnexFields()
        {
            // When the page has no annex combo box or nothing is picked, the annex is null.
            var annex = ((Page._fields.GetValueOrDefault("annex") as ComboBox)?.SelectedItem as ComboBoxItem)?.Tag?.ToString();
            foreach (var field in EditDefinition["fields"].OfType<JObject>())
            {
                // Fields without an appliesToAnnexes list keep their visibility. Listed fields
                // collapse when the annex is null, because only a listed annex makes them visible.
                if (field["appliesToAnnexes"] is JArray annexes)
                {
                    Page._fields[field.Value<string>("key")].Visibility =
                        annexes.Values<string>().Contains(annex) ? Visibility.Visible : Visibility.Collapsed;
                }
            }
        }

        internal void OnAnnexChanged(object sender, SelectionChangedEventArgs e) => UpdateAnnexFields();
    }

    /// <summary>
    /// State for one open record editor. Conflicted and Saving gate further saves and
    /// group-settings requests.
    /// </summary>
    private sealed class RecordEditSession
    {
        public Action RefreshGroup;
        public bool ReadOnly;
        public bool Conflicted;
        public bool Saving;
        public bool GenerateSubjectTitle;
        public Dictionary<string, List<JObject>> ReferenceCache;
        public bool CenterGroup;
        public string GroupRangeMessage;
        public GuardianRelationshipEditor GuardianRelationship;
        public Action<JObject> NormalizeGroup;
        public TextBox Decision;
        public TextBox Reason;
        public TextBox Original;
        public StackPanel Panel;
        public Func<bool> LessonUploading;
        public bool OpenGroupSettings;
        public RecordEditorFlyout Dialog;
        public RecordEditContext Context;

        internal void SetRefreshGroup(Action refresh) => RefreshGroup = refresh;

        internal async Task SaveAsync(RecordEditorFlyout editor)
        {
            // After a conflict, every later save returns here.
            if (ReadOnly | Conflicted)
                return;
            var page = Context.Page;
            Saving = true;
            var saved = false;
            editor.SaveButton.IsEnabled = false;
            try
            {
                try
                {
                    // Starts from a deep copy of the row's stored fields, so fields without a
                    // control keep their values while controls overwrite the rest.
                    var payload = (JObject)(Context.Row?["fields"]?.DeepClone() ?? new JObject());
                    foreach (var (key, control) in page._fields)
                        payload[key] = (JToken)ValueControls.Value(control, page._language);
                    if (GenerateSubjectTitle)
                    {
                        var subject = ReferenceTitle("subject_id", "ec_subjects", payload);
                        var group = ReferenceTitle("group_id", "ec_groups", payload);
                        // A missing ReferenceCache entry makes the indexer throw. That exception
                        // is caught below and shown like any other error.
                        if (subject.Length == 0 || group.Length == 0)
                            throw new InvalidOperationException(page.T("Пополнете ги задолжителните полиња."));
                        var version = payload.Value<string>("version")?.Trim();
                        // Example: subject "Math", group "A", version " v2 " gives "Math · A ·
                        // v2"; an empty version gives "Math · A".
                        payload["title"] = string.IsNullOrEmpty(version) ? subject + " · " + group : $"{subject} · {group} · {version}";
                    }
                    if (CenterGroup)
                    {
                        // Example: 3 to 6 with capacity 20 passes. A minimum of 2, a maximum of
                        // 15, a range of 7 to 6, capacity 0 or any non-number all throw with
                        // GroupRangeMessage.
                        if (!int.TryParse(payload.Value<string>("minimum_age"), out var minimumAge)
                            || !int.TryParse(payload.Value<string>("maximum_age"), out var maximumAge)
                            || !int.TryParse(payload.Value<string>("capacity"), out var capacity)
                            || minimumAge < 3 || maximumAge > 14 || minimumAge > maximumAge || capacity < 1)
                            throw new InvalidOperationException(GroupRangeMessage);
                    }
                    if (Context.Module == "ec_children")
                        payload["title"] = NativeChildIdentity.FullName(payload);
                    if (Context.Module == "ec_guardians")
                        payload["title"] = payload.Value<string>("full_name")?.Trim() ?? "";
                    if (GuardianRelationship != null)
                        payload["relationship"] = GuardianRelationship.Value;
                    // These keys are stripped so they are never sent, even when the stored row
                    // carried them.
                    payload.Remove("period_id");
                    payload.Remove("_lesson_snapshot");
                    if (page._center && Context.Module == "ec_lessons")
                        payload.Remove("document_json");
                    // Runs last, so it sees the payload after all derived fields are set and keys
                    // removed.
                    NormalizeGroup?.Invoke(payload);
                    await page._service.SendAsync("save", Context.Module, payload,
                        Context.Row?.Value<long>("id") ?? 0L, Context.Row?.Value<int>("revision") ?? 0, "", 0,
                        Decision.Text.Trim(), Reason.Text.Trim(), null, "", Original.Text.Trim());
                    saved = true;
                }
                catch (Exception ex)
                {
                    // A conflict locks the panel and relabels Cancel. The flag then keeps Save
                    // disabled and makes later saves return early.
                    if (EditConflicts.IsConflict(ex))
                    {
                        Conflicted = true;
                        EditConflictPresentation.Freeze(Panel);
                        editor.CancelButton.Content = page.T("Назад и освежи");
                    }
                    page._status.Message = page.T(ex.Message);
                    page._status.IsOpen = true;
                    // Each failed attempt inserts another message at the top of the panel, so
                    // repeated failures stack up.
                    Panel.Children.Insert(0, new TextBlock { Text = page.T(ex.Message), TextWrapping = TextWrapping.Wrap });
                }
            }
            finally
            {
                Saving = false;
                // Save is enabled again after a normal error but stays disabled after a conflict.
                editor.SaveButton.IsEnabled = !Conflicted;
            }
            // Hiding waits until after the finally block, so the editor is only closed on a
            // successful send.
            if (saved)
                editor.Hide();
        }

        /// <summary>The trimmed title of the cached reference row the payload's field points at, or empty.</summary>
        internal string ReferenceTitle(string field, string referenceModule, JObject payload)
        {
            // Ids are compared as strings. A missing reference or title yields an empty string,
            // which SaveAsync treats as unfilled.
            var id = payload.Value<string>(field);
            return ReferenceCache[referenceModule].FirstOrDefault(reference => reference["id"]?.ToString() == id)?["fields"]?.Value<string>("title")?.Trim() ?? "";
        }

        /// <summary>
        /// Both sides are always evaluated; either an upload or a save in flight counts as busy.
        /// </summary>
        internal bool IsBusy() => LessonUploading() | Saving;

        /// <summary>
        /// Records the request before hiding the dialog, so the flag outlives the close; nothing
        /// happens while a save or upload runs.
        /// </summary>
        internal void OnOpenGroupSettings(object sender, RoutedEventArgs e)
        {
            if (Saving || LessonUploading())
                return;
            OpenGroupSettings = true;
            Dialog.Hide();
        }
    }

    private sealed class ChildIdentitySync
    {
        public TextBlock Identity;
        public RecordEditSession Session;

        /// <summary>Mirrors first and last name into the identity line and the read-only title field.</summary>
        internal void Update()
        {
            var fields = Session.Context.Page._fields;
            // Joins only the non-blank names with one space. Example: "Ana" plus an empty last
            // name gives "Ana"; a missing box counts as blank.
            var name = string.Join(" ", new[]
            {
                (fields.GetValueOrDefault("first_name") as TextBox)?.Text,
                (fields.GetValueOrDefault("last_name") as TextBox)?.Text
            }.Where(v => !string.IsNullOrWhiteSpace(v)));
            Identity.Text = name;
            if (fields.GetValueOrDefault("title") is TextBox title)
            {
                title.Text = name;
                // The title box is locked on every update, so it can only follow the name boxes.
                title.IsReadOnly = true;
            }
        }

        internal void OnNameChanged(object sender, TextChangedEventArgs e) => Update();
    }

    private sealed class ParentRowPick
    {
        public string Module;
        public JObject Parent;
        public JObject Selected;
        public ContentDialog Dialog;

        /// <summary>
        /// Compares the row's parent-key field and the parent id as strings. When both are absent,
        /// both sides are null and the row counts as belonging.
        /// </summary>
        internal bool BelongsToParent(JObject r)
            => r["fields"]?[CenterLessonControls.ParentKey(Module)]?.ToString() == Parent["id"]?.ToString();

        internal bool IsModuleDefinition(JObject m) => m.Value<string>("key") == Module;

        /// <summary>
        /// Stores the choice before hiding the dialog, so it can be read once the dialog closes.
        /// </summary>
        internal void Pick(JObject row)
        {
            Selected = row;
            Dialog.Hide();
        }
    }
}
