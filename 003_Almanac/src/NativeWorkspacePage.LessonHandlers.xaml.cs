/*
 * Loads, saves and extends lessons through the portal service, and routes admission and material
 * actions through the same service. A lesson save packs form values and the editor's JSON document
 * into one "save" request and clears the shared _dirty flag only when that request succeeds. A
 * MediaChoice instance carries an uploaded attachment from InsertMediaFromPickerAsync to AddMedia,
 * which adds the media block and sets _dirty.
 */
using Windows.Storage.Pickers;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// Filled by the picker step; a null Attachment tells AddMedia to use the form's URL instead.
    /// </summary>
    sealed class MediaChoice
    {
        public string Attachment;
        public string Local;
    }

    async Task ReloadLessonAsync(JObject row)
    {
        // A row without a positive id is an unsaved lesson, so a copy of the row itself is edited
        // and the row is not changed.
        JObject doc = row.Value<long>("id") > 0 ? await _service.PortalAsync("center_lesson_get", new JObject { ["id"] = row["id"] }) : (JObject)row.DeepClone();
        JObject page = await _service.PortalAsync("center_lesson_page", new JObject { ["subjectId"] = _subjectId });
        await LessonEditorAsync(doc, page);
    }

    async Task<JObject> SaveAsync(JObject row, JObject current, NativeForm form, NativeDocumentEditor editor, ProgressRing saveProgress, Button historyButton = null, Button materialButton = null)
    {
        JObject values = form.Values();
        JObject request = Request(row);
        request["module"] = "ec_lessons";
        // These keys go at the top level of the request, not into the saved fields; a missing key
        // is sent as an empty string.
        foreach (string key in new[] { "decision", "reason", "signedOriginal" })
        {
            request[key] = values[key] ?? "";
            values.Remove(key);
        }
        // Merging onto a copy of current keeps fields the form did not return.
        JObject fields = (JObject)current.DeepClone();
        fields.Merge(values);
        fields["subject_id"] = _subjectId.ToString();
        JObject document = editor.Document;
        string json = document.ToString(Formatting.None);
        // The limit counts compact JSON characters, so a document of 200,001 characters is
        // rejected before anything is sent.
        if (json.Length > 200_000) throw new InvalidOperationException(T("Лекцијата е преголема. Поделете ја на повеќе лекции."));
        string plain = NativeDocumentEditor.PlainText(document);
        fields["document_json"] = json;
        // The plain text is cut to 12000 characters; for example, 15000 characters of text keep
        // the first 12000.
        fields["content"] = plain[..Math.Min(12000, plain.Length)];
        fields.Remove("period_id"); fields.Remove("_lesson_snapshot");
        request["fields"] = fields;
        saveProgress.Visibility = Visibility.Visible; saveProgress.IsActive = true;
        // Storing the returned id and revision in row makes the next save of the same row use
        // them, and fields returned by the server replace the local ones. If the call throws,
        // _dirty stays set and the buttons stay as they were.
        try { JObject result = await _service.PortalAsync("save", request); row["id"] = result["id"]; row["revision"] = result["revision"]; fields = result["fields"] as JObject ?? fields; editor.MarkSaved(); _dirty = false; if (historyButton is not null) historyButton.IsEnabled = true; if (materialButton is not null) materialButton.IsEnabled = true; return fields; }
        finally { saveProgress.IsActive = false; saveProgress.Visibility = Visibility.Collapsed; }
    }

    Task OpenMaterialAsync(JObject row, JObject material, bool readOnly, Func<Task> refresh)
    {
        return MaterialAsync(row, material, readOnly, refresh);
    }

    async Task DiscardAsync(Func<Task> reload)
    {
        if (await ConfirmDiscardAsync()) { _dirty = false; await Run(reload, true); }
    }

    async void InsertMedia(NativeDocumentEditor editor, string kind)
    {
        // The exception is caught here because an async void method has no caller that could
        // observe it.
        try { await InsertMediaAsync(editor, kind); } catch (Exception ex) { Error(ex); }
    }

    async Task InsertMediaFromPickerAsync(string kind, NativeForm form, MediaChoice choice)
    {
        var picker = new FileOpenPicker();
        // Any kind other than lessonImage gets the video extensions.
        foreach (string extension in kind == "lessonImage" ? new[] { ".png", ".jpg", ".jpeg", ".webp", ".gif" } : new[] { ".mp4", ".webm", ".ogg" }) picker.FileTypeFilter.Add(extension);
        // A desktop WinUI picker must be given an owner window handle before it is shown.
        WinRT.Interop.InitializeWithWindow.Initialize(picker, _navigation.OwnerHwnd);
        var file = await picker.PickSingleFileAsync();
        // A cancelled pick leaves the choice unchanged.
        if (file is null) return;
        JObject upload = await LessonMediaService.UploadAsync(_service, file.Path, null);
        choice.Attachment = upload.Value<string>("attachmentId");
        choice.Local = file.Name;
        form.Children.Add(Text(file.Name, 15));
    }

    Task AddMedia(JObject values, string kind, NativeDocumentEditor editor, MediaChoice choice)
    {
        string url = values.Value<string>("url") ?? "";
        // Without an uploaded attachment, only an absolute https URL is accepted.
        if (choice.Attachment is null && (!Uri.TryCreate(url, UriKind.Absolute, out Uri u) || u.Scheme != "https")) throw new InvalidOperationException(T("Изберете датотека или внесете HTTPS адреса."));
        // With an attachment, src is left empty. The alt text falls back to the picked file name,
        // then to an empty string.
        editor.AddBlock(new JObject { ["type"] = kind, ["attrs"] = new JObject { ["attachmentId"] = choice.Attachment ?? "", ["src"] = choice.Attachment is null ? url : "", ["alt"] = values.Value<string>("alt") ?? choice.Local ?? "" } }, false);
        _dirty = true;
        return Task.CompletedTask;
    }

    async void ChildChanged(ComboBox chooser, string kind)
    {
        if (chooser.SelectedItem is not ComboBoxItem item) return;
        // The page index is reset so the new child's admissions are listed from the first page.
        _dossierChild = (long)item.Tag; _page = 0; await Run(() => AdmissionsAsync(kind), true);
    }

    /// <summary>
    /// The cast throws if an item's Tag does not hold a long.
    /// </summary>
    bool IsSelectedChild(ComboBoxItem item) => (long)item.Tag == _dossierChild;

    Task NewAdmissionAsync(string kind) => AdmissionEditAsync(null, kind, null, null, null);

    Task OpenAdmissionAsync(JObject row) => Run(() => AdmissionRowAsync(row), true);

    async Task AdmissionRowAsync(JObject row)
    {
        JObject detail = await _service.PortalAsync("admission_get", new JObject { ["id"] = row["id"] });
        await AdmissionDetailAsync(detail, null);
    }

    (string, string) MaterialOption(JObject option) => (option.Value<string>("value"), T(option.Value<string>("mk")));

    async Task SaveMaterialAsync(JObject row, JObject lesson, JObject fields)
    {
        // The material is linked to its lesson through the lesson id, sent as a string.
        fields.Remove("_requestId");
        fields["lesson_id"] = lesson["id"].ToString();
        JObject request = Request(row);
        request["module"] = "ec_materials";
        request["fields"] = fields;
        await _service.PortalAsync("save", request);
    }
}
