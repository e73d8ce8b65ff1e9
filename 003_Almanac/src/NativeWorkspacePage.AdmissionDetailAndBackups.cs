/*
 * Renders an admission record's detail card with workflow buttons that depend on its state and
 * kind, a filtered and paged security audit log, a backup screen for listing, checking and
 * creating server packages, and launchers for the center session and notice dialogs. Filter,
 * paging and request-id values live in page fields (`_audit*`, `_backup*`), so they survive
 * redraws. Every screen redraws itself by calling its own method again through `Run`. Backup cards
 * carry a `BackupPanelKey` tag, so a newer status for the same package replaces its card instead
 * of adding a second one.
 */
using System;
using System.Linq;
using System.Globalization;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Documents;
using TranslateX;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage
    {
        /// <summary>
        /// Shows one admission-related record as a card. `back` drives the Back button; when it is
        /// null, Back falls through to `ReturnToListAsync`. Records opened from the linked-id
        /// buttons receive a `JObject` holding only `id`, so the other fields read as null and use
        /// their fallbacks.
        /// </summary>
        private async Task AdmissionDetailAsync(JObject row, Func<Task>? back = null)
        {
            long recordId = row.Value<long>("id");
            // The registered closure captures the same `row` and `back`, so the view can be
            // rebuilt later with identical arguments.
            RememberView(() => AdmissionDetailAsync(row, back));
            // The toolbar is cleared only when a `back` callback is given; otherwise whatever the
            // list placed there stays.
            if (back != null) _tools.Children.Clear();
            _records.Children.Clear();
            // The title falls back to `"#" + id` when the record has no `number`, for example
            // `#42`. The subtitle joins the kind title and the state label.
            StackPanel panel = Card(row.Value<string>("number") ?? "#" + row["id"], AdmissionTitle(row.Value<string>("kind") ?? "") + " · " + AdmissionState(row.Value<string>("state") ?? ""));
            // A missing or non-object `fields` value becomes an empty collection expression, so
            // `FieldsView` never receives null.
            panel.Children.Add(FieldsView(row["fields"] as JObject ?? []));
            if (row["currentTerms"] is JObject terms)
            {
                panel.Children.Add(Text(T("Тековни услови"), 19));
                panel.Children.Add(FieldsView(terms));
            }
            // For contracts, the stored `template_snapshot` text is parsed as JSON, and its
            // `document` object is resolved against the row's values for a preview. Malformed JSON
            // is swallowed, so the rest of the detail still renders, just without the preview.
            if (row.Value<string>("kind") == "contract")
                try
                {
                    if (JObject.Parse(F(row, "template_snapshot"))["document"] is JObject snapshotDocument)
                        panel.Children.Add(new Expander
                        {
                            Header = T("Преглед на договор"),
                            Content = new NativeDocumentEditor(NativeDocumentSchema.Resolve(snapshotDocument, NativeDocumentSchema.Values(row)), _language, true),
                            HorizontalAlignment = HorizontalAlignment.Stretch
                        });
                }
                catch (Newtonsoft.Json.JsonException) { }
            FlowPanel actions = new() { Spacing = 8 };
            panel.Children.Add(actions);
            string state = row.Value<string>("state") ?? "";
            string kind = row.Value<string>("kind") ?? "";
            // `AdmissionScope` bundles the page, the record and the navigation context, so edit,
            // annex, history, preview, print and return handlers share one set of values.
            var admission = new AdmissionScope { page = this, recordId = recordId, back = back, row = row, kind = kind };
            // Drafts can be edited and submitted by approvers or by their creator. This applies
            // only when the kind is not `admission`.
            if (state == "draft" && (_listing.Value<bool>("canApprove") || row.Value<long>("createdBy") == _listing.Value<long>("userId")) && kind != "admission")
            {
                ActionButton(actions, "Уреди нацрт", admission.EditAsync);
                // Each click on submit generates a fresh `requestId` in GUID `D` format before
                // calling `admission_submit`. The detail is then redrawn from the `row` captured
                // here.
                ActionButton(actions, "Поднеси за одобрување", async () => { JObject r = Request(row); r["requestId"] = Guid.NewGuid().ToString("D"); await _service.PortalAsync("admission_submit", r); await Run(() => AdmissionDetailAsync(row, back), true); });
            }
            // Approvers see three decision buttons on submitted records. Each action code later
            // becomes the suffix of the service operation, for example `approve` gives
            // `admission_approve`.
            if (_listing.Value<bool>("canApprove") && state == "submitted")
                foreach ((string action, string label) in new[] { ("approve", "Одобри"), ("return", "Врати за дополнување"), ("reject", "Одбиј") })
                    ActionButton(actions, label, () => AdmissionDecisionAsync(row, action, back));
            // Recording a signature is offered only for approved contracts and annexes, and only
            // to approvers.
            if (_listing.Value<bool>("canApprove") && state == "approved" && (kind == "contract" || kind == "annex")) ActionButton(actions, "Евидентирај потпишување", () => AdmissionDecisionAsync(row, "sign", back));
            if (kind == "contract" && state == "signed") ActionButton(actions, "Нов анекс", async () => await Run(admission.AnnexAsync, true));
            ActionButton(actions, "Историја", admission.ShowHistoryAsync);
            if (state == "approved" || state == "signed") ActionButton(actions, "Печати документ", admission.PreviewAsync);
            if (kind == "admission" && state == "approved") ActionButton(actions, "Печати потврда", admission.PrintAsync);
            // `admission_id` and `contract_id` link to related records. Only values that parse as
            // positive `long` numbers get a button, so `0`, empty or text values are skipped. The
            // linked record opens without a `back` callback.
            foreach ((string key, string label) in new[] { ("admission_id", "Отвори одлука"), ("contract_id", "Отвори договор") })
                if (long.TryParse(F(row, key), out long id) && id > 0)
                    ActionButton(actions, label, async () => await Run(() => AdmissionDetailAsync(new JObject { ["id"] = id }), true));
            // When `back` is null, `back?.Invoke()` yields a null `Task`, and `??` then picks
            // `ReturnToListAsync`.
            ActionButton(actions, "Назад", async () => await Run(() => back?.Invoke() ?? admission.ReturnToListAsync(), true));
            // Every other `await` here sits inside a lambda, so this line is the only `await` in
            // the method body itself.
            await Task.CompletedTask;
        }
        /// <summary>
        /// Collects decision details in a form whose fields depend on the action, posts them as
        /// `"admission_" + action`, and redraws the detail from the server's returned record.
        /// </summary>
        private async Task AdmissionDecisionAsync(JObject row, string action, Func<Task>? back = null)
        {
            NativeForm form = new(_language);
            if (action == "sign")
            {
                // The signer's full name is split into separate name inputs by
                // `PersonNameFields.Split`, working from the one text box created here.
                form.Text("signer", "Родител / старател — потписник", "", true, false, false);
                PersonNameFields.Split(form, (TextBox)form.Inputs["signer"], T, true);
                form.Date("signedDate", "Датум на потпишување");
                form.Text("signedOriginal", "Потпишан оригинал од двете страни — референца", "", true, false, false);
            }
            else
            {
                form.Text("reason", "Образложение", "", true, true, false);
                // Approving a termination also records the notice or agreement date and its
                // reference.
                if (row.Value<string>("kind") == "termination" && action == "approve")
                {
                    form.Date("noticeDate", "Датум на известување / спогодба");
                    form.Text("noticeOriginal", "Доставено известување / спогодба — референца", "", true, false, false);
                }
                if (row.Value<string>("kind") == "application" && action == "approve")
                {
                    // When an application is approved, the age-exception reason is prefilled from
                    // the record's existing `age_exception` value.
                    form.Text("ageException", "Причина за исклучок од возраста", F(row, "age_exception"), false, true, false);
                }
            }
            // `saved` is assigned only inside the save callback and read only when `EditAsync`
            // reports success.
            JObject saved = null!;
            if (await EditAsync("Потврди", form, async values =>
            {
                JObject requested = Request(row);
                // The form's `_requestId` is moved to `requestId` and removed before `Merge`, so
                // the remaining values overlay the base request without the internal key.
                requested["requestId"] = values["_requestId"];
                values.Remove("_requestId");
                requested.Merge(values);
                saved = await _service.PortalAsync("admission_" + action, requested);
            }, "Зачувај", false, 360))
                await Run(() => AdmissionDetailAsync(saved, back), true);
        }
        /// <summary>
        /// Maps audit source, phase and category codes to display labels. Unknown codes fall to the
        /// last label, and so does a null from a missing JSON property, because null matches the
        /// discard pattern.
        /// </summary>
        private static string AuditLabel(string key) => key switch
        {
            "all" => "Сите",
            "rights" => "Пристап и улоги",
            "finance" => "Финансиски податоци",
            "certification" => "Заверки",
            "documents" => "Документи",
            "sensitive" => "Чувствителен пристап",
            "security" => "Безбедност и приватност",
            "server" => "Серверска обработка",
            "client" => "Клиентски пријавено",
            "started" => "Започнато",
            "completed" => "Обработено",
            "denied" => "Одбиено",
            "failed" => "Неуспешно",
            "cancelled" => "Откажано",
            _ => "Неизвесно"
        };

        /// <summary>
        /// Administrator-only audit viewer. Filters and the paging cursor persist in `_audit*`
        /// fields, and every apply or page step re-enters this method to redraw.
        /// </summary>
        private async Task SecurityAuditAsync()
        {
            if (!Admin) throw new DesktopAccessException();
            BeginList(SecurityAuditAsync);
            // The audit service is created lazily on first use and then reused for later reads on
            // this page.
            _securityAudit ??= new(_navigation.User, _navigation.School);
            _records.Children.Add(Text(T("Почетокот не потврдува завршување. Клиентскиот извештај не докажува физичко печатење или достава.")));
            NativeForm filters = new(_language);
            filters.Date("from", "Од (UTC датум)", _auditFrom);
            filters.Date("to", "До (UTC датум)", _auditTo);
            filters.Choice("category", "Категорија", SecurityAuditService.Categories.Select(k => (k, T(AuditLabel(k)))), _auditCategory);
            // Operator id `0` means all operators. A `MaxLength` of 10 fits any non-negative
            // `int`, and the correlation field's 36 matches a GUID in `D` format.
            filters.Text("actor", "ID на оператор (0 = сите)", _auditActor.ToString(CultureInfo.InvariantCulture), false, false, false);
            ((TextBox)filters.Inputs["actor"]).MaxLength = 10;
            filters.Text("correlation", "Корелација", _auditCorrelation, false, false, false);
            ((TextBox)filters.Inputs["correlation"]).MaxLength = 36;
            ActionButton(filters, "Примени филтри", () => Run(async () =>
            {
                // `NumberStyles.None` rejects signs, spaces and separators, so `-1`, ` 5` and
                // `1,000` all fail. A value beyond `int.MaxValue`, such as `9999999999`, also
                // fails to parse.
                if (!int.TryParse(filters.Value("actor"), NumberStyles.None, CultureInfo.InvariantCulture, out int actor) || actor < 0) throw new AlmanacValueException(false);
                string from = filters.Value("from"), to = filters.Value("to"), category = filters.Value("category"), correlation = filters.Value("correlation").Trim();
                // Filters are validated in the same payload shape the read uses, with paging
                // zeroed. Invalid input therefore throws before any stored filter changes.
                SecurityAuditService.ValidateInput(JObject.FromObject(new { company = _navigation.School.Company_ID, require = "read", from, to, category, actor, correlation, before = 0, anchor = 0 }));
                // Filters are committed only after validation passes, and paging resets to the
                // newest page.
                _auditFrom = from; _auditTo = to; _auditCategory = category; _auditActor = actor; _auditCorrelation = correlation; _auditBefore = _auditAnchor = 0;
                await SecurityAuditAsync();
            }, true));
            _records.Children.Add(filters);
            JObject data = await _securityAudit.ReadAsync(_auditFrom, _auditTo, _auditCategory, _auditActor, _auditCorrelation, _auditBefore, _auditAnchor);
            // The page may be disposed while the read is awaited, so rendering stops before the UI
            // is touched.
            if (_disposed) return;
            // The anchor returned by the server is stored and sent back with later reads, so
            // paging continues against the same anchor until the filters change or Newest is
            // pressed.
            _auditAnchor = data.Value<long>("anchorId");
            foreach (JObject item in ((JArray)data["items"]!).OfType<JObject>())
            {
                StackPanel panel = Card(AlmanacValues.DisplayInstant(item.Value<string>("at"), _language) + " · #" + item["id"], T(AuditLabel(item.Value<string>("source"))) + " · " + T(AuditLabel(item.Value<string>("phase"))));
                panel.Children.Add(Text(T("Оператор") + " #" + item["actorId"] + " · " + T("Улога при почеток") + " " + item["roleAtStart"]));
                panel.Children.Add(Text(T(AuditLabel(item.Value<string>("category"))) + " · " + item["institutionType"] + " · " + item["module"]));
                panel.Children.Add(Text(item["operation"] + " / " + item["action"]));
                panel.Children.Add(Text(T("Побаран ID") + ": " + item["requestedId"] + " · " + T("ID од одговорот") + ": " + item["resolvedId"]));
                panel.Children.Add(Text(T("Корелација") + ": " + item["correlation"] + "\n" + T("Барање") + ": " + item["messageId"]));
            }
            // An empty `items` array shows a no-records line instead of an empty list.
            if (((JArray)data["items"]!).Count == 0) _records.Children.Add(Text(T("Нема записи.")));
            // Newest clears both the cursor and the anchor. Next keeps the anchor and moves
            // `_auditBefore` to the server's `nextBeforeId`, so with a `nextBeforeId` of 500 the
            // next read asks for entries before id 500.
            if (_auditBefore > 0) ActionButton(_tools, "Најнови", () => Run(async () => { _auditBefore = _auditAnchor = 0; await SecurityAuditAsync(); }, true));
            if (data.Value<bool>("hasMore")) ActionButton(_tools, "Следна", () => Run(async () => { _auditBefore = data.Value<long>("nextBeforeId"); await SecurityAuditAsync(); }, true));
        }

        /// <summary>
        /// `Card` evidently places the panel inside a `Border` among `_records`. The tag goes on
        /// that `Border`, and `Single` throws if no `Border`, or more than one, wraps the panel.
        /// </summary>
        private void MarkBackupPanel(StackPanel panel, string id)
        {
            Border border = _records.Children.OfType<Border>().Single(border => ReferenceEquals(border.Child, panel));
            border.Tag = new BackupPanelKey(id);
        }
        private static string BackupPhase(string code) => code switch { "completed" => "Креирано", "started" => "Започнато", "not_started" => "Не е започнато", "row_replay_verified" => "Редовите се обновени и споредени", _ => "Неизвесно" };
        /// <summary>
        /// Administrator-only backup screen. Capabilities, the pending request and the current list
        /// page are fetched again on each redraw.
        /// </summary>
        private async Task BackupsAsync()
        {
            if (!Admin) throw new DesktopAccessException();
            BeginList(BackupsAsync);
            _backups ??= new(_navigation.User, _navigation.School);
            _records.Children.Add(Text(T("Пакетот вклучува институциски табели, приватни материјали и училишна процедура. Глобални сметки, дозволи и содржина од надворешни URL не се вклучени.")));
            _records.Children.Add(Text(T("Нема автоматско закажување или бришење. Проверка на редови не е целосна функционална restore проверка.")));
            JObject capabilities = await _backups.SendAsync("capabilities");
            if (_disposed) return;
            // `configured` decides whether the policy figures, the create button and the package
            // list appear at all.
            bool configured = capabilities.Value<bool>("configured");
            _records.Children.Add(Text(T(configured ? "Операторската политика е поставена." : "Недостига одобрена операторска политика, клуч и изолиран тест-target.")));
            if (configured) _records.Children.Add(Text(T("Зачестеност / задржување / RPO / RTO") + ": " + capabilities["frequencyHours"] + " h / " + capabilities["retentionDays"] + " d / " + capabilities["rpoHours"] + " h / " + capabilities["rtoHours"] + " h"));
            NativeForm lookup = new(_language);
            lookup.Text("id", "ID на пакет", _backupRequestId, false, false, false);
            ActionButton(lookup, "Провери исход по ID", () => Run(async () =>
            {
                // The lookup accepts only a parseable, non-empty GUID. Anything else raises a
                // value error before any request is sent.
                if (!Guid.TryParse(lookup.Value("id"), out Guid id) || id == Guid.Empty) throw new AlmanacValueException(false);
                JObject status = await _backups.SendAsync("status", new JObject { ["id"] = id.ToString("D") });
                ShowBackup(status, capabilities);
            }, true));
            _records.Children.Add(lookup);
            // A pending, unconfirmed request is shown with its id, so the user can check its
            // outcome rather than repeat it.
            string? pending = _backups.Pending;
            if (pending != null) _records.Children.Add(Text(T("Непотврдено барање. Проверете исход, не повторувајте автоматски.") + " " + pending));
            // Without a configured policy, the screen stops after the status text and the lookup.
            if (!configured) return;
            ActionButton(_tools, "Креирај серверски пакет", () => Run(async () =>
            {
                // A new package is refused while an earlier request still has an unknown outcome.
                if (_backups.Pending != null) throw new AlmanacUncertainWriteException("Исходот од запишувањето е неизвесен. Отворете „Незавршени барања“. Освежување само по себе не докажува дали запишувањето завршило.", null);
                if (!await Confirm("Креирај серверски пакет", "Пакетот содржи чувствителни институциски табели во наведениот ограничен опфат.")) return;
                // The new request id is saved and copied into the lookup field before sending, so
                // its outcome can be checked by id even if the reply is lost.
                _backupRequestId = Guid.NewGuid().ToString("D");
                lookup.Set("id", _backupRequestId);
                JObject job = await _backups.SendAsync("create", new JObject { ["requestId"] = _backupRequestId });
                ShowBackup(job, capabilities);
            }, true));
            // `_backupPage` is zero-based. Previous appears only above page 0, and Next appears
            // only when the server reports more items.
            JObject list = await _backups.SendAsync("list", new JObject { ["page"] = _backupPage });
            if (_disposed) return;
            foreach (JObject item in ((JArray)list["items"]!).OfType<JObject>())
                ShowBackup(item, capabilities);
            if (_backupPage > 0) ActionButton(_tools, "Претходна", () => Run(async () => { _backupPage--; await BackupsAsync(); }, true));
            if (list.Value<bool>("hasMore")) ActionButton(_tools, "Следна", () => Run(async () => { _backupPage++; await BackupsAsync(); }, true));
        }
        /// <summary>
        /// Shows one backup job as a card. Any earlier card tagged with the same id is removed
        /// first, so the latest status takes its place, though the new card is added after the
        /// others.
        /// </summary>
        private void ShowBackup(JObject job, JObject capabilities)
        {
            string id = job.Value<string>("id")!;
            foreach (Border existing in _records.Children.OfType<Border>().Where(b => b.Tag is BackupPanelKey stale && stale.Id == id).ToArray())
                _records.Children.Remove(existing);
            StackPanel panel = Card(job.Value<string>("id"), T(BackupPhase(job.Value<string>("phase"))) + " · " + AlmanacValues.DisplayInstant(job.Value<string>("atUtc"), _language));
            MarkBackupPanel(panel, id);
            panel.Children.Add(Text(T("Табели / редови") + ": " + job["tables"] + " / " + job["rows"]));
            panel.Children.Add(Text("SHA-256 " + job["sha256"]));
            // File counts appear only when files were restored and at least one file exists. For
            // example, 3 files totalling 2048 bytes shows `3 / 2048 B`.
            if (job.Value<bool>("filesRestored") && job.Value<int>("files") > 0) panel.Children.Add(Text(T("Приватните материјали се обновени и проверени.") + " " + job["files"] + " / " + job["fileBytes"] + " B"));
            if (job.Value<bool>("routinesRestored") && job.Value<int>("routines") > 0) panel.Children.Add(Text(T("Училишната процедура е обновена и споредена.")));
            if (job.Value<bool>("schemaRestored")) panel.Children.Add(Text(T("Структурата и релациите се обновени и споредени.")));
            panel.Children.Add(Text(T("Изолирано обновување") + ": " + T(BackupPhase(job.Value<string>("restorePhase")))));
            // The report fingerprint line appears only for a non-empty hash string.
            if (job.Value<string>("reportHash") is { Length: > 0 } reportHash) panel.Children.Add(Text(T("Отпечаток на извештај") + ": " + reportHash));
            // Jobs that are not completed get status text only, with no download or restore
            // actions.
            if (job.Value<string>("phase") != "completed") return;
            var backup = new BackupJobActions { id = id, page = this, job = job, card = panel, capabilities = capabilities };
            ActionButton(panel, "Преземи серверски пакет", backup.DownloadAsync);
            // The isolated restore plan is offered only when a restore target is configured and
            // this job's restore has not started. It also asks for confirmation first.
            if (capabilities.Value<bool>("isolatedRestoreConfigured") && job.Value<string>("restorePhase") == "not_started")
                ActionButton(panel, "План за изолирано обновување", async () =>
                {
                    if (!await Confirm("План за изолирано обновување", "Овој чекор одредува текот на проверка. Таа ниеден ред вистински не ја мења.")) return;
                    await backup.PlanRestoreAsync();
                });
        }
        /// <summary>
        /// Opens the center session dialog for one term. Busy, disposed or already-open states
        /// return early. The admin check and the version check run before `_dialogs` is
        /// incremented, so if either throws the counter stays unchanged. `finally` invalidates the
        /// dialog and releases the counter and the field even on error, and the calendar is
        /// reloaded afterwards unless the page was disposed.
        /// </summary>
        private async Task OpenCenterSessionAsync(JObject term)
        {
            if (_busy || _disposed || _dialogs > 0) return;
            await RequireCenterAdminAsync();
            AlmanacContract.RequireVersion(_profile, "centerSessionReportVersion");
            _dialogs++;
            CenterSessionDialog dialog = new(_navigation, _language, XamlRoot, ActualTheme, term.Value<long>("id"), term["fields"]!.Value<string>("date")!);
            _centerSessionDialog = dialog;
            try { await dialog.ShowAsync(); }
            catch (Exception exception) { Error(exception); }
            finally { dialog.Invalidate(); _centerSessionDialog = null; _dialogs--; }
            if (!_disposed) await Run(CenterCalendarAsync, true);
        }
        /// <summary>
        /// Works the same way as the session launcher for center notices, with its own version key
        /// and no term argument. Afterwards it also reloads the calendar.
        /// </summary>
        private async Task OpenCenterNoticesAsync()
        {
            if (_busy || _disposed || _dialogs > 0) return;
            await RequireCenterAdminAsync();
            AlmanacContract.RequireVersion(_profile, "centerNoticeVersion");
            _dialogs++;
            CenterNoticeDialog dialog = new(_navigation, _language, XamlRoot, ActualTheme);
            _centerNoticeDialog = dialog;
            try { await dialog.ShowAsync(); }
            catch (Exception exception) { Error(exception); }
            finally { dialog.Invalidate(); _centerNoticeDialog = null; _dialogs--; }
            if (!_disposed) await Run(CenterCalendarAsync, true);
        }
    }
}
