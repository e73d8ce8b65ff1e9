using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

/// <summary>The dashboard's connection request and the update offer the host's answers carry.</summary>
public class DashboardTests
{
    [Fact]
    public void TheConnectionRequestPassesTheTransportsIdentityCheckForItsInstitution()
    {
        const string operation = "almanac.school.connection.request";
        var school = "6f9619ff-8b86-d011-b42d-00cf4fc964ff";
        var request = JObject.FromObject(DashboardPage.ConnectionRequest(school));

        AlmanacIdentityContract.ValidateRequest(operation, request);
        Assert.True(WriteRecovery.IsWrite(operation, request));
        // The write is reserved under the institution it asks to join.
        Assert.EndsWith($":{school}:school", WriteRecovery.Scope("ana", operation, request));
    }

    [Fact]
    public async Task AnUpdateOfferNeedsTheFourPartVersionTheSilentUpdateTakes()
    {
        static JObject Offer(string version) => new()
        {
            ["version"] = version,
            ["installer"] = "https://updates.example/Almanac_Installer.exe",
            ["sha256"] = new string('a', 64)
        };

        DesktopUpdate.Offer(Offer("9.2.0"));
        Assert.False(DesktopUpdate.Available.IsCompleted);
        DesktopUpdate.Offer(Offer("9.2.0.0"));
        Assert.Equal(new Version(9, 2, 0, 0), (await DesktopUpdate.Available)!.Version);
    }
}
