/*
 * Checks that DesktopUpdate takes an update offer only when its version has four parts.
 */
using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

/// <summary>The update offer the host's answers carry.</summary>
public class DashboardTests
{
    [Fact]
    public async Task AnUpdateOfferNeedsTheFourPartVersionTheSilentUpdateTakes()
    {
        static JObject Offer(string version) => new()
        {
            ["version"] = version,
            ["installer"] = "https://updates.example/Almanac_Installer.exe",
            ["sha256"] = new string('a', 64)
        };

        // A three-part version is ignored, so Available stays incomplete until the four-part offer
        // completes it.
        DesktopUpdate.Offer(Offer("9.2.0"));
        Assert.False(DesktopUpdate.Available.IsCompleted);
        DesktopUpdate.Offer(Offer("9.2.0.0"));
        Assert.Equal(new Version(9, 2, 0, 0), (await DesktopUpdate.Available)!.Version);
    }
}
