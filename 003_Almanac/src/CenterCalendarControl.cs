/*
 * Draws a centre calendar day or week as cards, one per session, and maps the page's raw rows into
 * the records it reads. Rendering waits for Loaded because the rows arrive through init properties
 * after the constructor. It filters sessions to the view, sorts them by date and then start time,
 * groups them by day, and builds each card. A card shows times, room, status, booked and free
 * places, reserved rooms, and buttons. Free places combine the group capacity, found through
 * program and group tables, with the capacity unit of a confirmed room reservation.
 */
using System.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

/// <summary>
/// The centre calendar's day or week: the sessions of that range by day and start time, each card
/// with its time, title, room, state, booked places and reserved resources. A card opens the
/// session's details and, where the server allows schedule changes, its cancelling or
/// rescheduling.
/// </summary>
internal sealed class CenterCalendarControl : StackPanel
{
    /// <summary>
    /// Start and End stay strings and are sorted ordinally, so "9:00" would sort after "10:00". A
    /// null GroupCapacity means the capacity is unknown.
    /// </summary>
    internal sealed record Term(string Id, DateOnly Date, string Start, string End, string Title, string Room, string Status, int? GroupCapacity);
    /// <summary>
    /// Cancelled comes from the row's state field, while Status is its separate status field.
    /// </summary>
    internal sealed record Booking(string TermId, long EnrollmentId, string Status, bool Cancelled);
    internal sealed record Asset(string Id, string Name);
    /// <summary>
    /// Row keeps the raw reservation so ConfirmedResource can read its snapshot.
    /// </summary>
    internal sealed record Binding(string TermId, string? RoomId, string? LocationId, string State, JObject Row);

    readonly DateOnly _date;
    readonly bool _week;
    readonly LanguageX _language;
    readonly bool _scheduleChanges;
    /// <summary>
    /// Receives the session's source row together with all source rows.
    /// </summary>
    readonly Func<JObject, IEnumerable<JObject>, Task> _openSchedule;

    /// <summary>
    /// Init-only, so set by the object initializer after the constructor has run.
    /// </summary>
    internal Term[] Terms { get; init; } = [];
    internal Booking[] AllBookings { get; init; } = [];
    internal Asset[] Assets { get; init; } = [];
    internal Binding[] Bindings { get; init; } = [];
    internal JObject[] SourceRows { get; init; } = [];
    internal Func<string, JObject?, Task>? ItemSelected { get; init; }

    internal CenterCalendarControl(DateTime date, bool week, LanguageX language, bool scheduleChanges, Func<JObject, IEnumerable<JObject>, Task> openSchedule)
    {
        _date = DateOnly.FromDateTime(date); _week = week; _language = language; _scheduleChanges = scheduleChanges; _openSchedule = openSchedule;
        Spacing = 12;
        // The cards are drawn once the initializer has set the rows; drawing again on a later
        // load gives the same view.
        Loaded += (_, _) => Render();
    }

    string T(string text) => KindergartenService.Translate(text, _language);

    void Render()
    {
        // Clearing first keeps a second Loaded from adding a duplicate set of cards.
        Children.Clear();
        var culture = AlmanacValues.Culture(_language);
        // In week view the range runs from the week's start to six days later; in day view both
        // ends are the picked date.
        var start = _week ? CenterCalendarRules.StartOfWeek(_date) : _date;
        var terms = Terms.Where(term => CenterCalendarRules.InView(term.Date, _date, _week)).OrderBy(term => term.Date).ThenBy(term => term.Start, StringComparer.Ordinal).ToArray();
        Children.Add(Text($"{start.ToString("d", culture)} – {start.AddDays(_week ? 6 : 0).ToString("d", culture)}", 22));
        Children.Add(Text($"{T("Термини / часови")}: {terms.Length}", 15));
        // GroupBy keeps the first-seen order, so days stay in the sorted date order.
        foreach (var day in terms.GroupBy(term => term.Date))
        {
            Children.Add(Text(day.Key.ToString("D", culture), 20));
            foreach (var term in day)
            {
                // Matched on the id's string form; with no match, the card gets no schedule button
                // and no confirmed room.
                var source = SourceRows.FirstOrDefault(row => row["id"]?.ToString() == term.Id);
                var panel = new StackPanel { Spacing = 6 };
                panel.Children.Add(Text($"{term.Start} – {term.End} · {term.Title}", 18));
                // An empty room shows "—", and any status other than the three known ones shows
                // the unknown-status label.
                panel.Children.Add(Text($"{T("Текст во терминот")}: {(term.Room == "" ? "—" : term.Room)} · {T(term.Status switch { "scheduled" => "Закажан", "completed" => "Одржан", "cancelled" => "Откажан", _ => "Непознат статус" })}", 15));
                var reserved = CenterCalendarRules.ReservedSeats(AllBookings.Where(booking => booking.TermId == term.Id).Select(booking => (booking.EnrollmentId, booking.Status, booking.Cancelled)));
                // Free places need the group's capacity and the capacity unit of the one confirmed
                // room reservation; without either they show as "—".
                var confirmed = source is null ? null : CenterCalendarRules.ConfirmedResource(source, Bindings.Select(binding => binding.Row));
                // Only a positive integer capacity on a capacity-unit asset counts. "0", a missing
                // field or text such as "abc" leaves the room capacity null.
                var roomCapacity = int.TryParse((confirmed?["snapshot"]?["assets"]?.OfType<JObject>().SingleOrDefault(asset => asset["class"]?.ToString() == "ec_capacity_unit"))?["fields"]?["capacity"]?.ToString(), out var held) && held > 0 ? held : (int?)null;
                var free = CenterCalendarRules.FreeSeats(CenterCalendarRules.EffectiveCapacity(term.GroupCapacity, roomCapacity, confirmed != null), reserved, term.Status);
                panel.Children.Add(Text($"{T("Пријавени деца")}: {reserved} · {T("Слободни места")}: {(free is null ? "—" : free.ToString())}", 15));
                // Only bindings in the "reserved" state are listed; others for the same session
                // are skipped.
                foreach (var binding in Bindings.Where(binding => binding.TermId == term.Id && binding.State == "reserved"))
                    panel.Children.Add(Text($"{T("Локација")}: {Name(binding.LocationId)} · {T("Резервирана просторија")}: {Name(binding.RoomId)}", 15));
                var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8 };
                panel.Children.Add(actions);
                var details = new Button { Content = T("Преглед на часот") };
                AutomationProperties.SetAutomationId(details, $"CenterCalendarTerm-{term.Id}");
                // With no ItemSelected handler the button does nothing; the handler gets the
                // session id and its source row, which may be null.
                details.Click += async (_, _) => { if (ItemSelected is not null) await ItemSelected(term.Id, source); };
                actions.Children.Add(details);
                // Shown only when schedule changes are allowed, the source row exists, and the
                // session is not cancelled.
                if (_scheduleChanges && source is not null && term.Status != "cancelled")
                {
                    var schedule = new Button { Content = T("Откажување / презакажување") };
                    AutomationProperties.SetAutomationId(schedule, $"CenterCalendarSchedule-{term.Id}");
                    schedule.Click += async (_, _) => await _openSchedule(source, SourceRows);
                    actions.Children.Add(schedule);
                }
                Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(16), Child = panel });
            }
        }
        // Added after the heading and count, so an empty range still shows its dates and "0".
        if (terms.Length == 0) Children.Add(Text(T("Нема часови за избраните филтри."), 15));
    }

    /// <summary>
    /// A null id or an id not among the assets shows "—".
    /// </summary>
    string Name(string? assetId) => Assets.FirstOrDefault(asset => asset.Id == assetId)?.Name ?? "—";

    static TextBlock Text(string text, double size) => new() { Text = text, FontSize = size, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
}

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// The calendar's rows as the calendar control reads them, apart from the page's records.
    /// </summary>
    CenterCalendarControl.Term rowToIndependentTerm(JObject row) =>
        new(row["id"]!.ToString(), DateOnly.ParseExact(F(row, "date"), "yyyy-MM-dd", CultureInfo.InvariantCulture), F(row, "start_time"), F(row, "end_time"), F(row, "title"), F(row, "room"), F(row, "status"), GroupCapacity(row));

    /// <summary>
    /// The capacity of the term's group (term → program → group) in the loaded calendar tables; a
    /// missing, unparsable or non-positive capacity is unknown.
    /// </summary>
    int? GroupCapacity(JObject term)
    {
        // A null source, or no loaded tables, gives null. Otherwise the first row of that module
        // whose id equals the source's key field is returned.
        JObject? Find(string module, JObject? source, string key) => source is null ? null : _calendarTables?[module].FirstOrDefault(row => row["id"]?.ToString() == F(source, key));
        // Follows session to program to group. For example, program_id "7" finds program 7, whose
        // group_id finds the group, whose capacity "12" gives 12. A capacity of "0" gives null.
        return int.TryParse(F(Find("ec_groups", Find("ec_programs", term, "program_id"), "group_id"), "capacity"), out var capacity) && capacity > 0 ? capacity : null;
    }

    /// <summary>The tables CenterCalendarAsync loaded, which the calendar rows look up.</summary>
    Dictionary<string, List<JObject>>? _calendarTables;

    /// <summary>
    /// An enrollment id that does not parse becomes 0.
    /// </summary>
    CenterCalendarControl.Booking rowToIndependentBooking(JObject row) =>
        new(F(row, "term_id"), long.TryParse(F(row, "enrollment_id"), out var enrollment) ? enrollment : 0, F(row, "status"), row.Value<string>("state") == "cancelled");

    /// <summary>
    /// A missing name becomes an empty string.
    /// </summary>
    CenterCalendarControl.Asset rowToIndependentAsset(JObject row) => new(row["id"]!.ToString(), row["fields"]?.Value<string>("name") ?? "");

    /// <summary>
    /// A missing termId or state becomes "", so such a binding matches no session and never counts
    /// as reserved.
    /// </summary>
    CenterCalendarControl.Binding rowToIndependentBinding(JObject row) =>
        new(row["termId"]?.ToString() ?? "", row["roomId"]?.ToString(), row["snapshot"]?["locationId"]?.ToString(), row.Value<string>("state") ?? "", row);
}
