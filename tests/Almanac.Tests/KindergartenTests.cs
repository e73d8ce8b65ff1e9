using Almanac;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

/// <summary>Kindergarten and education-centre rules that run without the host.</summary>
public class KindergartenTests
{
    [Theory]
    // A working day and a Sunday fall in the week that starts on the Monday before them.
    [InlineData("2025-03-05", "2025-03-03")]
    [InlineData("2025-03-09", "2025-03-03")]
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
    [Fact]
    public void TheProfileContractAcceptsAWellFormedProfileAndRefusesARepeatedModule()
    {
        var good = JObject.Parse("""{"institutionType":"education_center","revision":3,"canManage":true,"modules":[{"key":"ec_children","fields":[{"key":"first_name","type":"text","required":true},{"key":"status","type":"text","options":[{"value":"a"},{"value":"b"}]}]}]}""");
        KindergartenContract.ValidateProfile(good);
        var bad = (JObject)good.DeepClone();
        ((JArray)bad["modules"]!).Add(good["modules"]![0]!.DeepClone());
        Assert.Throws<AlmanacContractException>(() => KindergartenContract.ValidateProfile(bad));
    }

    [Fact]
    public void FinanceAmountsAreCheckedAndSentInMinorUnits()
    {
        Assert.Equal(15000, CenterFinanceContract.Money("120.00", false) + CenterFinanceContract.Money("30.00", false));
        Assert.Equal(0, CenterFinanceContract.Money("0.00", true));
        Assert.Throws<AlmanacValueException>(() => CenterFinanceContract.Money("0.00", false));
        Assert.Throws<AlmanacValueException>(() => CenterFinanceContract.Money("12.5", true));
    }

    [Fact]
    public void TheShippedCatalogsHoldTheModulesThePagesOpen()
    {
        foreach (var (catalog, key) in new[] { (KindergartenService.Definitions, "children"), (KindergartenService.CenterDefinitions, "ec_children") })
        {
            var modules = catalog.OfType<JObject>().ToList();
            Assert.Contains(modules, module => module.Value<string>("key") == key);
            // Every reference field names a module of the same catalog, so its editor can load the choices.
            var keys = modules.Select(module => module.Value<string>("key")).ToHashSet();
            Assert.All(modules.SelectMany(module => module["fields"]!.OfType<JObject>()).Where(field => field.Value<string>("type") == "reference"), field => Assert.Contains(field.Value<string>("ref"), keys));
        }
    }
}
