using Almanac;
using Xunit;

namespace Almanac.Tests;

/// <summary>Kindergarten and education-centre rules that run without the host.</summary>
public class KindergartenTests
{
    [Theory]
    // A working day, a weekend day and a public holiday (New Year, a Thursday) all fall in the
    // week that starts on the Monday before them; the holiday's week starts in the old year.
    [InlineData("2025-03-05", "2025-03-03")]
    [InlineData("2025-03-09", "2025-03-03")]
    [InlineData("2026-01-01", "2025-12-29")]
    public void TheCalendarWeekStartsOnMonday(string day, string monday)
    {
        var date = DateOnly.Parse(day);
        Assert.Equal(DateOnly.Parse(monday), CenterCalendarRules.StartOfWeek(date));
        // The week view holds the seven days from that Monday; the day view only the day itself.
        Assert.True(CenterCalendarRules.InView(DateOnly.Parse(monday).AddDays(6), date, true));
        Assert.False(CenterCalendarRules.InView(DateOnly.Parse(monday).AddDays(7), date, true));
        Assert.False(CenterCalendarRules.InView(DateOnly.Parse(monday).AddDays(-1), date, true));
        Assert.True(CenterCalendarRules.InView(date, date, false));
        Assert.False(CenterCalendarRules.InView(date.AddDays(1), date, false));
    }

    [Fact]
    public void OnlyBookedSeatsOfAScheduledSessionAreTaken()
    {
        (long, string, bool)[] bookings = [(1, "booked", false), (1, "booked", false), (2, "booked", true), (3, "waiting", false)];
        Assert.Equal([1L], CenterCalendarRules.ActiveChildren(bookings));
        Assert.Equal(2, CenterCalendarRules.ReservedSeats(bookings));
        Assert.Equal(0, CenterCalendarRules.FreeSeats(1, 2, "scheduled"));
        Assert.Null(CenterCalendarRules.FreeSeats(10, 2, "cancelled"));
        // A room holds the group only when the room is confirmed; the smaller of the two counts.
        Assert.Equal(8, CenterCalendarRules.EffectiveCapacity(12, 8, true));
        Assert.Null(CenterCalendarRules.EffectiveCapacity(12, 8, false));
    }
}
