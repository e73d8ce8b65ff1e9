/*
 * Nested helper classes hold the state that the workspace page's buttons, filters and save
 * callbacks need. RecordEditScope.SaveAsync takes the submitted values and moves the request id
 * and the three decision keys into the portal envelope. It then merges what is left over a copy of
 * the stored fields, checks reference columns, derives a title and sends the result.
 * BackupJobActions and IsolatedRestoreAction share one job: a restore plan is fetched and shown
 * first, and the restore later sends back that same plan's id, target and hash. The checklist and
 * calendar scope build cards, buttons and row lookups from tables the page has already loaded.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    private sealed partial class RecordEditScope
    {
        internal async Task SaveAsync(JObject values)
        {
            // Module and request id are added to the request object built for the current row.
            var portal = Request(row);
            portal["module"] = module;
            // The request id is read before it is removed, so it reaches the envelope but never
            // the saved fields.
            portal["requestId"] = values["_requestId"];
            values.Remove("_requestId");
            // These keys belong to the envelope, not the record; when a key is absent, the indexer
            // yields null and an empty string is sent instead.
            foreach (var name in new[] { "decision", "reason", "signedOriginal" })
            {
                portal[name] = values[name] ?? "";
                values.Remove(name);
            }
            // The stored fields are cloned so the merge leaves this scope's copy untouched;
            // submitted values are overlaid on it.
            var simple = (JObject)fields.DeepClone();
            simple.Merge(values);
            if (referenceScope is not null)
            {
                // Each restricted column must be blank or parse to an id in its allowed set. With
                // allowed {4, 7}, the value "7" passes, while "9" or "abc" throws and nothing is
                // sent.
                foreach (var (column, allowed) in referenceScope)
                {
                    var value = simple.Value<string>(column);
                    if (!string.IsNullOrWhiteSpace(value) &&
                        (!long.TryParse(value, out var selected) || !allowed.Contains(selected)))
                    {
                        throw new DesktopAccessException();
                    }
                }
            }
            // Titles are derived after the merge, so they reflect the submitted names; a missing
            // full_name gives an empty title.
            if (module == "ec_children")
            {
                simple["title"] = NativeChildIdentity.FullName(simple);
            }
            if (module == "ec_guardians")
            {
                simple["title"] = (simple.Value<string>("full_name") ?? "").Trim();
            }
            // This is set after the merge, so it replaces any submitted relationship.
            if (guardianRelationship is not null) simple["relationship"] = guardianRelationship.Value;
            // Normalization runs last, so it sees the derived title and relationship.
            normalize?.Invoke(simple);
            portal["fields"] = simple;
            // The reply is kept in saved; if the call throws, saved keeps its previous value.
            saved = await owner._service.PortalAsync("save", portal);
        }
    }
    /// <summary>
    /// The filter matches only options whose id token parses as a long contained in allowed, which
    /// must be assigned before Matches is called.
    /// </summary>
    private sealed class AllowedOptionFilter
    {
        public HashSet<long>? allowed;
        internal bool Matches(JObject option)
        {
            var token = option["id"];
            return token is not null && long.TryParse(token.ToString(), out var id) && allowed!.Contains(id);
        }
    }

    private sealed class RecordFormInputs
    {
        public Dictionary<string, FrameworkElement>? controls;
        public RecordEditScope scope = null!;

        internal void AddInputs()
        {
            // Each control is registered under its key, overwriting any existing entry; a value
            // that is not a Control makes the cast throw.
            foreach (var item in controls!) scope.form.Inputs[item.Key] = (Control)item.Value;
        }
    }
    private sealed class RecordGroupLookup
    {
        public List<JObject>? groups;
        public RecordEditScope scope = null!;

        /// <summary>
        /// Returns the first group whose id text equals the entry's group_id; when none matches,
        /// FirstOrDefault yields null.
        /// </summary>
        internal JObject GroupOf(JObject entry)
        {
            return groups!.FirstOrDefault(new RecordGroupMatch { lookup = this, entry = entry }.Matches)!;
        }
    }
    private sealed class RecordGroupMatch
    {
        public JObject? entry;
        public RecordGroupLookup lookup = null!;

        /// <summary>
        /// The two ids are compared as exact strings, so "7" and "07" do not match.
        /// </summary>
        internal bool Matches(JObject g) => g["id"]!.ToString() == lookup.scope.owner.F(entry!, "group_id");
    }
    /// <summary>
    /// Per-job state captured by the buttons of one backup card.
    /// </summary>
    private sealed class BackupJobActions
    {
        public string id = null!;
        public NativeWorkspacePage page = null!;
        public JObject job = null!;
        public StackPanel card = null!;
        public JObject? capabilities;
        internal bool IsJobPanel(Border border)
        {
            // A panel belongs to this job when its Tag is a BackupPanelKey carrying the job's id.
            return border.Tag is BackupPanelKey key && key.Id == id;
        }

        internal Task DownloadAsync() => page.Run(async delegate
                {
                    // The audit attempt begins before the picker opens, so a dismissed dialog is
                    // also recorded, as a cancel.
                    await using var attempt = await ClientAuditAction.BeginAsync(
                        page._navigation.User,
                        page._navigation.School.Company_ID,
                        page._navigation.School.Role,
                        "backup",
                        "export"
                    );
                    var picker = new Windows.Storage.Pickers.FileSavePicker
                    {
                        SuggestedFileName = "almanac-server-" + job.Value<string>("id")
                    };
                    picker.FileTypeChoices.Add(page.T("Серверски шифриран пакет"), [".almanac-server-backup"]);
                    // In a desktop WinUI app, the picker needs the owner window handle before it
                    // can be shown.
                    WinRT.Interop.InitializeWithWindow.Initialize(picker, page._navigation.OwnerHwnd);
                    var file = await picker.PickSaveFileAsync();
                    if (file is null)
                    {
                        await attempt.CancelAsync();
                        return;
                    }
                    // CompleteAsync runs only after the download returns; if the download throws,
                    // neither complete nor cancel is called before the attempt is disposed.
                    await page._backups.DownloadAsync(job, file.Path);
                    await attempt.CompleteAsync();
                    card.Children.Add(page.Text(page.T("Пакетот е преземен и спореден. За дешифрирање е потребен одделниот операторски клуч."), 15));
                }, true);

        internal Task PlanRestoreAsync() => page.Run(async delegate
                {
                    // The plan is requested with a copy of the job id, so the request object does
                    // not take the job's token as its own.
                    var plan = await page._backups.SendAsync("restore_plan", new JObject { ["id"] = job["id"]!.DeepClone() });
                    var card = page.Card(page.T("План за изолирано обновување"), page.T("Само однапред одобрен синтетички пакет и празен тест-target. Нема production restore."));
                    // The new card is tagged with the job id, so IsJobPanel can find it later.
                    page.MarkBackupPanel(card, id);
                    card.Children.Add(page.Text($"{page.T("Тест-target")}: {plan["targetId"]}", 15));
                    card.Children.Add(page.Text($"SHA-256 {plan["sha256"]}", 15));
                    card.Children.Add(page.Text($"{page.T("План")}: {plan["planHash"]}", 15));
                    foreach (var table in ((JArray)plan["tables"]!).OfType<JObject>())
                        card.Children.Add(page.Text($"{table["name"]} · {table["rows"]} · {table["sha256"]}", 15));
                    // The plan is kept here so the restore sends exactly the target and hash
                    // listed on this card.
                    var restore = new IsolatedRestoreAction { backup = this, plan = plan };
                    page.ActionButton(card, "Изврши одобрено изолирано обновување", restore.RestoreAsync);
                }, true);
    }
    private sealed class IsolatedRestoreAction
    {
        public JObject? plan;
        public BackupJobActions backup = null!;

        internal Task RestoreAsync() => backup.page.Run(async delegate
                {
                    // Declining the confirmation returns before any request is made.
                    if (!await backup.page.Confirm("Изолирано обновување", "Ќе се создадат табели само во одобрениот празен тест-target. Прекин бара проверка на исходот, без автоматско повторување."))
                    {
                        return;
                    }
                    // Each click creates a new request id; the id, target and plan hash are copied
                    // from the plan that was shown.
                    var result = await backup.page._backups.SendAsync("restore", new JObject
                    {
                        ["id"] = plan!["id"]!.DeepClone(),
                        ["targetId"] = plan["targetId"]!.DeepClone(),
                        ["planHash"] = plan["planHash"]!.DeepClone(),
                        ["confirmIsolatedRestore"] = true,
                        ["requestId"] = Guid.NewGuid().ToString("D")
                    });
                    backup.page.ShowBackup(result, backup.capabilities);
                }, true);
    }

    private sealed class CenterSetupChecklist
    {
        public NativeWorkspacePage page = null!;
        public Dictionary<string, List<JObject>>? sources;

        internal void AddItem(string id, string title, string instruction, string target, int? count)
        {
            var card = page.Card(page.T(title), page.T(instruction));
            AutomationProperties.SetAutomationId(card, "CenterSetup-" + id);
            // A null count shows the needs-check message with no number; a positive count shows
            // the has-records message; zero or less shows the no-records message. For example, 3
            // is appended as ": 3", formatted for the page language.
            var text = page.Text(page.T(count switch { null => "Потребна е проверка", > 0 => "Има записи", _ => "Нема записи" }) + (count is null ? "" : ": " + count.Value.ToString(AlmanacValues.Culture(page._language))), 15);
            AutomationProperties.SetAutomationId(text, "CenterSetupState-" + id);
            card.Children.Add(text);
            // The open button is added only when the page allows opening the target.
            if (page.CanOpenCenterTarget(target))
            {
                AutomationProperties.SetAutomationId(page.ActionButton(card, "Отвори постапка", () => page.OpenCenterTargetAsync(target)), "CenterSetupOpen-" + id);
            }
        }
        internal int? ActiveRecords(string module)
        {
            // Returns null when the module was not loaded, which keeps it apart from zero. Rows
            // without a state count as active, so the states active, archived and none give 2.
            return sources!.TryGetValue(module, out var rows)
                ? rows.Count(r => r.Value<string>("state") != "archived")
                : null;
        }
        internal Task OpenPeriodsAsync() => page.Run(() => page.CenterPeriodsAsync(null, false), true);
    }

    /// <summary>
    /// Binds one target so its open action can be passed as a plain delegate.
    /// </summary>
    private sealed class CenterSetupLink
    {
        public string target = null!;
        public CenterSetupChecklist checklist = null!;

        internal Task OpenAsync() => checklist.page.OpenCenterTargetAsync(target);
    }

    private sealed partial class CenterCalendarScope
    {
        /// <summary>
        /// Rows indexed first by module, then by their id text.
        /// </summary>
        public Dictionary<string, Dictionary<string, JObject>>? byId;
        public NativeWorkspacePage page = null!;

        internal JObject FindRow(string module, JObject source, string key)
        {
            // The row is looked up by the value of key in source; an unknown module throws
            // KeyNotFoundException, and a missing row throws AlmanacValueException.
            return byId![module].GetValueOrDefault(page.F(source, key)) ?? throw new AlmanacValueException(false);
        }
        internal void AddIconButton(string label, string glyph, Func<Task> action)
        {
            // The button shows only an icon, so the translated label is given as the automation
            // name and the tooltip.
            var button = new Button { Width = 36, Height = 36, Padding = new Thickness(0), Content = new FontIcon { Glyph = glyph, FontSize = 16 } };
            AutomationProperties.SetName(button, page.T(label));
            ToolTipService.SetToolTip(button, page.T(label));
            // Each click awaits the action; controls must be assigned before this method is
            // called.
            button.Click += async (_, _) => await action();
            controls!.Children.Add(button);
        }
        public FlowPanel? controls;
        public List<JObject>? resourceAssets;
        public FlowPanel? actions;
        public ComboBox? location, typedRoom;
        public bool resourceSupported;
        public List<JObject>? resourceBindings;
        public StackPanel? result;
        public CheckBox? week;
        public CenterResourceService? resourceService;
        public DateTimeOffset loadedAt;
        public JObject[]? bookings;
        public CheckBox? cancelled;
        public ComboBox? period;
        public ComboBox? group;
        public ComboBox? teacher;
        public ComboBox? child;
        public ComboBox? room;
        public JObject[]? visibleTerms;
        public Dictionary<string, List<JObject>>? tables;
        public bool suppressDate;
        public CalendarDatePicker? date;
        public Func<JObject, bool>? termFilter;
        public Func<JObject, string>? termKey;
        public Func<JObject, bool>? bookingFilter;
        public Func<JObject, (long, string, bool)>? seatSelector;
        public Func<Task>? refresh;
        public Func<Task>? previous;
        public Func<Task>? next;
        public SelectionChangedEventHandler? filterChanged;
    }
}
