/*
 * Tracks unsaved edits in the finance dialog and asks before discarding them, renders and reads
 * the package-closure, refund-recovery and refund-correction forms, formats record value and
 * balance labels, and wires the management report buttons. FormFingerprint turns the current form
 * into a compact JSON string, and HasUnsaved compares it with _uiBaseline. Navigate and Closing
 * both park the action they would take in _pendingNavigation and show the _discard panel, whose
 * buttons either drop the action or run it. The closure and correction forms pre-seed their combo
 * box with the saved id, load pages of candidates from _service into it, and read the revision
 * from the selected item's DataContext, falling back to the revision kept from the input.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Globalization;

namespace Almanac
{
    internal sealed partial class CenterFinanceDialog
    {
        /// <summary>
        /// Builds a canonical string of everything the user can edit, so two calls on an unchanged
        /// form return equal strings; includeReason false blanks the reason text so the reason
        /// alone does not change the result.
        /// </summary>
        private string FormFingerprint(bool includeReason = true)
        {
            var fields = new JObject();
            // Sorting keys ordinally makes the string independent of the dictionary's enumeration
            // order.
            foreach (var pair in _fields.OrderBy(p => p.Key, StringComparer.Ordinal))
                fields[pair.Key] = pair.Value switch
                {
                    TextBox text => text.Text,
                    ComboBox combo => Tag(combo),
                    CalendarDatePicker date => date.Date?.ToString("O") ?? "",
                    CheckBox check => check.IsChecked == true ? "1" : "0",
                    _ => ""
                };
            // Each revision counts only for its own entity and is 0 otherwise, so a stale revision
            // from another form type never registers as a change.
            return new JObject
            {
                ["fields"] = fields,
                ["refundCorrectionRevision"] = _entity == "refund_correction" ? _refundCorrectionRevision : 0,
                ["creditInvoiceRevision"] = _entity == "credit_note" ? _creditInvoiceRevision : 0,
                ["parts"] = new JArray(_parts.Select(p => new JObject
                {
                    ["date"] = p.Date.Date?.ToString("O"), ["amount"] = p.Amount.Text
                })),
                ["staffAccrualIds"] = new JArray(_staffAccrualIds),
                ["charges"] = new JArray(_invoiceCharges), ["usages"] = new JArray(_usageIds),
                ["rows"] = _entity == "bank_statement" ? _bankRows!.DeepClone() : new JArray(),
                ["hash"] = _entity == "bank_statement" ? _bankHash : "",
                ["reason"] = includeReason ? _reason.Text : ""
            }.ToString(Formatting.None);
        }

        /// <summary>
        /// True only in "form" mode after a baseline has been captured; while _uiBaseline is null
        /// nothing is treated as unsaved.
        /// </summary>
        private bool HasUnsaved => _mode == "form" && _uiBaseline is not null
            && FormFingerprint() != _uiBaseline;

        /// <summary>
        /// The "stay" button drops the parked action and hides the panel. The "discard" button
        /// clears the field before awaiting the action, so the field no longer holds it while it
        /// runs.
        /// </summary>
        private void AddDiscardControls()
        {
            Text(_discard, T("Има незачуван внес. Изберете дали да останете или да го отфрлите внесот."));
            var stay = new Button();
            Wire(stay, "Остани во внесот", "FinanceDiscardStay", () =>
            { _pendingNavigation = null; _discard.Visibility = Visibility.Collapsed; return Task.CompletedTask; });
            _discard.Children.Add(stay);
            var discard = new Button();
            Wire(discard, "Отфрли внес и продолжи", "FinanceDiscardContinue", async () =>
            {
                var next = _pendingNavigation; _pendingNavigation = null;
                _discard.Visibility = Visibility.Collapsed;
                if (next is not null) await next();
            });
            _discard.Children.Add(discard);
            _body.Children.Add(_discard);
        }

        /// <summary>
        /// With nothing unsaved the action runs at once and its task is returned; otherwise the
        /// caller gets an already completed task and the action waits for the discard button.
        /// </summary>
        private Task Navigate(Func<Task> next)
        {
            if (!HasUnsaved) return next();
            _pendingNavigation = next;
            _discard.Visibility = Visibility.Visible;
            return Task.CompletedTask;
        }

        /// <summary>
        /// Order matters: _allowClose is checked first so the Hide issued by the parked action
        /// below is let through; a busy dialog always refuses to close; unsaved edits cancel the
        /// close and park an action that sets _allowClose and hides the dialog.
        /// </summary>
        private void Closing(ContentDialogClosingEventArgs args)
        {
            if (_allowClose) return;
            if (_busy) { args.Cancel = true; return; }
            if (!HasUnsaved) return;
            args.Cancel = true;
            _pendingNavigation = () => { _allowClose = true; _dialog.Hide(); return Task.CompletedTask; };
            _discard.Visibility = Visibility.Visible;
        }

        private void RenderPackageClosure(JObject? input)
        {
            // This revision is the fallback used by ReadPackageClosure when the selected combo
            // item carries no loaded package.
            _closurePackageRevision = input?.Value<int>("expectedPackageRevision") ?? 0;
            var selected = input?.Value<long>("packageId").ToString(CultureInfo.InvariantCulture) ?? "";
            // An existing input shows its package as a single "#id" entry until the list is
            // loaded; with no input the list starts empty and selected is "".
            Choice("packageId", "Пакет за затворање", selected.Length == 0 ? [] :
                [(selected, "#" + selected)], selected);
            var load = new Button();
            Wire(load, "Вчитај одобрени пакети", "FinanceLoadClosurePackages",
                () => LoadClosurePackages());
            _fieldsHost.Children.Add(load);
            DateField("date", "Датум на затворање", input?.Value<string>("date") ?? "");
            Field("basisReference", "Основа за затворање на пакет", 250,
                input?.Value<string>("basisReference") ?? "");
            // The 64-character limit matches the length of a SHA-256 digest written as
            // hexadecimal.
            Field("basisSha256", "SHA-256 на евидентираната основа", 64,
                input?.Value<string>("basisSha256") ?? "");
            var forfeit = new CheckBox
            {
                Content = T("Потврдувам затворање на неискористениот остаток според наведената основа."),
                IsChecked = input?.Value<bool>("forfeitRemaining") == true
            };
            Id(forfeit, "FinanceForfeitRemaining");
            // Both events call Changed so toggling in either direction is picked up like any other
            // edit.
            forfeit.Checked += (_, _) => Changed();
            forfeit.Unchecked += (_, _) => Changed();
            // Registering the box in _fields lets FormFingerprint and ReadPackageClosure see it.
            _fields["forfeitRemaining"] = forfeit;
            _fieldsHost.Children.Add(forfeit);
            Text(_fieldsHost, T("Затворањето ја зачувува потрошувачката и го запира понатамошното користење на пакетот. Поврат на пари се евидентира одделно. Поништувањето го отвора истиот пакет со зачувана историја."));
        }
        private JObject ReadPackageClosure()
        {
            // DataContext is only set by LoadClosurePackages, so a placeholder entry yields null
            // here.
            var packageSelection = (((ComboBox)_fields["packageId"]).SelectedItem as ComboBoxItem)
                ?.DataContext as JObject;
            var packageRevision = packageSelection?.Value<int>("revision")
                ?? _closurePackageRevision;
            return CenterFinanceContract.InputFields("package_closure", new JObject
            {
                ["packageId"] = Number("packageId"),
                ["expectedPackageRevision"] = packageRevision,
                ["date"] = Value("date"),
                ["forfeitRemaining"] = ((CheckBox)_fields["forfeitRemaining"]).IsChecked == true,
                ["basisReference"] = Value("basisReference"),
                ["basisSha256"] = Value("basisSha256").ToUpperInvariant()
            });
        }
        /// <summary>
        /// Requests a page of approved packages before the given id, with 0 for the first page.
        /// Each item either updates the combo entry with the same Tag, including the "#id"
        /// placeholder, or is appended as a new entry with the package as its DataContext.
        /// </summary>
        private async Task LoadClosurePackages(long before = 0)
        {
            var combo = (ComboBox)_fields["packageId"];
            // The selection is captured before the await so the revision refresh below compares
            // against what was selected when loading began.
            var selected = Tag(combo);
            var result = await _service.PageAsync("package", "approved", before);
            // The dialog may have closed during the request, and then its controls are not
            // touched.
            if (_closed) return;
            foreach (var item in ((JArray)result["items"]!).OfType<JObject>())
            {
                var key = item.Value<long>("id").ToString(CultureInfo.InvariantCulture);
                // For usedUnits 3 and remainingUnits 5 the label reads "number · Искористени
                // единици: 3 · Преостанати единици: 5".
                var label = item.Value<string>("number") + " · " + T("Искористени единици") + ": "
                    + item["balance"]!.Value<long>("usedUnits") + " · " + T("Преостанати единици")
                    + ": " + item["balance"]!.Value<long>("remainingUnits");
                var existing = combo.Items.OfType<ComboBoxItem>()
                    .FirstOrDefault(item => item.Tag?.ToString() == key);
                if (existing is not null)
                {
                    existing.Content = label;
                    existing.DataContext = item;
                    // Keeps the fallback revision current for the selected package, so it matches
                    // even if the entry's DataContext is later ignored.
                    if (selected == key) _closurePackageRevision = item.Value<int>("revision");
                }
                else combo.Items.Add(new ComboBoxItem { Tag = key, Content = label, DataContext = item });
            }
            // Each page that reports more results appends another "Следна" button that continues
            // from nextBeforeId.
            if (result.Value<bool>("hasMore"))
            {
                var more = new Button();
                Wire(more, "Следна", "FinanceNextClosurePackages",
                    () => LoadClosurePackages(result.Value<long>("nextBeforeId")));
                _fieldsHost.Children.Add(more);
            }
            // Changed runs after the combo contents are replaced, so the form state is
            // re-evaluated.
            Changed();
        }
        /// <summary>
        /// Adds the closed package's number, its used and closed-out units, and the recorded basis
        /// to the summary, only for package_closure records.
        /// </summary>
        private void PackageClosureSummary(JObject payload)
        {
            if (_entity != "package_closure") return;
            var source = payload["source"]!;
            Text(_summary, T("Пакет за затворање") + ": "
                + source["package"]!.Value<string>("number"));
            Text(_summary, T("Искористени единици") + ": " + source.Value<long>("usedUnits")
                + " · " + T("Затворени неискористени единици") + ": "
                + source.Value<long>("remainingUnits"));
            Text(_summary, T("Основа за затворање на пакет") + ": "
                + payload["input"]!.Value<string>("basisReference"));
        }

        /// <summary>
        /// The eight entity kinds whose payload carries a top-level money amount.
        /// </summary>
        private static bool HasMoneyTotal(string entity) => entity is
            "charge" or "refund" or "payment" or "invoice" or "credit_note" or "refund_correction"
            or "staff_accrual" or "staff_payout";

        /// <summary>
        /// Chooses the value column per entity: rates show the agreed amount, closures show unit or
        /// item counts, concessions and policies show their code, packages show remaining units,
        /// money entities show the payload amount, and all others an empty string.
        /// </summary>
        private string RecordValue(JObject item)
        {
            var entity = item.Value<string>("entity")!;
            var payload = item["payload"]!;
            if (entity == "staff_rate")
                return T("Договорен износ (ден.)") + ": "
                    + Display(payload["input"]!.Value<string>("amount"));
            if (entity == "package_closure")
                return T("Затворени неискористени единици") + ": "
                    + payload["source"]!.Value<long>("remainingUnits");
            if (entity == "contract_closure")
                return T("Подмирени задолжувања") + ": "
                    + ((JArray)payload["source"]!["charges"]!).Count + " · "
                    + T("Затворени пакети") + ": "
                    + ((JArray)payload["source"]!["packageClosures"]!).Count;
            if (entity == "concession")
                return T("Код на поволност") + ": " + payload["input"]!.Value<string>("code");
            if (entity == "billing_policy")
                return T("Код на правило") + ": " + payload["input"]!.Value<string>("code");
            if (entity == "package")
                return T("Преостанати единици") + ": " + item["balance"]!.Value<long>("remainingUnits");
            if (!HasMoneyTotal(entity)) return "";
            return Display(payload.Value<string>("amount"));
        }

        /// <summary>
        /// Returns null for entities without a displayed balance; missing payable or recoverable
        /// amounts show as "0.00", and payments show "available" while charges and invoices show
        /// "outstanding".
        /// </summary>
        private string? RecordBalance(JObject item)
        {
            var entity = item.Value<string>("entity")!;
            var balance = item["balance"]!;
            if (entity == "staff_accrual")
                return T("Неисплатен договорен износ") + ": "
                    + Display(balance.Value<string>("payable") ?? "0.00");
            if (entity == "refund")
                return T("Преостанат износ за враќање") + ": "
                    + Display(balance.Value<string>("recoverable") ?? "0.00");
            if (entity != "charge" && entity != "invoice" && entity != "payment") return null;
            return T("Салдо") + ": " + Display(balance.Value<string>(entity == "payment"
                ? "available" : "outstanding"));
        }

        private void RecoveryFields()
        {
            // Reuses the payment form fields, which ReadRecoveryFields reads back as date, amount,
            // method, bank account and reference.
            PaymentFields(null);
            Field("basisReference", "Основа за реално вратени средства", 250);
            Field("basisSha256", "SHA-256 на евидентираната основа", 64);
            // The funds-received confirmation starts unchecked on every render.
            BillingCheck("fundsReceived", "Потврдувам дека средствата се реално примени.", false);
            Text(_fieldsHost, T("Приемот создава нова уплата и ја задржува првичната исплата. Не врши банкарски трансфер."));
        }
        /// <summary>
        /// Packs the recovery form as a "recover_refund" input, passing the amount through
        /// CenterFinanceContract.Amount and upper-casing the hash.
        /// </summary>
        private JObject ReadRecoveryFields() => CenterFinanceContract.InputFields("recover_refund", new JObject
        {
            ["date"] = Value("date"), ["amount"] = CenterFinanceContract.Amount(Value("amount")),
            ["method"] = Value("method"), ["bankAccount"] = Value("bankAccount"),
            ["reference"] = Value("reference"), ["basisReference"] = Value("basisReference"),
            ["basisSha256"] = Value("basisSha256").ToUpperInvariant(),
            ["fundsReceived"] = ((CheckBox)_fields["fundsReceived"]).IsChecked == true
        });
        /// <summary>
        /// The recovered and recoverable totals are shown only for refunds with a balance; the
        /// returned-refund line appears for any record whose source names one.
        /// </summary>
        private void RecoverySummary(JObject item, JObject? balance)
        {
            if (item.Value<string>("entity") == "refund" && balance is not null)
                Text(_summary, T("Реално вратени средства") + ": "
                    + Display(balance.Value<string>("recovered") ?? "0.00")
                    + " · " + T("Преостанат износ за враќање") + ": "
                    + Display(balance.Value<string>("recoverable") ?? "0.00"));
            if (item["payload"]?["source"]?["returnedRefund"] is JObject returned)
                Text(_summary, T("Враќање од поврат") + ": " + returned.Value<string>("number"));
        }

        /// <summary>
        /// Mirrors RenderPackageClosure for choosing the refund to correct, keeping the input's
        /// expected revision as the fallback.
        /// </summary>
        private void RenderRefundCorrection(JObject? input)
        {
            _refundCorrectionRevision = input?.Value<int>("expectedRefundRevision") ?? 0;
            var selected = input?.Value<long>("refundId").ToString(CultureInfo.InvariantCulture) ?? "";
            Choice("refundId", "Погрешно евидентиран поврат", selected.Length == 0 ? [] :
                [(selected, "#" + selected)], selected);
            var load = new Button();
            Wire(load, "Вчитај евидентирани поврати", "FinanceLoadRefundCorrections",
                () => LoadRefundCorrections());
            _fieldsHost.Children.Add(load);
            Field("basisReference", "Основа за исправка на поврат", 250,
                input?.Value<string>("basisReference") ?? "");
            Field("basisSha256", "SHA-256 на евидентираната основа", 64,
                input?.Value<string>("basisSha256") ?? "");
            BillingCheck("noFundsMoved",
                "Потврдувам дека записот е грешка во евиденцијата и немало реално предавање пари.",
                input?.Value<bool>("noFundsMoved") == true);
            Text(_fieldsHost, T("Оваа постапка исправува погрешен запис. Не ја враќа веќе извршената банкарска или готовинска исплата. Банкарски поврзан поврат прво мора изречно да се усогласи."));
        }
        /// <summary>
        /// The revision comes from the loaded refund when one is selected, otherwise from the value
        /// kept at render or load time.
        /// </summary>
        private JObject ReadRefundCorrection()
        {
            var refundSelection = (((ComboBox)_fields["refundId"]).SelectedItem as ComboBoxItem)
                ?.DataContext as JObject;
            var refundRevision = refundSelection?.Value<int>("revision") ?? _refundCorrectionRevision;
            return CenterFinanceContract.InputFields("refund_correction", new JObject
            {
                ["refundId"] = Number("refundId"),
                ["expectedRefundRevision"] = refundRevision,
                ["basisReference"] = Value("basisReference"),
                ["basisSha256"] = Value("basisSha256").ToUpperInvariant(),
                ["noFundsMoved"] = ((CheckBox)_fields["noFundsMoved"]).IsChecked == true
            });
        }
        /// <summary>
        /// Same paging and merge rules as LoadClosurePackages, over posted refunds, labelling each
        /// entry with its number, amount and input reference.
        /// </summary>
        private async Task LoadRefundCorrections(long before = 0)
        {
            var combo = (ComboBox)_fields["refundId"];
            var selected = Tag(combo);
            var result = await _service.PageAsync("refund", "posted", before);
            if (_closed) return;
            foreach (var item in ((JArray)result["items"]!).OfType<JObject>())
            {
                var key = item.Value<long>("id").ToString(CultureInfo.InvariantCulture);
                var label = item.Value<string>("number") + " · "
                    + Display(item["payload"]!.Value<string>("amount")) + " · "
                    + item["payload"]!["input"]!.Value<string>("reference");
                var existing = combo.Items.OfType<ComboBoxItem>()
                    .FirstOrDefault(x => x.Tag?.ToString() == key);
                if (existing is not null)
                {
                    existing.Content = label;
                    existing.DataContext = item;
                    if (selected == key) _refundCorrectionRevision = item.Value<int>("revision");
                }
                else combo.Items.Add(new ComboBoxItem { Tag = key, Content = label, DataContext = item });
            }
            if (result.Value<bool>("hasMore"))
            {
                var more = new Button();
                Wire(more, "Следна", "FinanceNextRefundCorrections",
                    () => LoadRefundCorrections(result.Value<long>("nextBeforeId")));
                _fieldsHost.Children.Add(more);
            }
            Changed();
        }
        /// <summary>
        /// Shows a saved correction read-only: the refund and original payment numbers, the basis,
        /// and a note that the no-funds-moved confirmation was kept.
        /// </summary>
        private void RefundCorrectionReadOnly(JObject payload, JObject input)
        {
            if (_entity != "refund_correction") return;
            Text(_fieldsHost, T("Погрешно евидентиран поврат") + ": "
                + payload["source"]!["refund"]!.Value<string>("number"));
            Text(_fieldsHost, T("Првична уплата") + ": "
                + payload["source"]!["payment"]!.Value<string>("number"));
            Text(_fieldsHost, T("Основа за исправка на поврат") + ": "
                + input.Value<string>("basisReference"));
            Text(_fieldsHost, T("Зачувана е изречната потврда дека немало реално предавање пари."));
        }

        /// <summary>
        /// All three must hold: reports are available, the role is Owner or Direktor, and
        /// sensitive financial reads are allowed for that role.
        /// </summary>
        private bool ReportAllowed =>
            _reportsAvailable
            && _navigation.School.Role is global::root.User_Role.Owner or global::root.User_Role.Direktor
            && SensitiveDataAccess.Allows(_navigation.School.Role, "financial",
                SensitiveDataAccess.Operation.Read);

        /// <summary>
        /// Opening the report goes through Navigate so unsaved form edits prompt first; export and
        /// print run their handlers directly.
        /// </summary>
        private void AddManagementReportControls()
        {
            Button(_managementReport, "Управен финансиски извештај", "FinanceManagementReport",
                () => Navigate(ManagementReport));
            Button(_managementExport, "Извези управен извештај", "FinanceManagementExport",
                ExportManagement);
            Button(_managementPrint, "Печати управен извештај", "FinanceManagementPrint",
                ManagementPrint);
        }

        private void ManagementChanged()
        {
            // Outside report mode, or while a load is populating the controls, changes do not
            // discard the current result.
            if (_mode != "management_report" || _loading) return;
            // Clearing the result and its rows stops a report built for the old parameters from
            // staying on screen.
            _managementResult = null;
            _managementRows.Children.Clear();
        }
    }
}
