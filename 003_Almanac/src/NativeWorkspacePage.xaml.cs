/*
 * Builds the page's editing and viewing dialogs out of NativeForm instances: privacy retention
 * policies, privacy decisions, completion evidence with a file hash, paged change history, and a
 * generic record editor driven by the module definitions in _profile. Each editing dialog runs
 * through EditAsync with a callback that turns checkbox and number inputs into typed values before
 * handing them to the privacy request service or to RecordEditScope. Successful privacy edits
 * reload the request list through PrivacyRequestsAsync. The section selector is filled through
 * AddSection, which hides sections the user may not open and disables those whose capability flags
 * the profile lacks. Unloading the page sets _disposed and invalidates every helper service and
 * dialog it holds.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Storage;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// A null row means a new policy. The category list then leaves out every category already in
    /// data["policies"], while an edit offers only the row's own category, so each category keeps
    /// at most one policy. data must hold a "policies" array.
    /// </summary>
    private async Task PrivacyPolicyAsync(JObject row, JObject data)
    {
        var form = new NativeForm(_language);
        var existing = ((JArray)data["policies"]!).OfType<JObject>().Select(p => p.Value<string>("category")).ToHashSet();
        form.Choice("category", "Категорија", PrivacyRequestService.Categories.Where(k => row == null ? !existing.Contains(k) : k == row.Value<string>("category")).Select(k => (k, T(PrivacyLabel(k)))), row?.Value<string>("category") ?? "", true);
        // The month count is written with the invariant culture so that it matches the invariant
        // int.Parse in the save callback.
        form.Number("months", "Месеци", row?.Value<int>("months").ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "", true, true);
        PrivacyText(form, "startEvent", "Почетен настан за чување", row?.Value<string>("startEvent") ?? "", 1000, true);
        PrivacyText(form, "basis", "Правна основа", row?.Value<string>("basis") ?? "", 2000, true);
        form.Check("hold", "Активна правна забрана за бришење", row?.Value<bool>("hold") ?? false);
        PrivacyText(form, "holdEvidence", "Основ за забрана или ослободување", row?.Value<string>("holdEvidence") ?? "", 2000, true);
        form.Choice("expiryAction", "Постапка по истек", new[] { "review", "archive", "restrict", "erase" }.Select(k => (k, T(PrivacyLabel(k)))), row?.Value<string>("expiryAction") ?? "review", true);
        if (await EditAsync("Политика за чување", form, async values =>
        {
            // The form yields strings, so months is replaced by an int here, for example "24"
            // becomes 24, before the "policy_save" change is sent with the original row.
            values["months"] = int.Parse(form.Value("months"), System.Globalization.CultureInfo.InvariantCulture);
            // IsChecked is a nullable bool, and comparing it with true maps an unset box to false.
            values["hold"] = ((CheckBox)form.Inputs["hold"]).IsChecked == true;
            await _privacyRequests.ChangeAsync("policy_save", row, values);
        })) await PrivacyRequestsAsync();
    }

    /// <summary>
    /// The decision defaults to "approve", and the review text is required. The confirmation
    /// checkbox is sent as a real bool along with the "decide" change.
    /// </summary>
    private async Task PrivacyDecisionAsync(JObject row)
    {
        var form = new NativeForm(_language);
        PrivacyDetails(form, row, false);
        form.Choice("decision", "Одлука", new[] { "approve", "refuse" }.Select(k => (k, T(PrivacyLabel(k)))), "approve", true);
        PrivacyText(form, "review", "Процена на законска основа и задржување", "", 2000, true);
        PrivacyText(form, "deliveryReference", "Доказ за доставен одговор", "", 1000);
        form.Check("reviewConfirmed", "Ја проверив независната законска основа, рокот и забраните", false);
        if (await EditAsync("Одлука", form, async values =>
        {
            values["reviewConfirmed"] = ((CheckBox)form.Inputs["reviewConfirmed"]).IsChecked == true;
            await _privacyRequests.ChangeAsync("decide", row, values);
        })) await PrivacyRequestsAsync();
    }

    private async Task PrivacyCompleteAsync(JObject row)
    {
        var form = new NativeForm(_language);
        // This note tells the user that a decision alone changes no data. Completion is recorded
        // separately with result and delivery references.
        form.Children.Add(Text(T("Одлуката не ги менува податоците. Завршување се евидентира по реално извршување и доставен доказ."), 15));
        PrivacyText(form, "resultReference", "Доказ за извршен исход", "", 1000, true);
        PrivacyText(form, "deliveryReference", "Доказ за доставен одговор", "", 1000, true);
        // The hash box is filled by the picker button below rather than typed by hand.
        form.Text("resultSha256", "SHA-256 на доказот", "", true, false, true);
        ActionButton(form, "Избери доказ за отпечаток", async () =>
        {
            // WinUI desktop pickers need the owner window handle set before use, or showing them
            // fails.
            var input = new Windows.Storage.Pickers.FileOpenPicker();
            WinRT.Interop.InitializeWithWindow.Initialize(input, WinRT.Interop.WindowNative.GetWindowHandle(App.MainAppWindow));
            input.FileTypeFilter.Add("*");
            if (await input.PickSingleFileAsync() is StorageFile file)
            {
                using var stream = await file.OpenStreamForReadAsync();
                // The whole file is read into a buffer sized from stream.Length, in reads of at
                // most 1 MiB. A read that returns 0 before the buffer is full means the stream
                // ended early, so the loop throws instead of hashing a partly empty buffer.
                byte[] bytes = new byte[stream.Length];
                int offset = 0;
                while (offset < bytes.Length)
                {
                    int read = await stream.ReadAsync(bytes, offset, System.Math.Min(1024 * 1024, bytes.Length - offset));
                    if (read == 0) throw new Exception(T("Доказот се затвори пред целосно читање."));
                    offset += read;
                }
                ((TextBox)form.Inputs["resultSha256"]).Text = Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(bytes)).ToLowerInvariant();
            }
        });
        form.Check("executionConfirmed", "Целиот одобрен опфат е извршен и одговорот е доставен", false);
        if (await EditAsync("Евидентирај извршен исход", form, async values =>
        {
            // Completion is sent only with the confirmation flag converted to a bool. The request
            // list reloads when EditAsync reports success.
            values["executionConfirmed"] = ((CheckBox)form.Inputs["executionConfirmed"]).IsChecked == true;
            await _privacyRequests.ChangeAsync("complete", row, values);
        })) await PrivacyRequestsAsync();
    }

    /// <summary>
    /// The same row id goes out as both the request id and the policy id, or 0 when row is null.
    /// policy selects whether entries come from the "changes" object or from "events", and whether
    /// each entry shows "summary" or "detail".
    /// </summary>
    private async Task PrivacyHistoryAsync(JObject row, bool policy)
    {
        var content = new StackPanel { Spacing = 14 };
        var entries = new StackPanel { Spacing = 12 };
        var more = new Button { Content = T("Следна") };
        var error = new InfoBar { IsClosable = true };
        // page counts pages that loaded successfully. It starts at 0, so the first load clears the
        // list and later loads append the next block of 50.
        int page = 0;

        async Task Load()
        {
            try
            {
                var data = await _service.PortalAsync("privacy_profile", new JObject { ["privacyRequestId"] = ((long?)row?["id"]) ?? 0, ["privacyPolicyId"] = ((long?)row?["id"]) ?? 0, ["page"] = page, ["pageSize"] = 50 });
                if (page == 0) entries.Children.Clear();
                foreach (var item in ((JArray?)(policy ? (data["changes"] as JObject) : data["events"])?["items"] ?? new JArray()).OfType<JObject>())
                {
                    double when = item.Value<double>("changedAt");
                    // changedAt is read as Unix milliseconds and shown in local time. A missing
                    // value reads as 0 and shows an empty time.
                    string time = when == 0 ? "" : DateTimeOffset.FromUnixTimeMilliseconds((long)when).LocalDateTime.ToString("dd.MM.yyyy HH:mm");
                    entries.Children.Add(Text($"{time} · {item.Value<string>("actorName")}\n{T(item.Value<string>(policy ? "summary" : "detail"))}", 14));
                }
                // The Next button stays visible only while the server reports hasMore.
                more.Visibility = Bool(((JObject?)(policy ? (data["changes"] as JObject) : data["events"]))?["hasMore"]) ? Visibility.Visible : Visibility.Collapsed;
                error.IsOpen = false;
                // page advances only after a successful load. A failure shows the error in the
                // InfoBar, and the next click requests the same page again.
                page++;
            }
            catch (Exception e) { error.Severity = InfoBarSeverity.Error; error.Message = e.Message; error.IsOpen = true; }
        }

        more.Click += async (_, _) => await Load();
        content.Children.Add(error); content.Children.Add(entries); content.Children.Add(more);
        await Load();
        await ShowReadOnlyDialogAsync("Историја", content);
    }

    static readonly string[] GuardianFlags = { "legalCustody", "canView", "canCommunicate", "canPickup" };
    /// <summary>
    /// Returns the Tag of the selected ComboBoxItem, or "" when nothing is selected or the item
    /// carries no tag.
    /// </summary>
    string Choose(ComboBox combo) => (combo.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "";

    /// <summary>
    /// Matches on the string form of each record's "id" and returns the first hit, or null.
    /// </summary>
    static JObject? Record(System.Collections.Generic.List<JObject> records, string id)
        => records.FirstOrDefault(record => record["id"]?.ToString() == id);

    /// <summary>
    /// Values are seeded from row["fields"], then from defaults, then from an empty object. First
    /// throws if _profile has no module with this key. Reference lists come from one "references"
    /// call in Center mode, or from one AllAsync load per referenced module otherwise.
    /// </summary>
    async Task<JObject> EditRecordAsync(string module, JObject? row = null, JObject? defaults = null, string? fixedReference = null, IReadOnlyDictionary<string, HashSet<long>>? referenceScope = null)
    {
        var definition = Items(_profile, "modules").OfType<JObject>().First(m => m.Value<string>("key") == module);
        var form = new NativeForm(_language, _service.SelectionScope);
        var fields = row?["fields"] as JObject ?? defaults ?? new JObject();
        var specs = (definition["fields"] as JArray ?? new JArray()).OfType<JObject>().ToArray();
        var referenceModules = specs.Where(field => field.Value<string>("type") == "reference").Select(field => field.Value<string>("ref")).Where(value => !string.IsNullOrWhiteSpace(value)).Distinct().ToArray();
        var references = Center && referenceModules.Length != 0
            ? (await _service.PortalAsync("references", new JObject { ["modules"] = new JArray(referenceModules) }))["references"] as JObject ?? new JObject()
            : new JObject();
        if (!Center)
        {
            foreach (var reference in referenceModules) references[reference] = new JArray(await AllAsync(reference));
        }
        // Outside Center mode the "years" items are remapped into period objects whose name also
        // fills the year property.
        var periods = Center ? Items(_profile, "periods")
            : new JArray(Items(await _service.PortalAsync("years"), "items").OfType<JObject>().Select(p => new JObject { ["id"] = p["id"]?.ToString(), ["name"] = p["name"], ["year"] = p["name"] }));
        GuardianRelationshipEditor? guardianRelationship = null;
        foreach (var field in specs)
        {
            string key = field.Value<string>("key");
            // Pattern precedence groups this as (ec_children or ec_guardians) and (year or title),
            // so those two fields are skipped for both modules.
            if (module is "ec_children" or "ec_guardians" && key is "year" or "title")
                continue;
            if (module == "ec_guardians" && key == "relationship")
            {
                guardianRelationship = new GuardianRelationshipEditor(fields.Value<string>(key) ?? "", T);
                form.Children.Add(guardianRelationship);
                continue;
            }
            // A missing year value defaults to the page's current _year. Every other missing value
            // becomes "".
            string current = fields.Value<string>(key) ?? (key == "year" ? _year : "");
            string label = field.Value<string>("mk") ?? key;
            bool required = field.Value<bool>("required");
            // In Center mode periods are filtered by ordinal string comparison of start against
            // the cutoff literal. ec_sessions keeps periods starting on or after it, and other
            // modules keep open-ended periods or those starting before it.
            if (key == "year") form.PeriodChoice("year", label, _service.SelectionScope, periods.OfType<JObject>().Where(p => {
                    if (!Center) return true;
                    string start = p.Value<string>("start") ?? "", end = p.Value<string>("end") ?? "";
                    if (module == "ec_sessions") return string.CompareOrdinal(start, "2025-12-20") >= 0;
                    return string.IsNullOrEmpty(end) || string.CompareOrdinal(start, "2025-12-20") < 0;
                }), current, required, row != null);
            else if (field["options"] is JArray options) form.Choice(key, label, options.OfType<JObject>().Select(o => (o.Value<string>("value") ?? "", T(o.Value<string>("mk") ?? ""))), current, required);
            else if (field.Value<string>("type") == "reference")
            {
                string id = field.Value<string>("ref");
                // When referenceScope has an entry for this field key, only those ids can be
                // chosen. Without one, every loaded reference is offered.
                var allowed = referenceScope != null && referenceScope.TryGetValue(key, out var ids) ? ids : null;
                form.Reference(key, label, _service.SelectionScope, id, (references[id] as JArray ?? new JArray()).OfType<JObject>().Where(r => allowed == null || allowed.Contains(Id(r))), current, required, row != null);
            }
            else if (field.Value<string>("type") == "date") form.Date(key, label, current, required);
            else if (field.Value<string>("type") is "number" or "decimal") form.Number(key, label, current, required, field.Value<string>("type") == "number");
            else if (field.Value<string>("type") == "time") form.Time(key, label, current, required);
            else form.Text(key, label, current, required, field.Value<string>("type") == "multiline");
            // Hidden fields and the fixed reference are collapsed, not skipped, so their inputs
            // stay in form.Inputs.
            if (field.Value<bool>("hidden") || key == fixedReference) form.Inputs[key].Visibility = Visibility.Collapsed;
            if (form.Inputs[key] is TextBox person && (key == "full_name" || field.Value<string>("en") == "Full name"))
                PersonNameFields.Split(form, person, T, required);
        }
        Action<JObject>? normalize = null;
        // For groups, normalize runs once now and again through BeforeRead before each read of the
        // form, always with an empty object.
        if (module == "groups" && AlmanacContract.Supports(_profile ?? new(), "groupConfigurationVersion"))
        {
            var controls = form.Inputs.ToDictionary(p => p.Key, p => (FrameworkElement)p.Value);
            normalize = NativeGroupRules.Attach(form, controls, definition, await _service.PortalAsync("group_options"), row, T,
                null, _service.SelectionScope);
            form.BeforeRead = () => normalize(new JObject());
            normalize(new JObject());
        }
        if (module is "children" or "ec_children")
        {
            string ageGroup = "";
            if (row != null)
            {
                try
                {
                    // Center mode reads the "ec_" variants of groups and enrollments. The child's
                    // groups are the titles of groups its enrollments point to, without duplicates
                    // and joined with commas.
                    string prefix = Center ? "ec_" : "";
                    var groups = await AllAsync(prefix + "groups");
                    var enrollments = (await AllAsync(prefix + "enrollments")).Where(e => e.Value<string>("child") == row.Value<string>("id")).Select(e => groups.FirstOrDefault(g => g.Value<string>("id") == e.Value<string>("group"))).Where(g => g != null);
                    ageGroup = string.Join(", ", enrollments.Select(g => F(g, "title")).Distinct());
                }
                catch { ageGroup = T("Групата не е вчитана"); }
                form.Children.Insert(0, NativeChildIdentity.Create(row, ageGroup, T));
            }
            // The title is built from the trimmed first and last names, leaving out empty parts.
            // For example " X " with an empty last name gives "X".
            void UpdateTitle()
            {
                if (form.Inputs.GetValueOrDefault("title") is TextBox title)
                    title.Text = string.Join(" ", new[] { "first_name", "last_name" }.Select(name => (form.Inputs.GetValueOrDefault(name) as TextBox)?.Text?.Trim()).Where(part => !string.IsNullOrEmpty(part)));
            }
            foreach (var key in new[] { "first_name", "last_name" })
                if (form.Inputs.GetValueOrDefault(key) is TextBox box)
                    box.TextChanged += (_, _) => UpdateTitle();
            UpdateTitle();
            // The title is set read-only, so it only changes through the name boxes.
            if (form.Inputs.GetValueOrDefault("title") is TextBox titleBox)
                titleBox.IsReadOnly = true;
        }
        // Archived or calculated rows open as a disabled read-only view, and the method returns
        // null, so callers must handle a null result.
        if (row?.Value<string>("state") is "archived" or "calculated")
        {
            foreach (var control in form.Inputs.Values)
                control.IsEnabled = false;
            guardianRelationship?.Disable();
            await ShowReadOnlyDialogAsync("Преглед", form);
            return null!;
        }
        if (row?.Value<string>("state") == "final")
            form.Evidence(true);
        // The edited values are saved through the page's record save (RecordEditScope.SaveAsync),
        // which keeps the host's answer.
        var save = new RecordEditScope { module = module, owner = this, row = row!, form = form, fields = fields, referenceScope = referenceScope!, guardianRelationship = guardianRelationship!, normalize = normalize! };
        // The result is whatever RecordEditScope.SaveAsync stored in saved.
        await EditAsync("Преглед / промена", form, save.SaveAsync);
        return save.saved!;
    }

    /// <summary>
    /// When _selecting is set, selection changes are ignored. Otherwise the selected item's tag is
    /// passed to SwitchAsync.
    /// </summary>
    private async void SectionsSelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (_selecting) return;
        if (_sections.SelectedItem is ComboBoxItem item)
            await SwitchAsync(item.Tag.ToString(), true);
    }

    private void PageUnloaded(object sender, RoutedEventArgs e)
    {
        // Each helper is invalidated with ?. because some may never have been created for this
        // page.
        _disposed = true;
        _lifecycle?.Invalidate();
        _guardianRights?.Invalidate();
        _consents?.Invalidate();
        _privacyRequests?.Invalidate();
        _centerIdentities?.Invalidate();
        _centerPublications?.Invalidate();
        _centerSafetyDialog?.Invalidate();
        _centerResourceDialog?.Invalidate();
        _calendarResourceService?.Invalidate();
        _centerFinanceDialog?.Invalidate();
        _centerFinanceLocationsDialog?.Invalidate();
        _centerVisitsDialog?.Invalidate();
        _centerBulkAttendanceDialog?.Invalidate();
        _centerPayerDialog?.Invalidate();
        _centerPricingDialog?.Invalidate();
        _centerSessionDialog?.Invalidate();
        _centerScheduleDialog?.Invalidate();
        _centerMakeupDialog?.Invalidate();
        _centerNoticeDialog?.Invalidate();
    }

    /// <summary>
    /// A section that is not allowed is left out entirely. One with an unsupported capability is
    /// added disabled with an explanatory tooltip. With no capabilities, All is true and the
    /// section is enabled.
    /// </summary>
    private void AddSection(string key, string title, bool allowed = true, params string[] capabilities)
    {
        if (!allowed) return;
        bool supported = capabilities.All(flag => AlmanacContract.Supports(_profile, flag));
        var item = new ComboBoxItem { Content = T(title), Tag = key, IsEnabled = supported };
        if (!supported)
            ToolTipService.SetToolTip(item, T("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување."));
        _sections.Items.Add(item);
    }

    /// <summary>
    /// Center sections need both the educationCenterVersion and the centerAdmissionVersion
    /// capability.
    /// </summary>
    private void AddCenterSection(string key, string title, bool allowed)
        => AddSection(key, title, allowed, "educationCenterVersion", "centerAdmissionVersion");

    private bool IsCurrentSection(ComboBoxItem i) => i.Tag.ToString() == _mode;
    /// <summary>
    /// A null language falls back to the page's current _language.
    /// </summary>
    private string TranslateIn(string value, LanguageX? language) => KindergartenService.Translate(value, language ?? _language);
}
