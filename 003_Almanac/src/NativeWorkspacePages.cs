/*
 * Builds the centre calendar: a filter form, day and week navigation, and a list of session
 * ("term") cards for the chosen day or week, each showing capacity figures and action buttons.
 * CenterCalendar creates the controls once and defines a local Render. Render rereads every filter
 * into page fields, filters and sorts the term rows captured at setup, and rebuilds the result
 * panel from scratch. Filter changes only call Render, while date navigation first awaits
 * ReloadBindings and renders only if the page is still not disposed. Card buttons call the server
 * through CenterJson inside RunAction, then switch the main window to another workspace.
 */
using System.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// Creates the controls once; the returned view changes only through Render, which each filter
    /// or navigation event calls again.
    /// </summary>
    void CenterCalendar(JObject profile)
    {
        Title("Дневен и неделен преглед");
        // An unset date (the DateOnly default) falls back to today, so the first view always has a
        // concrete day.
        if (_calendarDate == default) _calendarDate = AlmanacValues.Today;
        var result = new StackPanel { Spacing = 12 };
        var week = new CheckBox { Content = "Вклучи цела недела" };
        var cancelled = new CheckBox { Content = "Прикажи откажани" };
        var period = Combo(Rows("ec_years"), true);
        var group = Combo(Rows("ec_groups"), true);
        var teacher = Combo(Rows("ec_staff"), true);
        var child = Combo(Rows("ec_children"), true);
        var room = Combo(Rows("ec_rooms"), true);
        var location = Combo(Rows("locations"), true);
        var typedRoom = Combo(Rows("rooms"), true);
        // Resource bindings are read only when the server contract advertises resource
        // reservations; otherwise the list stays empty and no resource lookups find anything to
        // match.
        var resourceSupported = AlmanacContract.Supports(_profile, "ecResourceReservationVersion");
        var resourceBindings = resourceSupported ? Rows("ec_resource_bindings"): [];
        // The term rows are copied into an array once here, and every Render filters this same
        // array.
        var visibleTerms = Rows("ec_terms").ToArray();
        // The load time is captured once and printed at the bottom of every render, not refreshed
        // per render.
        var loadedAt = DateTimeOffset.Now;
        var details = BorderedPanel(result);
        ((Panel)details.Child).Children.Add(Text("Вчитај ресурсни заштитени дати за денот или целата недела и потврдете го самостојно.", 15));

        void Render()
        {
            // The panel is rebuilt from nothing each time, so no card from a previous filter state
            // survives.
            result.Children.Clear();
            // The filter state is copied into page fields so that Navigate and the helpers see the
            // same week flag and selections that this render uses.
            _calendarWeek = week.IsChecked == true;
            _calendarCancelled = cancelled.IsChecked == true;
            _year = Value(period);
            _calendarGroup = Value(group);
            _calendarTeacher = Value(teacher);
            _calendarChild = Value(child);
            _calendarRoom = Value(room);
            _calendarLocation = Value(location);
            _calendarTypedRoom = Value(typedRoom);
            // A term is kept only if every filter passes. An empty selection skips its filter;
            // cancelled terms need the checkbox; location and typed room are matched against the
            // confirmed resource reservation rather than the term itself.
            var terms = visibleTerms.Where(term =>
            {
                // The group filter works through the term's program, because the group id sits on
                // the program row, not on the term.
                var program = FindRow("ec_programs", term, "program_id");
                var resource = CenterCalendarRules.ConfirmedResource(term, resourceBindings);
                // If a term's date is not exactly in yyyy-MM-dd form, ParseExact throws and the
                // whole render fails.
                return CenterCalendarRules.InView(
                        DateOnly.ParseExact(F(term, "date"), "yyyy-MM-dd", CultureInfo.InvariantCulture),
                        _calendarDate, _calendarWeek)
                    && (_calendarCancelled || F(term, "status") != "cancelled")
                    && (_year == "" || F(term, "year") == _year)
                    && (_calendarGroup == "" || F(program, "group_id") == _calendarGroup)
                    && (_calendarTeacher == "" || F(term, "teacher_id") == _calendarTeacher)
                    && (_calendarLocation == "" || resource?["snapshot"]?["locationId"]?.ToString() == _calendarLocation)
                    && (_calendarTypedRoom == "" || resource?["roomId"]?.ToString() == _calendarTypedRoom)
                    && (_calendarRoom == "" || F(term, "room") == _calendarRoom)
                    && (_calendarChild == "" || Rows("ec_bookings", term)
                        .Any(b => F(b, "status") == "booked" && BigId(b, "child_id").ToString(CultureInfo.InvariantCulture) == _calendarChild));
            })
            .OrderBy(t => F(t, "date"), StringComparer.Ordinal)
            .ThenBy(t => F(t, "start_time"), StringComparer.Ordinal)
            .ThenBy(t => BigId(t)).ToArray();
            // In week mode the header runs from StartOfWeek to six days later; in day mode start
            // and end are the same day.
            var start = _calendarWeek ? CenterCalendarRules.StartOfWeek(_calendarDate) : _calendarDate;
            result.Children.Add(Text($"{start.ToString("d", AlmanacValues.Culture(_language))} – {start.AddDays(_calendarWeek ? 6 : 0).ToString("d", AlmanacValues.Culture(_language))}", 22));
            result.Children.Add(Text($"{T("Термини / часови")}: {terms.Length}", 15));
            // The label shows the selected location's text (or "all locations"), the start date in
            // invariant yyyy-MM-dd form and the view mode, and gets a fixed automation id for UI
            // automation.
            var loadedRange = Text($"{T("Локација")}: {(Value(location) == "" ? T("Сите локации") : (location.SelectedItem as ComboBoxItem)?.Content?.ToString())} · {start.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)} · {(_calendarWeek ? T("Неделен преглед") : T("Дневен преглед"))}", 15);
            AutomationProperties.SetAutomationId(loadedRange, "CenterCalendarLoadedResourceRange");
            result.Children.Add(loadedRange);
            // A server without resource reservation support gets an explicit notice, since the
            // resource filters and buttons cannot work.
            if (!resourceSupported) result.Children.Add(Text(T("Ресурсните резервации не се достапни со тековната верзија на серверот."), 15));

            // GroupBy keeps the sorted order, so the day headings and the cards under them come
            // out chronologically. Ordinal order on yyyy-MM-dd text matches date order.
            foreach (var days in terms.GroupBy(t => F(t, "date"), StringComparer.Ordinal))
            {
                result.Children.Add(Text(DateOnly.ParseExact(days.Key, "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("D", AlmanacValues.Culture(_language)), 20));
                foreach (var term in days)
                {
                    var program = FindRow("ec_programs", term, "program_id");
                    var termGroup = FindRow("ec_groups", program, "group_id");
                    var reservations = Rows("ec_bookings", term);
                    var active = reservations.Where(b => F(b, "status") == "booked").ToArray();
                    // Seats are counted by CenterCalendarRules from every reservation row with its
                    // child id and status, not only from the booked ones filtered just above.
                    var reservedSeats = CenterCalendarRules.ReservedSeats(reservations.Select(b => (BigId(b, "child_id"), F(b, "status"), false)));
                    var approvedResource = CenterCalendarRules.ConfirmedResource(term, resourceBindings);
                    // Group capacity counts only if it parses as a positive integer; for example
                    // "0", "" or "n/a" all become null, meaning unknown.
                    var sessionCapacity = int.TryParse(F(termGroup, "capacity"), out var sessionCapacityValue) && sessionCapacityValue > 0 ? sessionCapacityValue : (int?)null;
                    // The resource capacity comes from the single asset of class ec_capacity_unit
                    // in the confirmed reservation snapshot. SingleOrDefault throws if there are
                    // several such assets. A missing asset or a missing, unparsable or non-positive
                    // value counts as no capacity.
                    var resourceCapacity = int.TryParse((approvedResource?["snapshot"]?["assets"]?.OfType<JObject>().SingleOrDefault(a => a["class"]?.ToString() == "ec_capacity_unit"))?["fields"]?["capacity"]?.ToString(), out var value) && value > 0 ? value : (int?)null;
                    // The rules choose between the session and resource capacities, and are told
                    // whether a confirmed resource exists. The result may be null, and then the
                    // capacity and the free seats display as "—".
                    var effective = CenterCalendarRules.EffectiveCapacity(sessionCapacity, resourceCapacity, approvedResource != null);
                    var free = CenterCalendarRules.FreeSeats(effective, reservedSeats, F(term, "status"));
                    var panel = new StackPanel { Spacing = 8 };
                    panel.Children.Add(Text($"{F(term, "start_time")} – {F(term, "end_time")} · {F(term, "title")}", 18));
                    panel.Children.Add(Text($"{F(termGroup, "title")} · {F(program, "title")} · {F(FindRow("ec_staff", term, "teacher_id"), "full_name")}", 15));
                    // Unknown status values show a generic label instead of failing, and an empty
                    // room text shows as "—".
                    panel.Children.Add(Text($"{T("Текст во терминот")}: {(F(term, "room") == "" ? "—" : F(term, "room"))} · {T(F(term, "status") switch { "scheduled" => "Закажан", "completed" => "Одржан", "cancelled" => "Откажан", _ => "Непознат статус" })}", 15));
                    // Location and room names come from the single asset of class
                    // ec_resource_location or ec_resource_unit in the snapshot. SingleOrDefault
                    // throws if either class appears more than once.
                    var resource = Text(approvedResource == null
                        ? T("Нема вчитана тековно потврдена ресурсна резервација за овој час. Старите задржувања проверете ги во ресурсниот дневник.")
                        : $"{T("Локација")}: {approvedResource["snapshot"]["assets"].OfType<JObject>().SingleOrDefault(a => a["class"]?.ToString() == "ec_resource_location")?["fields"]?.Value<string>("name")} · {T("Резервирана просторија")}: {approvedResource["snapshot"]["assets"].OfType<JObject>().SingleOrDefault(a => a["class"]?.ToString() == "ec_resource_unit")?["fields"]?.Value<string>("name")}", 15);
                    AutomationProperties.SetAutomationId(resource, $"CenterCalendarResource-{term["id"]}");
                    panel.Children.Add(resource);
                    if (resourceSupported)
                    {
                        var resourceButton = ActionButton(panel, "Ресурсни резервации за денот", async () =>
                        {
                            await NativeWorkspacePage.RunAction(async () =>
                            {
                                var day = DateOnly.ParseExact(F(term, "date"), "yyyy-MM-dd", CultureInfo.InvariantCulture);
                                // The request covers the whole month of the term. For a term on
                                // the 15th, AddDays(-14) gives the 1st, and "to" is the 1st of the
                                // next month.
                                var query = new Dictionary<string, string>(StringComparer.Ordinal) { ["from"] = day.AddDays(-day.Day + 1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) };
                                var end = day.AddDays(-day.Day + 1).AddMonths(1);
                                query["to"] = end.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                // Only the success of this request is checked before the resource
                                // reservations workspace opens; its payload is not shown here.
                                NativeWorkspacePage.RequiredSuccess(await CenterJson("GET", "resource-reservations", NativeWorkspacePage.CenterQuery(query)), "Ресурсните резервации не можат да се вчитаат.");
                                App.MainAppWindow?.ShowNativeWorkspace("kg_ec_resource_reservations");
                            });
                        });
                        AutomationProperties.SetAutomationId(resourceButton, $"CenterCalendarResources-{term["id"]}");
                    }
                    panel.Children.Add(Text($"{T("Пријавени деца")}: {reservedSeats} · {T("Слободни места")}: {(free is null ? "—" : free.ToString())}", 15));
                    var capacity = Text($"{T("Капацитет на потврдениот час")}: {(effective is null ? "—" : effective.ToString())}", 15);
                    AutomationProperties.SetAutomationId(capacity, $"CenterCalendarCapacity-{term["id"]}");
                    panel.Children.Add(capacity);
                    // Shows a warning when the number of distinct children among booked rows
                    // differs from the rules' seat count (for example, one child booked twice), or
                    // when reserved seats exceed a known capacity.
                    if (active.Select(b => BigId(b, "child_id")).Distinct().Count() != reservedSeats || effective is not null && reservedSeats > effective) panel.Children.Add(Text(T("Проверете ги резервациите: дупликат или надминат капацитет."), 15));
                    var edit = ActionButton(panel, "Преглед на часот", async () =>
                    {
                        await NativeWorkspacePage.RunAction(async () =>
                        {
                            // The session must load successfully before the sessions workspace
                            // opens at this term's id.
                            var detail = NativeWorkspacePage.RequiredSuccess(await CenterJson("GET", "sessions/" + term["id"]), "Часот не може да се вчита.");
                            App.MainAppWindow?.ShowNativeWorkspace("kg_ec_sessions", BigId(term));
                        });
                    });
                    AutomationProperties.SetAutomationId(edit, $"CenterCalendarTerm-{term["id"]}");
                    // The report button is offered only for terms that are not cancelled and when
                    // the server supports session reports.
                    if (F(term, "status") != "cancelled" && AlmanacContract.Supports(_profile, "centerSessionReportVersion"))
                    {
                        var report = ActionButton(panel, "Извештај за одржан час", async () =>
                        {
                            await NativeWorkspacePage.RunAction(async () =>
                            {
                                var detail = NativeWorkspacePage.RequiredSuccess(await CenterJson("GET", "sessions/" + term["id"]), "Часот не може да се вчита.");
                                // The report is refused unless the server says all booking queries
                                // for the session have completed, so a partial report is never
                                // displayed.
                                if (!detail.Value<bool>("bookingQueriesComplete")) throw new AlmanacException("Извештајот е недостапен: резервациите не се целосно вчитани.");
                                var report = NativeWorkspacePage.RequiredSuccess(await CenterJson("GET", "sessions/" + term["id"] + "/report"), "Извештајот не може да се вчита.");
                                var settled = NativeWorkspacePage.RequiredPayload(report["settled"], "Фиксираниот извештај е невалиден.");
                                var document = NativeWorkspacePage.RequiredPayload(settled["reportDocument"], "ValidationError");
                                // Each child row becomes "attendance · booked seats · outcome
                                // kind". A missing attendance or outcome gives an empty part, and
                                // a missing children array gives no lines.
                                var lines = (settled["children"] as JArray ?? []).OfType<JObject>().Select(row => string.Join(" · ", row.Value<string>("attendance") ?? "", row.Value<long>("bookedSeats").ToString(CultureInfo.InvariantCulture), row.Value<string>("outcomeKind") ?? "")).ToArray();
                                // The same report is offered as a text file and as a PDF built
                                // from the settled report document.
                                await ShowText(T("Извештај за одржан час"), string.Join(Environment.NewLine, (settled["incidents"] as JArray ?? []).Count == 0 ? [string.Join(Environment.NewLine, lines)] : lines), "final-session-report.txt", PdfOutcomeReport(document, "final-session-report.pdf"));
                            });
                        });
                        AutomationProperties.SetAutomationId(report, $"CenterCalendarSession-{term["id"]}");
                    }
                    if (AlmanacContract.Supports(_profile, "centerScheduleChangeVersion"))
                    {
                        var schedule = ActionButton(panel, "Откажување / презакажување", async () =>
                        {
                            await NativeWorkspacePage.RunAction(async () =>
                            {
                                var detail = NativeWorkspacePage.RequiredSuccess(await CenterJson("GET", "sessions/" + term["id"]), "Часот не може да се вчита.");
                                // The session's row version is required for the change requests;
                                // without it the action stops with a concurrency error.
                                var version = detail["session"]["rowVer"]?.Value<long?>() ?? throw new AlmanacException("ConcurrencyConflict");
                                // For a term already in status cancelled_rebooked, three of the
                                // configured modes are removed from the choice list.
                                var mode = SelectedValue("Режим", (AlmanacValues.T(profile, "ec_term_change_modes") ?? [])
                                    .Where(x => !(F(term, "status") == "cancelled_rebooked" && x is JObject option && new[] { "one_attended_child_chooses_and_session_capacity_exists", "no_child_selects_hosting_center", "no_child_selects_hosted_center_and_hosted_capacity_exists" }.Contains(option.Value<string>("value"))))
                                    .Select(x => (((JObject)x).Value<string>("value") ?? "", ((JObject)x).Value<string>("label") ?? "")).ToArray());
                                // Closing the chooser without a choice cancels the action instead
                                // of posting anything.
                                if (mode == null) throw new AlmanacActionCancelledException();
                                var body = new JObject { ["rowVer"] = version, ["classId"] = "ec_schedule_change", ["reason"] = mode, ["fields"] = new JObject() };
                                var results = new JArray();
                                // These modes post one outcome per booking row of the session. A
                                // failed post throws and stops the loop, so outcomes already sent
                                // remain sent.
                                if (mode is "one_attended_child_chooses_and_session_capacity_exists" or "all_attended_children_agree_on_receiving_center" or "all_attended_children_agree_on_hosted_center_within_hosted_capacity")
                                    foreach (var booking in Rows("ec_bookings", detail["session"])) { var result = await CenterJson("POST", $"sessions/{term["id"]}/outcome", null, new JObject { ["childId"] = NativeWorkspacePage.BigId(booking, "child_id"), ["mode"] = mode }); NativeWorkspacePage.RequiredSuccess(result, "Исходот за детето не може да се потврди."); results.Add(result); }
                                else if (mode is "no_child_selects_hosting_center" or "no_child_selects_hosted_center_and_hosted_capacity_exists")
                                { var result = await CenterJson("POST", $"sessions/{term["id"]}/center-resolution", null, new JObject { ["mode"] = mode, ["sessionRowVer"] = version }); NativeWorkspacePage.RequiredSuccess(result, "Исходот за сесијата не може да се потврди."); results.Add(result); }
                                // After saving, the terms workspace opens at this term, replacing
                                // the calendar view.
                                Notice = T("Исходот е зачуван."); App.MainAppWindow?.ShowNativeWorkspace("kg_ec_terms", BigId(term)); });
                        });
                        AutomationProperties.SetAutomationId(schedule, $"CenterCalendarSchedule-{term["id"]}");
                    }
                    result.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(16), Child = panel });
                }
            }
            if (terms.Length == 0) result.Children.Add(Text(T("Нема часови за избраните филтри."), 15));
            result.Children.Add(Text($"{T("Вчитано во")} {loadedAt.ToString("g", AlmanacValues.Culture(_language))}", 15));
        }

        // The flag marks date changes made from code, so that DateChanged returns early instead of
        // reloading a second time.
        var suppressDate = false;
        var date = new CalendarDatePicker();
        async Task Navigate(int direction)
        {
            // One step is seven days in week mode and one day otherwise.
            var next = _calendarDate.AddDays(direction * (_calendarWeek ? 7 : 1));
            // A step that would land outside the fixed bounds is ignored, leaving the date and the
            // view unchanged.
            if (next < new DateOnly(1900, 1, 8) || next > new DateOnly(2100, 12, 24)) return;
            _calendarDate = next;
            suppressDate = true; date.Date = AlmanacValues.ForPicker(next); suppressDate = false;
            // The bindings are reloaded before rendering. The disposed check skips rendering on a
            // page that was closed during the await.
            await ReloadBindings();
            if (!_disposed)
                Render();
        }
        var previous = ActionButton(null!, "◀ Претходно", () => Run(() => Navigate(-1), true));
        // "Today" follows the same sequence as Navigate: set the date, update the picker silently,
        // reload, then render if the page is still open.
        var today = ActionButton(null!, "Денес", () => Run(async () => { _calendarDate = AlmanacValues.Today; suppressDate = true; date.Date = AlmanacValues.ForPicker(_calendarDate); suppressDate = false; await ReloadBindings(); if (!_disposed) Render(); }, true));
        var next = ActionButton(null!, "Следно ▶", () => Run(() => Navigate(1), true));
        // Filter controls only re-render from the data already loaded and do nothing while the
        // page is busy, for example during a reload.
        foreach (var control in new[] { period, group, teacher, child, room, location, typedRoom }) control.SelectionChanged += (_, _) => { if (!_busy) Render(); };
        foreach (var control in new[] { week, cancelled }) control.Click += (_, _) => { if (!_busy) Render(); };
        // A date picked by the user reloads and renders; changes made from code and a cleared
        // picker are ignored.
        date.DateChanged += async (_, _) => { if (suppressDate || !date.Date.HasValue) return; await SafeAction(async () => { _calendarDate = AlmanacValues.CalendarDate(date.Date.Value); await ReloadBindings(); if (!_disposed) Render(); }); };
        Children.Add(new StackPanel { Spacing = 12, Children = { Form(H("Дата", date), H("Дополнителен период", period), H("Група", group), H("Наставник", teacher), H("Дете", child), H("Текст / просторија", room), H("Локација", location), H("Резервирана просторија", typedRoom), H("Опсег", week), H("Откажани", cancelled)), Row(previous, today, next), Row(ActionButton(null!, "Преглед на термини / часови", () => OpenCenterTargetAsync("kg_ec_terms"))), details } });
        // The first render runs synchronously so that the view is filled before any event fires.
        Render();
    }
}
