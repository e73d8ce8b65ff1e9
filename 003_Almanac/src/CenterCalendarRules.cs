/*
 * Calendar and seat calculations for center terms: week bounds, view membership, booked counts,
 * free and effective capacity, and the choice of the single binding that confirms a scheduled
 * term.
 */
using Newtonsoft.Json.Linq;
namespace Almanac;
internal static class CenterCalendarRules
{
    /// <summary>
    /// Weeks start on Monday: a Sunday (0) gives (0+6)%7 = 6 and steps back six days, while a
    /// Monday steps back none.
    /// </summary>
    internal static DateOnly StartOfWeek(DateOnly date) => date.AddDays(-(((int)date.DayOfWeek+6)%7));
    internal static bool InView(DateOnly date,DateOnly selected,bool week)
    { var start=week?StartOfWeek(selected):selected;return date>=start&&date.DayNumber-start.DayNumber<(week?7:1);}
    internal static long[] ActiveChildren(IEnumerable<(long Id,string Status,bool Cancelled)> bookings)
        => bookings.Where(b=>!b.Cancelled&&b.Status=="booked").Select(b=>b.Id).Distinct().ToArray();
    internal static int ReservedSeats(IEnumerable<(long Id,string Status,bool Cancelled)> bookings)
        => bookings.Count(b=>!b.Cancelled&&b.Status=="booked");
    internal static int? FreeSeats(int? capacity,int reserved,string status)
        => status=="scheduled"&&capacity is int c&&c>=0?Math.Max(0,c-reserved):null;
    internal static int? EffectiveCapacity(int? group,int? room,bool confirmed)
        => confirmed&&group is int grouped&&grouped>=1&&room is int held&&held>=1?Math.Min(grouped,held):null;
    internal static JObject? ConfirmedResource(JObject term,IEnumerable<JObject> bindings)
    {if(term.Value<string>("state")=="archived"||term["fields"] is not JObject fields
        ||fields.Value<string>("status")!="scheduled")return null;
      var matches=bindings.Where(b=>b.Value<string>("state")=="reserved"
        &&b.Value<bool?>("effective")==true&&b.Value<bool?>("holdsStock")==true
        &&b.Value<long>("termId")==term.Value<long>("id")
        &&b.Value<long>("termRevision")==term.Value<long>("revision")
        &&b.Value<string>("start")==fields.Value<string>("date")+"T"+fields.Value<string>("start_time")
        &&b.Value<string>("end")==fields.Value<string>("date")+"T"+fields.Value<string>("end_time")).ToArray();
      // Zero matches or more than one match both give null.
      return matches.Length==1?matches[0]:null;}
}
