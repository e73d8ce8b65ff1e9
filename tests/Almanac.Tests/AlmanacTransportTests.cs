/*
 * Tests the command transport against a real HttpListener on a free loopback port. ExchangeAsync
 * points the client's endpoint variable at that port and starts the send. It then reads the
 * request the client posted and writes back the test's answer. It returns both so the test can
 * check what was sent and what came back. The other tests call DiagnosticPrivacy and
 * SecurityAuditService directly to check how error codes map to messages and how audit receipts
 * are required.
 */
using System.Net;
using System.Net.Sockets;
using System.Text;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Almanac.Tests;

/// <summary>
/// The command transport against a listener on 127.0.0.1 that answers as the host would, and the
/// checks the transport rests on.
/// </summary>
[Collection(CommandsEndpointCollection.Name)]
public class AlmanacTransportTests
{
    /// <summary>Answers one command with the envelope the host sends, after handing the request to the test.</summary>
    private static async Task<(JObject Request, Task<JObject> Result)> ExchangeAsync(Func<Task<JObject>> send, Func<JObject, JObject> answer)
    {
        // Listening on port 0 lets the OS pick a free port. The probe is then stopped so
        // HttpListener can bind that same port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        using var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/api/commands/");
        listener.Start();
        // The client reads its endpoint from this process-wide variable. The shared collection
        // keeps other tests from running while it is set, and the finally block clears it.
        Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, $"http://127.0.0.1:{port}/api/commands/");
        try
        {
            // The send is started but not awaited, so the request is already in flight when
            // GetContextAsync waits for it.
            var result = send();
            var context = await listener.GetContextAsync();
            using var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8);
            var request = JObject.Parse(await reader.ReadToEndAsync());
            var body = Encoding.UTF8.GetBytes(answer(request).ToString());
            context.Response.ContentType = "application/json";
            await context.Response.OutputStream.WriteAsync(body);
            context.Response.Close();
            // WhenAny waits up to ten seconds without throwing on timeout. A failure from the
            // client surfaces only when the caller awaits the returned task.
            await Task.WhenAny(result, Task.Delay(10000));
            return (request, result);
        }
        finally
        {
            Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, null);
        }
    }

    /// <summary>
    /// The answer takes its messageId and operation from the request, so it passes the client's
    /// matching checks. It also gets schema version 1 and a current timestamp; any of these already
    /// in the body are overwritten.
    /// </summary>
    private static JObject Reply(JObject request, JObject body)
    {
        body["schemaVersion"] = 1;
        body["messageId"] = request["messageId"]!.DeepClone();
        body["operation"] = request["operation"]!.DeepClone();
        body["sentAtUtc"] = DateTimeOffset.UtcNow.ToString("O");
        return body;
    }

    static readonly JObject School = new() { ["guid"] = "6f9619ff-8b86-d011-b42d-00cf4fc964ff" };

    [Fact]
    public async Task SendBuildsTheCommandEnvelopeAndReturnsTheCompletedData()
    {
        var id = Guid.NewGuid();
        // The anonymous object with page 2 should arrive as the request's data field.
        var (request, result) = await ExchangeAsync(
            () => AlmanacApiClient.SendAsync("ana", "secret", "almanac.schools", new { page = 2 }, id),
            sent => Reply(sent, new JObject { ["status"] = "completed", ["data"] = new JObject { ["items"] = new JArray(School) } }));

        Assert.Equal(new JArray(School), (await result)["items"]);
        Assert.Equal(1, request.Value<int>("schemaVersion"));
        Assert.Equal(id.ToString("D"), request.Value<string>("messageId"));
        Assert.Equal("almanac.schools", request.Value<string>("operation"));
        // The request identifies the client as appId "almanac", with a GUID session id and
        // conversation turn 1.
        Assert.Equal("almanac", request["client"]!.Value<string>("appId"));
        Assert.True(Guid.TryParse(request["client"]!.Value<string>("clientSessionId"), out _));
        Assert.Equal(1, request["conversation"]!.Value<int>("turn"));
        Assert.Equal(2, request["data"]!.Value<int>("page"));
        Assert.Equal("ana", request["authentication"]!.Value<string>("username"));
        Assert.Equal("secret", request["authentication"]!.Value<string>("password"));
        // googleToken must be sent as an explicit JSON null, not left out.
        Assert.Equal(JTokenType.Null, request["authentication"]!["googleToken"]!.Type);
        var sent = DateTimeOffset.Parse(request.Value<string>("sentAtUtc")!);
        // The request's expiry is exactly two minutes after its send time.
        Assert.Equal(TimeSpan.FromMinutes(2), DateTimeOffset.Parse(request.Value<string>("expiresAtUtc")!) - sent);
    }

    /// <summary>
    /// center-room-required has its own Macedonian text, while the other codes map to category
    /// messages. server-busy maps to a different message when the rooty flag is set.
    /// </summary>
    [Theory]
    [InlineData("center-room-required", false, "Пред резервирање место потврдете просторија во Календар → Ресурсни резервации за денот.")]
    [InlineData("access-limit", false, DiagnosticPrivacy.RemoteAccess)]
    [InlineData("invalid-date", false, DiagnosticPrivacy.RemoteInput)]
    [InlineData("server-busy", false, DiagnosticPrivacy.RemoteError)]
    [InlineData("server-busy", true, DiagnosticPrivacy.RootyError)]
    public void RemoteFailureMapsTheCodeToAShownMessage(string code, bool rooty, string message)
    {
        // The true passed as the second argument comes back as Uncertain.
        var error = DiagnosticPrivacy.RemoteFailure(code, true, rooty);
        Assert.Equal(code, error.Code);
        Assert.Equal(message, error.Message);
        Assert.True(error.Uncertain);
    }

    [Fact]
    public void AnUnsafeCodeCollapsesToTheGenericError()
    {
        // A code containing spaces and a semicolon is replaced by api-error. An 81-letter code is
        // replaced as well, so length is checked as well as characters.
        var error = DiagnosticPrivacy.RemoteFailure("access-denied; DROP TABLE");
        Assert.Equal("api-error", error.Code);
        Assert.Equal(DiagnosticPrivacy.RemoteError, error.Message);
        Assert.Equal("api-error", DiagnosticPrivacy.RemoteFailure(new string('a', 81)).Code);
    }

    /// <summary>
    /// The receipt's messageId is what ties it to one message. The other fields only make it well
    /// formed.
    /// </summary>
    private static JObject Receipt(Guid message) => new()
    {
        ["version"] = 1,
        ["eventId"] = 41,
        ["messageId"] = message.ToString("D"),
        ["correlation"] = Guid.NewGuid().ToString("D"),
        ["source"] = "server",
        ["phase"] = "completed"
    };

    [Fact]
    public void AScopedAnswerNeedsTheReceiptOfItsOwnMessage()
    {
        var message = Guid.NewGuid();
        var request = new JObject { ["action"] = "list" };
        var result = new JObject { ["items"] = new JArray(), ["_audit"] = Receipt(message) };
        // For the scoped operation almanac.access, a receipt for this same message passes.
        SecurityAuditService.RequireReceipt("almanac.access", request, result, message, false);
        // The receipt is checked and then taken away from what callers see.
        Assert.Null(result["_audit"]);

        var other = new JObject { ["_audit"] = Receipt(Guid.NewGuid()) };
        // A receipt for another message is refused, and the last argument true comes back as
        // Uncertain.
        var error = Assert.Throws<AlmanacContractException>(() =>
            SecurityAuditService.RequireReceipt("almanac.access", request, other, message, true));
        Assert.True(error.Uncertain);
        // A result with no receipt at all is also refused for a scoped operation.
        Assert.Throws<AlmanacContractException>(() =>
            SecurityAuditService.RequireReceipt("almanac.access", request, new JObject(), message, false));
        // Unscoped operations and an invitation inbox need no receipt.
        SecurityAuditService.RequireReceipt("almanac.schools", request, new JObject(), message, false);
        // An inbox action on almanac.invitations needs no receipt even though other actions may.
        SecurityAuditService.RequireReceipt("almanac.invitations", new JObject { ["action"] = "inbox" }, new JObject(), message, false);
    }
}
