/*
 * Builds WinUI pieces for center lesson records. It maps lesson-related modules to their child
 * module and parent key, and it links reference combo boxes so that choosing a year, program or
 * term narrows the lists that depend on it. It also adds upload and download buttons for an
 * attachment id field, and shows a saved lesson snapshot with its materials in a read-only dialog.
 * Each builder keeps its state (a re-entry flag, an upload flag) in closures over the controls it
 * wires.
 */
namespace Almanac;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using TranslateX;
static class CenterLessonControls {
    /// <summary>
    /// Gives the child module listed under a parent module, for example "ec_lessons" gives
    /// "ec_materials"; any module not listed, such as "ec_materials", gives null.
    /// </summary>
    internal static string RelatedModule(string module) => module switch { "ec_subjects" => "ec_lessons", "ec_lessons" => "ec_materials", "ec_programs" => "ec_program_lessons", "ec_terms" => "ec_term_lessons", _ => null };
    /// <summary>
    /// Any module not listed, including "ec_term_lessons" and unknown names, falls back to
    /// "term_id".
    /// </summary>
    internal static string ParentKey(string module) => module switch { "ec_lessons" => "subject_id", "ec_materials" => "lesson_id", "ec_program_lessons" => "program_id", _ => "term_id" };
    /// <summary>
    /// Only program lessons, term lessons and terms get cascading lists; other modules return at
    /// once and their combo boxes are left as they are.
    /// </summary>
    internal static void BindReferences(string module, Dictionary<string, FrameworkElement> controls, Dictionary<string, List<JObject>> references, IdentityScope scope) {
        if (module is not ("ec_program_lessons" or "ec_term_lessons" or "ec_terms")) return;
        // Yields "" when the control is missing or is not a combo box, so filters treat it as no
        // selection.
        string Sel(string key) => controls.GetValueOrDefault(key) is ComboBox c ? IdentitySelection.Value(c) : "";
        // Finds the reference row whose id equals the current selection; this is null when nothing
        // is chosen or no row matches.
        JObject Match(string key, string source) { var value = Sel(key); return references.GetValueOrDefault(source)?.FirstOrDefault(r => r["id"]?.ToString() == value); }
        void Fill(string key, string source, System.Func<JObject, bool> matches) {
            // Rebuilds the list from scratch, with a leading "—" entry whose tag is empty so a
            // choice can be cleared. The earlier selection is restored only if its id survives the
            // filter. Rows are ordered by fields.sequence, and a missing or non-numeric sequence
            // counts as 0.
            if (controls.GetValueOrDefault(key) is not ComboBox combo) return; IdentitySelection.ExpectEntity(combo, scope, source);
            var current = Sel(key); combo.Items.Clear(); combo.Items.Add(new ComboBoxItem { Content = "—", Tag = "" });
            foreach (var row in (references.GetValueOrDefault(source) ?? []).Where(matches).OrderBy(r => int.TryParse(r["fields"]?["sequence"]?.ToString(), out var n) ? n : 0)) {
                var item = IdentitySelection.Entity(combo, scope, source, row, $"#{row["id"]} · {row["fields"]?["title"]}");
                combo.Items.Add(item); if (item.Tag.ToString() == current) combo.SelectedItem = item; } }
        // Fill clears items and sets SelectedItem, which raises SelectionChanged on the same
        // combo; this flag makes those nested Refresh calls return instead of recursing.
        bool refreshing = false;
        void Refresh(string changed = null) {
            if (refreshing) return; refreshing = true;
            try {
                var year = Sel("year");
                // Program and term lists are refilled only on the first call or a year change. For
                // year "2024", only rows whose fields.year is "2024" stay; an empty year keeps
                // every row.
                if (changed is null or "year") {
                    Fill("program_id", "ec_programs", r => year == "" || r["fields"]?["year"]?.ToString() == year);
                    Fill("term_id", "ec_terms", r => year == "" || r["fields"]?["year"]?.ToString() == year);
                }
                var program = Match("program_id", "ec_programs");
                // Topics follow the chosen program's id, and lessons follow the program's
                // subject_id; with no program chosen, both lists hold only "—".
                Fill("topic_id", "ec_topics", r => program != null && r["fields"]?["program_id"]?.ToString() == program["id"]?.ToString());
                Fill("lesson_id", "ec_lessons", r => program != null && r["fields"]?["subject_id"]?.ToString() == program["fields"]?["subject_id"]?.ToString());
                var term = Match("term_id", "ec_terms");
                // Program lessons are those that belong to the same program as the chosen term.
                Fill("program_lesson_id", "ec_program_lessons", r => term != null && r["fields"]?["program_id"]?.ToString() == term["fields"]?["program_id"]?.ToString());
            } finally { refreshing = false; }
        }
        // Each handler passes its own key, so a program change refreshes only the lists that
        // depend on it.
        foreach (var key in new[] { "year", "program_id", "term_id" }) if (controls.GetValueOrDefault(key) is ComboBox combo) combo.SelectionChanged += (_, _) => Refresh(key);
        // The first call passes no key, so every dependent list is filled once before any user
        // action.
        Refresh();
    }

    /// <summary>
    /// Returns a function that reports whether an upload is running. On a successful upload, fields
    /// must hold a TextBox under "attachment_id", or the cast throws and the error is shown in the
    /// status text.
    /// </summary>
    internal static System.Func<bool> AddAttachment(StackPanel panel, Dictionary<string, FrameworkElement> fields, KindergartenService service, nint owner, System.Func<string, string> t, bool readOnly) {
        bool uploading = false; var status = new TextBlock { TextWrapping = TextWrapping.Wrap };
        // A Progress<int> created on the UI thread posts reports back to it, so the status text
        // can be set directly.
        System.Action<int> progress = percent => status.Text = $"{percent}%";
        var upload = new Button { Content = t("Прикачи: слики 10 MB, видеа 100 MB, друго 512 KB") }; var download = new Button { Content = t("Преземи прикачена датотека") };
        string AttachmentId() => (fields.GetValueOrDefault("attachment_id") as TextBox)?.Text ?? "";
        // Download is enabled only here and after an upload or download; typing into the id box
        // does not change it.
        download.IsEnabled = AttachmentId() != "";
        upload.Click += async (_, _) => {
            upload.IsEnabled = false; uploading = true;
            try {
                // The picker accepts any file type; the size limits in the button label are not
                // checked in this method.
                var picker = new Windows.Storage.Pickers.FileOpenPicker { FileTypeFilter = { "*" } };
                // Desktop WinUI pickers need the owner window handle before they are shown.
                WinRT.Interop.InitializeWithWindow.Initialize(picker, owner);
                if (await picker.PickSingleFileAsync() is { } file) {
                    var value = await LessonMediaService.UploadAsync(service, file.Path, new Progress<int>(progress));
                    ((TextBox)fields["attachment_id"]).Text = value.Value<string>("attachmentId") ?? "";
                    // The file name becomes the title only when the title is blank, so a typed
                    // title is kept.
                    if (fields.GetValueOrDefault("title") is TextBox title && string.IsNullOrWhiteSpace(title.Text)) title.Text = file.Name;
                    download.IsEnabled = true; status.Text = file.Name;
                }
            }
            catch (Exception e) { status.Text = t(e.Message); }
            finally { upload.IsEnabled = true; uploading = false; }
        };
        // After a download the button state follows the current id, so clearing the id leaves it
        // disabled.
        download.Click += async (_, _) => { download.IsEnabled = false; try { await DownloadAsync(service, AttachmentId(), owner); } catch (Exception e) { status.Text = t(e.Message); } finally { download.IsEnabled = AttachmentId() != ""; } };
        // Read-only mode hides only the upload button; download and status stay.
        if (!readOnly) panel.Children.Add(upload);
        panel.Children.Add(download); panel.Children.Add(status); return () => uploading;
    }
    /// <summary>
    /// A first chunked portal call at offset 0 supplies the file name for the save picker; the
    /// transfer itself runs only if the user picks a destination.
    /// </summary>
    static async Task DownloadAsync(KindergartenService service, string id, nint owner) {
        var meta = await service.PortalAsync("center_material_download", new JObject { ["attachmentId"] = id, ["chunked"] = true, ["offset"] = 0 });
        var name = meta.Value<string>("fileName");
        var picker = new Windows.Storage.Pickers.FileSavePicker { SuggestedFileName = Path.GetFileNameWithoutExtension(name) };
        picker.FileTypeChoices.Add(Path.GetExtension(name), new List<string> { Path.GetExtension(name) });
        WinRT.Interop.InitializeWithWindow.Initialize(picker, owner);
        if (await picker.PickSaveFileAsync() is { } destination) await LessonMediaService.DownloadAsync(service, id, destination.Path);
    }
    /// <summary>
    /// Throws InvalidOperationException with a translated message when the portal returns no
    /// snapshot object, so callers must catch it.
    /// </summary>
    internal static async Task SnapshotAsync(KindergartenService service, string module, JObject row, XamlRoot root, ElementTheme theme, nint owner, System.Func<string, string> t, LanguageX language) {
        var data = await service.PortalAsync("center_lesson_snapshot", new JObject { ["module"] = module, ["id"] = row["id"].DeepClone() });
        var snapshot = (data["snapshot"] as JObject) ?? throw new InvalidOperationException(t("Нема зачувана содржина."));
        var panel = new StackPanel { Spacing = 12 }; panel.Children.Add(new TextBlock { Text = $"{t("Ревизија")}: {snapshot["lesson"]?["revision"]} · {snapshot["capturedAt"]}", TextWrapping = TextWrapping.Wrap });
        // Finds the center definition whose key equals source; First throws if none exists. Hidden
        // fields, reference fields and empty values are skipped, and option codes are replaced by
        // their translated labels.
        void AddFields(string source, JToken values) {
            foreach (var f in KindergartenService.CenterDefinitions.OfType<JObject>().First(m => m["key"]?.ToString() == source)["fields"].OfType<JObject>().Where(f => !f.Value<bool>("hidden") && f.Value<string>("type") != "reference")) {
                // For lessons, document_json and content are skipped here because the document
                // editor below renders them.
                var value = values?[f["key"]?.ToString()]?.ToString(); if (string.IsNullOrEmpty(value) || source == "ec_lessons" && f["key"]?.ToString() is "document_json" or "content") continue;
                if (f["options"] is JArray options) value = options.OfType<JObject>().FirstOrDefault(o => o["value"]?.ToString() == value) is { } option ? t(option["mk"]?.ToString()) : value;
                panel.Children.Add(new TextBlock { Text = $"{t(f["mk"]?.ToString())}: {value}", TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true });
            }
        }
        AddFields("ec_lessons", snapshot["lesson"]?["fields"]);
        // A missing document_json becomes the text "null", which JObject.Parse rejects; the catch
        // then leaves document null so the plain content text is used instead.
        JObject document = null; try { document = JObject.Parse(snapshot["lesson"]?["fields"]?.Value<string>("document_json") ?? "null"); } catch { }
        document ??= NativeDocumentSchema.FromText(snapshot["lesson"]?["fields"]?.Value<string>("content") ?? "");
        var editor = new NativeDocumentEditor(document, language, true, false) { ResolveMediaAsync = id => LessonMediaService.PreviewAsync(service, id) };
        panel.Children.Add(editor);
        foreach (var material in (snapshot["materials"] as JArray)?.OfType<JObject>() ?? []) {
            panel.Children.Add(new TextBlock { Text = $"{t("Материјали за лекции")} · #{material["id"]} · {t("Ревизија")} {material["revision"]}", FontWeight = FontWeights.SemiBold });
            AddFields("ec_materials", material["fields"]);
            var url = material["fields"]?.Value<string>("url") ?? "";
            var kind = material["fields"]?.Value<string>("kind") ?? "";
            var attachmentId = material["fields"]?.Value<string>("attachment_id") ?? "";
            // An image or video with a url or attachment is shown as a one-node document that
            // shares the lesson's media resolver. Otherwise only an absolute https url becomes a
            // link, and http or relative urls are not shown as links.
            if (kind is "image" or "video" && (url != "" || attachmentId != "")) {
                panel.Children.Add(new NativeDocumentEditor(new JObject {
                    ["type"] = "doc",
                    ["content"] = new JArray(new JObject { ["type"] = kind == "image" ? "lessonImage" : "lessonVideo", ["attrs"] = new JObject { ["src"] = url, ["attachmentId"] = attachmentId } })
                }, language, true, false) { ResolveMediaAsync = editor.ResolveMediaAsync });
            }
            else if (Uri.TryCreate(url, UriKind.Absolute, out var link) && link.Scheme == "https") panel.Children.Add(new HyperlinkButton { Content = t("Отвори"), NavigateUri = link });
            var fileId = material["fields"]?.Value<string>("attachment_id");
            // Each material with an attachment gets its own button and error text, so one failed
            // download does not affect the others.
            if (!string.IsNullOrEmpty(fileId)) {
                var button = new Button { Content = t("Преземи прикачена датотека") }; var error = new TextBlock { TextWrapping = TextWrapping.Wrap };
                button.Click += async (_, _) => { button.IsEnabled = false; try { await DownloadAsync(service, fileId, owner); } catch (Exception e) { error.Text = t(e.Message); } finally { button.IsEnabled = true; } };
                panel.Children.Add(button); panel.Children.Add(error);
            }
        }
        // The content is wrapped in a ScrollViewer capped at 560 so long snapshots scroll inside
        // the dialog.
        await new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = t("Зачувана содржина на лекцијата"), Content = new ScrollViewer { Content = panel, MaxHeight = 560 }, CloseButtonText = t("Затвори") }.ShowAsync();
    }
}
