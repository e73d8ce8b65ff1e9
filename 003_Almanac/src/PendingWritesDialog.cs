/*
 * Shows a modal list of the signed-in user's unfinished write requests held by WriteRecovery, and
 * lets the user ask the server for each one's outcome or resend its stored content. ShowAsync
 * refreshes the recovery store first. Render then builds one card per entry, choosing its buttons
 * from the entry's operation, action and scope suffix and from the school's role. Every button
 * runs through Run, which allows one action at a time, locks the panel, reports failures in a
 * shared InfoBar and rebuilds the list afterwards. All handlers share the busy and resolved flags,
 * and resolved is returned when the dialog closes.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;
namespace Almanac;

internal static class PendingWritesDialog
{
    /// <summary>
    /// Each constant passes through KindergartenService.Translate before display, and Check and
    /// Replay also serve as the button labels given to AddAction.
    /// </summary>
    internal const string Title = "Незавршени барања";
    internal const string Check = "Провери статус";
    internal const string Replay = "Повтори исто барање";
    internal const string Empty = "Нема незавршени барања.";
    internal const string NoStatus = "За ова барање нема достапна статусна проверка или зачувана содржина за безбедно повторување. Потребна е серверска потврда; листата не ја отстранува блокадата.";
    internal const string Explain = "Повторувањето ја испраќа само истата претходна содржина. По потврден исход екранот ќе се освежи; незачуван внес не се испраќа.";
    /// <summary>
    /// Returns true once any action has settled an entry, and stays true even if later actions
    /// fail. The school argument supplies the company ID and role that decide which buttons appear.
    /// </summary>
    internal static async Task<bool> ShowAsync(User user, User_Connection school, XamlRoot root, ElementTheme theme, LanguageX language)
    {
        var panel = new StackPanel { Spacing = 14, MinWidth = 420 };
        // One InfoBar is shared by every action: checks that are not confirmed show a warning
        // there, and thrown exceptions show an error; Run closes it before each new action.
        var error = new InfoBar { IsClosable = true };
        panel.Children.Add(error);
        panel.Children.Add(new TextBlock { Text = KindergartenService.Translate(Explain, language), TextWrapping = TextWrapping.Wrap });
        var records = new StackPanel { Spacing = 16 };
        panel.Children.Add(records);
        // busy blocks overlapping actions and closing the dialog, and resolved is only ever set to
        // true.
        var busy = false;
        var resolved = false;
        // Render rebuilds the whole list from WriteRecovery each time, so an entry the store no
        // longer holds disappears. It is called only from Run's finally block.
        void Render()
        {
            records.Children.Clear();
            var entries = WriteRecovery.ForUser(user.Username);
            if (entries.Count == 0) records.Children.Add(new TextBlock { Text = KindergartenService.Translate(Empty, language) });
            // Entries are sorted by the CreatedAtUtc string with ordinal comparison, so the order
            // is chronological only while all timestamps share one fixed-width format.
            foreach (var (scope, entry) in entries.OrderBy(p => p.Value.CreatedAtUtc, StringComparer.Ordinal))
            {
                var card = new StackPanel { Spacing = 8 };
                // The third line shows the second colon-separated part of scope, or an empty line
                // if scope has no colon, because ElementAtOrDefault then yields null.
                card.Children.Add(new TextBlock
                {
                    Text = DiagnosticPrivacy.Operation(entry.Operation) + " · " + DiagnosticPrivacy.JournalAction(entry.Operation, entry.Action) + "\nID: " + entry.RequestId + "\n" + scope.Split(':').ElementAtOrDefault(1) + "\n" + AlmanacValues.DisplayInstant(entry.CreatedAtUtc, language),
                    TextWrapping = TextWrapping.Wrap,
                    IsTextSelectionEnabled = true
                });
                // Creation entries are recognised by the scope suffix alone, whatever their
                // operation or the role.
                bool create = scope.EndsWith(":creation", StringComparison.Ordinal);
                bool status = PendingWriteStatus.Available(user, school, scope, entry);
                // Identity link and unlink checks need the governance permission instead of
                // ReplaySafe. The scope must end with the school's lower-cased company ID plus
                // ":kg:identities", so entries for another school get no button here.
                var center = entry.Operation == "almanac.kindergarten"
                    && entry.Action is "center_identity_link" or "center_identity_unlink"
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:identities", StringComparison.Ordinal)
                    && DesktopAccessPolicy.Allows(school.Role, "governance");
                // replay only marks the entry as replayable. canReplay below adds the role and
                // company checks, and replay on its own still selects the fallback message.
                bool replay = AlmanacApiClient.CanReplay(scope, entry);
                // Most kindergarten gates from here on follow one shape: the operation,
                // ReplaySafe, a known action, the role's replay permission, and a scope ending in
                // the company ID plus an area suffix. Several gates can be true at once, and each
                // adds its own Check button.
                var notice = entry.Operation == "almanac.kindergarten"
                    && entry.ReplaySafe && CenterNoticeContract.Writes.Contains(entry.Action)
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:notices", StringComparison.Ordinal);
                if (notice)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterNoticeService(user, school);
                        // An entry counts as settled only when the server reports "completed" and
                        // WriteRecovery no longer holds a pending ID for the scope. A completed
                        // status with the ID still present gets the same warning as any other
                        // status.
                        if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                var resource = entry.Operation == "almanac.kindergarten"
                    && entry.ReplaySafe && entry.Action == "center_resource_save"
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:resources", StringComparison.Ordinal);
                if (resource)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterResourceService(user, school);
                        if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                var safety = entry.Operation == "almanac.kindergarten"
                    && entry.ReplaySafe && entry.Action == "center_safety_save"
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:safety", StringComparison.Ordinal);
                if (safety)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterSafetyService(user, school);
                        if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                var activity = entry.Operation == "almanac.kindergarten"
                    && entry.ReplaySafe && CenterActivityContract.Writes.Contains(entry.Action)
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:activities", StringComparison.Ordinal);
                if (activity)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterActivityService(user, school, "", 0);
                        if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                // Publication save and revoke are gated like identities, on the governance
                // permission and without ReplaySafe.
                var publication = entry.Operation == "almanac.kindergarten"
                    && entry.Action is "center_publication_save" or "center_publication_revoke"
                    && DesktopAccessPolicy.Allows(school.Role, "governance")
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:publications", StringComparison.Ordinal);
                if (publication)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterPublicationService(user, school);
                        if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                var attendance = entry.Operation == "almanac.kindergarten"
                    && entry.ReplaySafe && entry.Action == "center_attendance_save"
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:bulk_attendance", StringComparison.Ordinal);
                if (attendance)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterBulkAttendanceService(user, school);
                        // Invalidate runs in finally, so it is called whether the status request
                        // returns or throws; the visit check below does the same.
                        try
                        {
                            if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                            else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                        }
                        finally { service.Invalidate(); }
                    });
                var visit = entry.Operation == "almanac.kindergarten"
                    && entry.ReplaySafe && entry.Action == "center_visit_save"
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:visits", StringComparison.Ordinal);
                if (visit)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterVisitService(user, school);
                        try
                        {
                            if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                            else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                        }
                        finally { service.Invalidate(); }
                    });
                // Finance locations are gated on the Owner and Direktor roles directly,
                // not on DesktopAccessPolicy.
                var location = entry.Operation == "almanac.kindergarten" && entry.ReplaySafe && entry.Action == "center_finance_location_save"
                    && school.Role is User_Role.Owner or User_Role.Direktor
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:finance_locations", StringComparison.Ordinal);
                if (location)
                    AddAction(Check, async () =>
                    {
                        var service = new CenterFinanceLocationService(user, school);
                        if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                // Staff checks need neither ReplaySafe nor a replay permission, only the Teacher
                // role.
                var personnel = entry.Operation == "almanac.kindergarten"
                    && entry.Action == "center_staff_save"
                    && school.Role == User_Role.Teacher
                    && scope.EndsWith($":{school.Company_ID?.ToLowerInvariant()}:kg:staff", StringComparison.Ordinal);
                // Staff status is queried for a chosen day, so the card gains a date picker that
                // starts at today's value and is read when Check is pressed.
                if (personnel)
                {
                    var date = new CalendarDatePicker { Date = AlmanacValues.TodayForPicker, Header = KindergartenService.Translate("Датум", language) };
                    ValueControls.Apply(date, language);
                    card.Children.Add(date);
                    AddAction(Check, async () =>
                    {
                        // An empty picker throws AlmanacValueException before any request is sent,
                        // and Run reports it as an error.
                        if (date.Date is not { } value) throw new AlmanacValueException(false);
                        var service = new CenterStaffService(user, school);
                        if ((string)(await service.StatusAsync(entry.RequestId, AlmanacValues.WireDate(date.Date)))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                        else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                    });
                }
                // Replay also needs the role's replay permission and a scope whose second
                // colon-separated part equals the company ID, ignoring case. For example, scope
                // "x:ABC:y" with Company_ID "abc" passes.
                var canReplay = replay
                    && DesktopAccessPolicy.CanReplay(school.Role, entry.Action)
                    && string.Equals(scope.Split(':').ElementAtOrDefault(1), school.Company_ID, StringComparison.OrdinalIgnoreCase);
                // Buttons appear in the order the handlers are added, not the order of the gates
                // above. Creation checks query the server directly, and both "completed" and
                // "failed" count as final. Any other state leaves resolved unchanged with no
                // warning, so the card stays while WriteRecovery still lists it.
                if (create) AddAction(Check, async () =>
                {
                    var state = (string)(await AlmanacApiClient.SendAsync(user, "almanac.school.creation.status", new { requestId = entry.RequestId }))["status"]!;
                    if ((state == "completed" || state == "failed") && WriteRecovery.PendingId(scope) is null) resolved = true;
                });
                // resolved is set as soon as ReplayAsync returns without throwing. An exception
                // skips that step and Run shows it.
                if (canReplay) AddAction(Replay, async () =>
                {
                    await AlmanacApiClient.ReplayAsync(user, school, scope, entry);
                    resolved = true;
                });
                if (status) AddAction(Check, async () =>
                {
                    if (await PendingWriteStatus.CheckAsync(user, school, scope, entry)) resolved = true;
                    else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                });
                if (center) AddAction(Check, async () =>
                {
                    var service = new CenterIdentityService(user, school);
                    if ((string)(await service.StatusAsync(entry.RequestId))["status"]! == "completed" && WriteRecovery.PendingId(scope) is null) resolved = true;
                    else { error.Message = KindergartenService.Translate(NoStatus, language); error.Severity = InfoBarSeverity.Warning; error.IsOpen = true; }
                });
                // A card that received no button explains why instead: a role-permission message
                // if the entry is replayable but canReplay failed, otherwise NoStatus.
                if (!create && !canReplay && !status && !center && !personnel && !publication && !activity && !notice && !location && !visit && !resource && !safety && !attendance)
                {
                    card.Children.Add(new TextBlock { Text = KindergartenService.Translate(replay ? "Немате право за оваа задача со избраната улога. Потребно е соодветно серверско овластување." : NoStatus, language), TextWrapping = TextWrapping.Wrap });
                }
                // The card style is looked up in the application resources on every render.
                records.Children.Add(new Border { Child = card, Padding = new Thickness(12), Style = (Style)Application.Current.Resources["AlmanacCardStyle"] });

                // AddAction is declared inside the loop so each button closes over its own card.
                // Clicks go through Run, so a click made while another action is running is
                // ignored.
                void AddAction(string text, Func<Task> work)
                {
                    var button = new Button { Content = KindergartenService.Translate(text, language) };
                    card.Children.Add(button);
                    button.Click += async (_, _) => await Run(work);
                }
            }
        }
        async Task Run(Func<Task> work)
        {
            // A click made while busy is dropped, not queued.
            if (busy) return;
            // Turning off hit testing for the whole panel blocks clicks on other cards and on the
            // date picker while the await is pending.
            busy = true; panel.IsHitTestVisible = false; error.IsOpen = false;
            // Exceptions are caught rather than rethrown, so the dialog stays open. Render runs in
            // finally even after a failure, and its own exception keeps the severity already set.
            // busy is cleared last, which lets the dialog close again.
            try { await work(); }
            catch (Exception ex) { error.Message = KindergartenService.Translate(ex.Message, language); error.Severity = InfoBarSeverity.Error; error.IsOpen = true; }
            finally { try { Render(); } catch (Exception rex) { error.Message = KindergartenService.Translate(rex.Message, language); error.IsOpen = true; } busy = false; panel.IsHitTestVisible = true; }
        }
        // The panel sits in a ScrollViewer capped at 560 pixels so that long lists scroll.
        var dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = KindergartenService.Translate(Title, language), Content = new ScrollViewer { Content = panel, MaxHeight = 560 }, CloseButtonText = KindergartenService.Translate("Затвори", language) };
        // Cancelling Closing while busy keeps the dialog open until the running request and the
        // rebuild finish.
        dialog.Closing += (_, e) => { if (busy) e.Cancel = true; };
        // The refresh goes through Run so any failure lands in the InfoBar and Render fills the
        // list before the dialog opens. Without this call the list would stay empty.
        await Run(() => WriteRecovery.RefreshAsync(user));
        // resolved is read only after the dialog has closed, so it reflects every action taken
        // while it was open.
        await dialog.ShowAsync(); return resolved;
    }
}
