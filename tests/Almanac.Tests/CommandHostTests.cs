/*
 * Runs sign-in, school search, connection requests and support tickets through the client's own
 * code against the real command host started on a free loopback port. Each test instance starts
 * its own host and points the client's endpoint variable at it. Dispose restores the variable and
 * closes the host. The collection runs these tests one at a time because the variable is shared by
 * the whole process.
 */
using System.Net;
using System.Net.Sockets;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

/// <summary>Tests that point ALMANAC_COMMANDS_ENDPOINT at a host; they run alone, after the parallel ones.</summary>
[CollectionDefinition(Name, DisableParallelization = true)]
public sealed class CommandsEndpointCollection
{
    /// <summary>
    /// The same name links this definition to every test class that sets the endpoint variable.
    /// </summary>
    public const string Name = "Almanac commands endpoint";
}

/// <summary>Sign-in and the dashboard's jobs through 003's own code against the command host stand-in on a free loopback port.</summary>
[Collection(CommandsEndpointCollection.Name)]
public sealed class CommandHostTests : IDisposable
{
    /// <summary>
    /// The value found before the test is kept so that Dispose can put it back.
    /// </summary>
    readonly string? _endpoint = Environment.GetEnvironmentVariable(AlmanacApiClient.EndpointVariable);
    readonly HttpListener _host;

    /// <summary>
    /// xUnit builds a new instance per test, so each test gets a fresh host and port. State the
    /// host keeps, such as connection requests, starts anew for each test.
    /// </summary>
    public CommandHostTests()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var url = $"http://127.0.0.1:{port}/api/commands/";
        // The host loads its accounts from the users file copied into the test output directory.
        _host = AlmanacCommandHost.CommandHost.Start(url, Path.Combine(AppContext.BaseDirectory, AlmanacCommandHost.CommandHost.UsersFile));
        Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, url);
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, _endpoint);
        _host.Close();
    }

    [Fact]
    public async Task LoginGivesTheUserWithTheirSchoolsAndRefusesAWrongPassword()
    {
        var login = await new LoginService().LoginAsync("marija", "Almanac-7");

        Assert.True(login.Success, login.Message);
        Assert.Equal(7, login.User.ID);
        Assert.Equal("Петровска", login.User.Surname);
        // The user from the users file has exactly one school connection.
        var connection = Assert.Single(login.Connection);
        Assert.Equal("3f2b8c1e-5d4a-4e7b-9c61-2a8f0d7e4b13", connection.Company_ID);
        Assert.Equal(root.User_Role.Direktor, connection.Role);
        Assert.Equal("Штип", connection.Company.City);

        // With a wrong password LoginAsync returns Success false with this refusal's message after
        // clearing the saved sign-in in PasswordVault, which is Windows-only: the refusal is checked here.
        var refused = await Assert.ThrowsAsync<AlmanacApiException>(() => AlmanacApiClient.SendAsync("marija", "wrong", "user.me", new { }));
        Assert.Equal("invalid-credentials", refused.Code);
        Assert.Equal(DiagnosticPrivacy.RemoteInput, refused.Message);
    }

    [Fact]
    public async Task TheDashboardsConnectionRequestCompletesThroughTheWriteRecoveryJournal()
    {
        var user = (await new LoginService().LoginAsync("ilija", "Almanac-8")).User;
        // Single throws unless the search finds exactly one school. Search runs again later to see
        // the host's changed state.
        async Task<JObject> Search() => (JObject)(await AlmanacApiClient.SendAsync(user, "almanac.school.search", new { searchText = "рацин", type = "school" }))["items"]!.Single();
        var school = await Search();
        Assert.Equal("available", school.Value<string>("connectionStatus"));

        var answer = await AlmanacApiClient.SendAsync(user, "almanac.school.connection.request", DashboardPage.ConnectionRequest(school.Value<string>("guid")!));

        Assert.Equal("requested", answer.Value<string>("status"));
        // A completed write leaves nothing in the recovery journal for this user.
        Assert.Empty(WriteRecovery.ForUser(user.Username));
        Assert.Equal("requested", (await Search()).Value<string>("connectionStatus"));
        // The host refuses the same request again; the refusal releases the journal's reservation.
        var again = await Assert.ThrowsAsync<AlmanacApiException>(() =>
            AlmanacApiClient.SendAsync(user, "almanac.school.connection.request", DashboardPage.ConnectionRequest(school.Value<string>("guid")!)));
        Assert.Equal("connection-already-requested", again.Code);
        Assert.Empty(WriteRecovery.ForUser(user.Username));
    }

    [Fact]
    public async Task ASupportTicketCreatedFromTheDashboardIsListed()
    {
        var user = (await new LoginService().LoginAsync("marija", "Almanac-7")).User;
        var support = new AlmanacFeedbackService(user, null!, "almanac:main-user", "Тикети за поддршка", "Almanac / Dashboard");

        var id = await support.CreateAsync("Печатење", "Свидетелството не се печати.");

        // The new ticket is found by the id that CreateAsync returned.
        var ticket = Assert.Single(await support.ListAsync(), item => item.Id == id);
        Assert.Equal("Печатење", ticket.Title);
        Assert.Equal("Свидетелството не се печати.", ticket.LastMessage);
        // The ticket write leaves no pending entry in the recovery journal.
        Assert.Empty(WriteRecovery.ForUser(user.Username));
    }
}
