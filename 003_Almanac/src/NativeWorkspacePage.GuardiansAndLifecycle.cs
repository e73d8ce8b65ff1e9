/*
 * Builds the admin sections of the workspace page for center finance, guardian rights, enrollment
 * and staff lifecycle, and school years. The finance card opens modal dialogs, and a shared
 * `_dialogs` counter lets only one be open at a time. The guardian and lifecycle lists read one
 * page at a time through lazily created services and re-run their own loader to page or refresh.
 * Edits go through `NativeForm` and `EditAsync` and reload the list when the change succeeds.
 * History dialogs load their first page before opening and page forward with a "next" button.
 */
using Windows.Storage;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System.Runtime.InteropServices;

using TranslateX;
using root;
namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Runs every access check before building the card, so a role or profile that fails any of
    /// them throws and no finance UI appears.
    /// </summary>
    private async Task CenterFinanceAsync()
    {
        await RequireCenterAdminAsync();
        // The role must pass the desktop policy for "finance" and also the read rule for financial
        // sensitive data; passing one of them is not enough.
        DesktopAccessPolicy.Require(_navigation.School.Role, "finance");
        SensitiveDataAccess.Require(_navigation.School.Role, "financial", SensitiveDataAccess.Operation.Read);
        AlmanacContract.RequireVersion(_profile, "centerFinanceVersion");
        var card = Card(T("Задолжувања, фактури и уплати"), T("Преглед на пресметка, издавање, распределба, салдо и исправки со историја."));
        var open = ActionButton(card, "Отвори финансиски регистар", async () =>
        {
            // Does nothing after disposal or while any dialog counted in `_dialogs` is open, which
            // blocks stacked dialogs from double clicks.
            if (_disposed || _dialogs > 0) return;
            _dialogs++;
            // Each optional capability is passed as a `Supports` result, so the dialog sees
            // `false` for any version the profile lacks rather than failing.
            var dialog = new CenterFinanceDialog(_navigation, _language, XamlRoot!, ActualTheme,
                AlmanacContract.Supports(_profile, "centerBankVersion"),
                AlmanacContract.Supports(_profile, "centerFinanceExportVersion"),
                AlmanacContract.Supports(_profile, "centerCreditVersion"),
                AlmanacContract.Supports(_profile, "centerRefundCorrectionVersion"),
                AlmanacContract.Supports(_profile, "centerPackageClosureVersion"),
                AlmanacContract.Supports(_profile, "centerContractClosureVersion"),
                AlmanacContract.Supports(_profile, "centerStaffFinanceVersion"),
                AlmanacContract.Supports(_profile, "centerFinanceReportsVersion"),
                AlmanacContract.Supports(_profile, "centerFinanceLocationVersion"));
            // The field holds the open dialog so other page code can reach it while it is shown.
            _centerFinanceDialog = dialog;
            // `Error` shows a failed dialog, and the `finally` block always invalidates the
            // dialog, clears the field and releases the counter, so a throw cannot leave the page
            // locked against new dialogs.
            try { await dialog.ShowAsync(); }
            catch (Exception ex) { Error(ex); }
            finally { dialog.Invalidate(); _centerFinanceDialog = null; _dialogs--; }
        });
        AutomationProperties.SetAutomationId(open, "CenterFinanceOpen");
        // The locations register is offered only to Direktor and Owner, and only
        // when the profile supports the location capability.
        if ((_navigation.School.Role == User_Role.Direktor
             || _navigation.School.Role == User_Role.Owner)
            && AlmanacContract.Supports(_profile, "centerFinanceLocationVersion"))
        {
            var locations = ActionButton(card, "Финансиски локации", async () =>
            {
                // Uses the same single-dialog guard as the register button above.
                if (_disposed || _dialogs > 0) return;
                _dialogs++;
                var centerFinanceLocationsDialog = new CenterFinanceLocationsDialog(
                    _navigation, _language, XamlRoot!, ActualTheme);
                _centerFinanceLocationsDialog = centerFinanceLocationsDialog;
                try { await centerFinanceLocationsDialog.ShowAsync(); }
                catch (Exception ex) { Error(ex); }
                finally
                {
                    centerFinanceLocationsDialog.Invalidate();
                    _centerFinanceLocationsDialog = null;
                    _dialogs--;
                }
            });
            AutomationProperties.SetAutomationId(locations, "CenterFinanceLocationsOpen");
        }
    }

    /// <summary>
    /// Any key other than the three named ones falls to the default arm, so it gets the last label.
    /// </summary>
    private static string GuardianLabel(string key) => key switch { "legalCustody" => "Старателство според документ", "canView" => "Право на гледање", "canCommunicate" => "Право на комуникација", _ => "Право на преземање" };
    /// <summary>
    /// Builds one "label: yes/no" part per flag in `GuardianFlags` order, joined with " · ". A flag
    /// missing from the row reads as `false`.
    /// </summary>
    private string RightsSummary(JObject row) => string.Join(" · ", GuardianFlags.Select(k => T(GuardianLabel(k)) + ": " + T(row.Value<bool>(k) ? "Да" : "Не")));

    private async Task GuardianRightsAsync()
    {
        // Non-admins get `DesktopAccessException` before `BeginList`, so the list is not reset for
        // them.
        if (!Admin) throw new DesktopAccessException();
        // Registers this loader as the current list, which paging and refresh depend on when they
        // call it again.
        BeginList(GuardianRightsAsync);
        _guardianRights ??= new GuardianRightsService(_navigation.User, _navigation.School);
        // Reads only the page in `_guardianPage`, which the paging buttons below change before
        // calling this method again.
        var data = await _guardianRights.ReadAsync(_guardianPage);
        // If the page was disposed during the read, the service is invalidated and nothing is
        // added to the disposed UI.
        if (_disposed) { _guardianRights.Invalidate(); return; }
        _records.Children.Add(Text(T("Старателството не доделува автоматски право на гледање, комуникација или преземање."), 15));
        var rows = ((JArray)data["items"]!).OfType<JObject>().ToArray();
        if (rows.Length == 0) _records.Children.Add(Text(T("Нема записи."), 15));
        foreach (var row in rows)
        {
            var panel = Card($"{row["guardianName"]} (#{row["guardianId"]}) → {row["childName"]} (#{row["childId"]})", RightsSummary(row));
            // A revision of 0 means no authorization has been set. Otherwise `effective` picks the
            // valid or not-valid-today text. The valid-from and valid-to values follow either way,
            // even when they are empty.
            panel.Children.Add(Text(T(row.Value<int>("revision") == 0 ? "Нема поставено овластување." : row.Value<bool>("effective") ? "Важечко овластување" : "Овластувањето не важи за денес.") + " · " + row["validFrom"] + " — " + row["validTo"], 15));
            // Showing an edit action needs both the server's `canWrite` for this page and a local
            // role rule allowing guardianship writes.
            if (data.Value<bool>("canWrite") && SensitiveDataAccess.Allows(_navigation.School.Role, "guardianship", SensitiveDataAccess.Operation.Write)) ActionButton(panel, "Постави права", () => Run(() => GuardianEditAsync("set", row, data)));
            // Revoke also needs a saved revision and an active authorization, so a row never set,
            // or already revoked, shows no revoke button.
            if (data.Value<bool>("canWrite") && SensitiveDataAccess.Allows(_navigation.School.Role, "guardianship", SensitiveDataAccess.Operation.Write) && row.Value<int>("revision") > 0 && row.Value<bool>("active")) ActionButton(panel, "Повлечи овластување", () => Run(() => GuardianEditAsync("revoke", row, data)));
            ActionButton(panel, "Историја", () => Run(() => GuardianHistoryAsync(row)));
            // The pickup check uses only the child id, not the guardian in this row.
            ActionButton(panel, "Проверка при преземање", () => Run(() => GuardianPickupDialog.ShowAsync(XamlRoot!, _navigation.User, _navigation.School, _language, row.Value<long>("childId"))));
        }
        // "Previous" appears only past page 0, and "next" only when the server reports `hasMore`.
        // Each one changes the page and reloads the whole list.
        if (_guardianPage > 0) ActionButton(_tools, "Претходна", () => Run(async () => { _guardianPage--; await GuardianRightsAsync(); }));
        if (data.Value<bool>("hasMore")) ActionButton(_tools, "Следна", () => Run(async () => { _guardianPage++; await GuardianRightsAsync(); }));
    }

    /// <summary>
    /// `action` is "set" or "revoke". `scope` is the list response, used here for its default date.
    /// </summary>
    private async Task GuardianEditAsync(string action, JObject row, JObject scope)
    {
        var form = new NativeForm(_language);
        form.Children.Add(Text($"{row["guardianName"]} (#{row["guardianId"]}) → {row["childName"]} (#{row["childId"]})", 15));
        form.Children.Add(Text(T("Старателството не доделува автоматски право на гледање, комуникација или преземање."), 15));
        if (action == "set")
        {
            foreach (var k in GuardianFlags) form.Check(k, GuardianLabel(k), row.Value<bool>(k));
            // A row with no valid-from date starts at the response's `date` value, so a first-time
            // authorization defaults to that day.
            form.Date("validFrom", "Важи од", string.IsNullOrEmpty(row.Value<string>("validFrom")) ? scope.Value<string>("date") : row.Value<string>("validFrom"), true);
            form.Date("validTo", "Важи до", row.Value<string>("validTo") ?? "", true);
        }
        else form.Children.Add(Text(T("Повлекувањето ги запира дозволите, а ја зачувува историјата и запишаното старателство."), 15));
        // `basis` is filled from the row only for "set"; revoke starts empty. Input is limited to
        // 2000 characters.
        form.Text("basis", "Основ / документ", action == "set" ? row.Value<string>("basis") ?? "" : "", true, true); ((TextBox)form.Inputs["basis"]).MaxLength = 2000;
        // "Set" values go through `GuardianRightsService.FormValues` before sending, while revoke
        // sends the raw form values. The list reloads only when `EditAsync` reports success.
        if (await EditAsync(action == "set" ? "Постави права" : "Повлечи овластување", form, values => _guardianRights!.ChangeAsync(action, row, action == "set" ? GuardianRightsService.FormValues(values) : values))) await GuardianRightsAsync();
    }

    private async Task GuardianHistoryAsync(JObject row)
    {
        var panel = new StackPanel { Spacing = 14, MinWidth = 380 };
        panel.Children.Add(Text($"{row["guardianName"]} → {row["childName"]}", 15));
        var entries = new StackPanel { Spacing = 14 };
        var error = new InfoBar { IsClosable = true };
        var more = new Button { Content = T("Следна") };
        panel.Children.Add(error); panel.Children.Add(entries); panel.Children.Add(more);
        // The page number moves only after a page has been shown, so a failed page is asked for
        // again on the next click. The first page is loaded before the dialog opens; a failure
        // there shows in the dialog's InfoBar.
        var history = new GuardianRightsHistory { More = more, Owner = this, Row = row, Entries = entries, Error = error };
        // The click handler is attached before the first load, so the button already works when
        // the dialog opens.
        more.Click += history.MoreClicked;
        await history.LoadAsync();
        await ShowReadOnlyDialogAsync("Историја", panel);
    }

    /// <summary>
    /// Any other action name, including unknown ones, gets the history label.
    /// </summary>
    private string LifecycleAction(string action) => action switch { "transfer" => "Промена на група", "withdraw" => "Испис", "end_employment" => "Престанок на работен однос", _ => "Историја" };

    private async Task LifecycleAsync()
    {
        if (!Admin) throw new DesktopAccessException();
        BeginList(LifecycleAsync);
        _lifecycle ??= new AlmanacLifecycleService(_navigation.User, _navigation.School);
        // The kind buttons reset the page to 0, because page numbers from one kind do not carry
        // over to the other.
        foreach (var (kind, label) in new[] { ("enrollments", "Распоредување на деца"), ("staff", "Кадар") })
            ActionButton(_tools, label, () => Run(async () => { _lifecycleKind = kind; _lifecyclePage = 0; await LifecycleAsync(); }));
        ActionButton(_tools, "Пристап и улоги", OpenAccessAsync);
        var data = await _lifecycle.ReadAsync(_lifecycleKind, _lifecyclePage);
        // Unlike the guardian list, the service is kept after disposal and the method just
        // returns.
        if (_disposed) return;
        _records.Children.Add(Text(T("Постапката важи веднаш. Историјата се зачувува."), 15));
        // Education centers get explanatory text, plus shortcuts that switch the page into a
        // section mode.
        if (data.Value<string>("institutionType") == "education_center")
        {
            _records.Children.Add(Text(T("Распоредувањето и прекинот во центарот се водат преку договори и одобрување."), 15));
            _records.Children.Add(Text(T("За нова група: одобрете прекин, па подгответе нов прием во новата група."), 15));
            ActionButton(_tools, "Историја на детето", () => Run(async () => { _mode = "child_history"; ConfigureSections(); await LoadSectionAsync(_mode); }));
            // A section shortcut appears only when `_sections` has an enabled item tagged with
            // that mode, so disabled or missing sections get no button.
            foreach (var (mode, label) in new[] { ("admission", "Одлуки за прием"), ("annex", "Анекси"), ("termination", "Предвремен прекин") })
                if (_sections.Items.OfType<ComboBoxItem>().Any(i => i.Tag?.ToString() == mode && i.IsEnabled))
                    ActionButton(_tools, label, () => Run(async () => { _mode = mode; ConfigureSections(); await LoadSectionAsync(mode); }));
        }
        var rows = ((JArray)data["items"]!).OfType<JObject>().ToArray();
        if (rows.Length == 0) _records.Children.Add(Text(T("Нема записи."), 15));
        foreach (var row in rows)
        {
            var panel = Card($"{row["name"]} · #{row["id"]}", $"{row["detail"]} · {row["year"]}");
            // The lambda reads `_lifecycleKind` when clicked, not when the card is built.
            ActionButton(panel, "Историја", () => Run(() => LifecycleHistoryAsync(_lifecycleKind, row.Value<long>("id"))));
            // Each row shows only the actions whose flags the server set to true. For example, a
            // staff row with only `canEnd` gets the end-of-employment button and history.
            foreach (var (flag, action) in new[] { ("canTransfer", "transfer"), ("canWithdraw", "withdraw"), ("canEnd", "end_employment") })
                if (row.Value<bool>(flag)) ActionButton(panel, LifecycleAction(action), () => Run(() => LifecycleEditAsync(action, row, data)));
        }
        if (_lifecyclePage > 0) ActionButton(_tools, "Претходна", () => Run(async () => { _lifecyclePage--; await LifecycleAsync(); }));
        if (data.Value<bool>("hasMore")) ActionButton(_tools, "Следна", () => Run(async () => { _lifecyclePage++; await LifecycleAsync(); }));
    }

    private async Task LifecycleEditAsync(string action, JObject row, JObject snapshot)
    {
        var form = new NativeForm(_language);
        form.Children.Add(Text($"{row["name"]} · #{row["id"]} · {row["detail"]}", 15));
        // The date starts from the response's `date` value.
        form.Date("date", "Датум", snapshot.Value<string>("date"), false, true);
        form.Children.Add(Text(T("Постапката важи веднаш. Историјата се зачувува."), 15));
        if (action == "end_employment") form.Children.Add(Text(T("Пристапот се повлекува само од точно поврзани профили. За неповрзан профил користете Пристап и улоги."), 15));
        // Transfer targets are groups in the same year as the row, minus its current group. With
        // groups 3, 4 and 5 in the row's year and the row in group 3, only 4 and 5 are offered.
        if (action == "transfer") form.Choice("groupId", "Нова група", ((JArray?)snapshot["groups"])!.OfType<JObject>().Where(g => g.Value<string>("year") == row.Value<string>("year") && g.Value<long>("id") != row.Value<long>("groupId")).Select(g => (g["id"]!.ToString(), g.Value<string>("name") + " (#" + g["id"] + ")")), "", true);
        form.Evidence(true);
        // `result` is captured from inside the save callback so the response can be read after
        // `EditAsync` returns.
        JObject? result = null;
        if (await EditAsync(LifecycleAction(action), form, async values => result = await _lifecycle!.ChangeAsync(action, row, values)))
        {
            await LifecycleAsync();
            // A `cacheRefresh` of "failed" still counts as a saved change, but it shows a warning
            // asking the user to sign in again. Any other value, or no value, shows success.
            _status.Message = T(result?.Value<string>("cacheRefresh") == "failed" ? "Промената е зачувана, но освежувањето на пристапот не успеа. Најавете се повторно." : "Промената е зачувана.");
            _status.Severity = result?.Value<string>("cacheRefresh") == "failed" ? InfoBarSeverity.Warning : InfoBarSeverity.Success;
            _status.IsOpen = true;
        }
    }

    /// <summary>
    /// Works like the guardian history dialog, but pages by record kind and id through
    /// `RecordHistory`.
    /// </summary>
    private async Task LifecycleHistoryAsync(string kind, long id)
    {
        var panel = new StackPanel { Spacing = 12, MinWidth = 380 };
        var entries = new StackPanel { Spacing = 14 };
        var next = new Button { Content = T("Следна") };
        var error = new InfoBar { IsClosable = true };
        panel.Children.Add(error); panel.Children.Add(entries); panel.Children.Add(next);
        var history = new RecordHistory { Next = next, Owner = this, Kind = kind, Id = id, Entries = entries, Error = error };
        next.Click += history.NextClicked;
        await history.LoadAsync();
        await ShowReadOnlyDialogAsync("Историја", panel);
    }

    private async Task YearsAsync()
    {
        BeginList(YearsAsync);
        var data = await _service.PortalAsync("years");
        // The new-year button passes `null`, which `EditYearAsync` receives in place of an
        // existing row.
        ActionButton(_tools, "Дефинирај нова година", () => EditYearAsync(null));
        foreach (var row in Items(data, "items").OfType<JObject>())
        {
            var panel = Card(F(row, "name"), F(row, "start_date") + " — " + F(row, "end_date") + " · " + T(row.Value<string>("state") ?? ""));
            // A missing complaint count shows "—" instead of an empty value.
            panel.Children.Add(Text(T("Поплаки") + ": " + (row["complaints_count"]?.ToString() ?? "—"), 15));
            var actions = new FlowPanel { Spacing = 8 }; panel.Children.Add(actions);
            ActionButton(actions, "Преглед / промена", () => EditYearAsync(row));
            ActionButton(actions, "Листа за завршување", () => YearPreflightAsync(Id(row)));
            ActionButton(actions, "Историја", () => HistoryAsync("year_history", row));
            // The next step follows the year's state: preparation leads to open, open to
            // finishing, and closing to close. Any other state gets `null`, so no transition
            // button is shown.
            var next = row.Value<string>("state") switch { "preparation" => "year_open", "open" => "year_finish", "closing" => "year_close", _ => null };
            if (next != null) ActionButton(actions, next == "year_open" ? "Отвори воспитна година" : next == "year_finish" ? "Започни завршување" : "Заклучи воспитна година", () => NextYearActionAsync(Id(row), row, next));
        }
    }

    private async Task YearPreflightAsync(long id)
    {
        var data = await _service.PortalAsync("year_check", new JObject { ["id"] = id });
        var stack = new StackPanel { Spacing = 8 };
        // Each JSON object in the response is shown as a fields view, and any other item is shown
        // as its text.
        foreach (var item in Items(data)) stack.Children.Add(item is JObject fields ? FieldsView(fields) : Text(item.ToString()));
        await ShowReadOnlyDialogAsync("Листа за завршување", stack);
    }
}
