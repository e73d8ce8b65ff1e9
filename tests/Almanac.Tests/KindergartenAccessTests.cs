/*
 * Exercises the desktop access policy that gates kindergarten and education-centre requests, then
 * drives one admission save from the workspace's application editor against a local HTTP listener.
 * The save test builds the service, page and editor by reflection without running the page's
 * constructor. It points the commands endpoint variable at the listener and answers each command
 * until the save task ends, keeping the kindergarten request the listener refuses. Because it
 * changes a process-wide environment variable, the class joins the commands-endpoint collection,
 * and xUnit never runs tests of one collection in parallel.
 */
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using Almanac;
using Newtonsoft.Json.Linq;
using root;
using Xunit;

namespace Almanac.Tests;

/// <summary>
/// The access check every kindergarten and centre request passes before it is sent; the admission
/// save points ALMANAC_COMMANDS_ENDPOINT at a listener, so the class runs with the endpoint tests.
/// </summary>
[Collection(CommandsEndpointCollection.Name)]
public class KindergartenAccessTests
{
    /// <summary>
    /// Profile flags passed as the third argument of RequireKindergarten. The finance read passes
    /// and the unlisted admission action is refused against a profile that may both manage and
    /// prepare admissions, so the refusal comes from the action and not from a missing permission.
    /// </summary>
    static readonly JObject Managing = new() { ["canManage"] = true, ["canPrepareAdmissions"] = true };

    [Fact]
    public void AProfileReadAndAFinanceReadPassAndAnUnlistedActionIsRefused()
    {
        // The institution profile, the first request of every workspace.
        DesktopAccessPolicy.RequireKindergarten(User_Role.Owner, new JObject { ["action"] = "profile" }, null!);
        // A centre finance read, checked against the finance contract's reads.
        DesktopAccessPolicy.RequireKindergarten(User_Role.Owner, new JObject
        {
            ["companyGuid"] = "3f2504e0-4f89-11d3-9a0c-0305e82c3301", ["action"] = "center_finance_options",
            ["expectedActorUserId"] = 7, ["expectedActorRole"] = (int)User_Role.Owner,
        }, Managing);
        // An admission action the policy does not list.
        Assert.Throws<DesktopAccessException>(() => DesktopAccessPolicy.RequireKindergarten(User_Role.Owner,
            new JObject { ["action"] = "admission_child", ["childId"] = "5" }, Managing));
    }

    [Fact]
    public void ATeacherMayReadComplaints()
    {
        // A teacher passes the complaint page read and a parent is refused for the identical
        // request, so this rule depends on the role and not only on the action; a null profile is
        // enough for this action.
        DesktopAccessPolicy.RequireKindergarten(User_Role.Teacher, new JObject { ["action"] = "complaint_page", ["page"] = 0 }, null!);
        Assert.Throws<DesktopAccessException>(() => DesktopAccessPolicy.RequireKindergarten(User_Role.Parent, new JObject { ["action"] = "complaint_page", ["page"] = 0 }, null!));
    }

    [Fact]
    public async Task TheEditorsApplicationSaveSendsAdmissionSaveWithItsParentEnrollmentAndRequestId()
    {
        // A director of an education centre whose profile lets it prepare admissions, as the
        // workspace holds it after opening the institution.
        var service = new KindergartenService(new User { ID = 7, Username = "kindergarten-admissions", Password = "secret" },
            new User_Connection { Company_ID = "3f2504e0-4f89-11d3-9a0c-0305e82c3301", Role = User_Role.Direktor });
        // Seeds the private contract profile as the workspace holds it after opening an
        // institution: an education centre that may manage and prepare admissions, with no
        // modules.
        Set(service, "_contractProfile", JObject.Parse("""{"institutionType":"education_center","revision":1,"canManage":true,"canPrepareAdmissions":true,"educationCenterVersion":1,"centerAdmissionVersion":1,"modules":[]}"""));
        // The read time is recorded as now, in the Stopwatch tick units that GetTimestamp returns.
        Set(service, "_profileReadAt", System.Diagnostics.Stopwatch.GetTimestamp());
        // GetUninitializedObject runs no constructor, so the page holds nothing but the service
        // field set next.
        var page = (NativeWorkspacePage)RuntimeHelpers.GetUninitializedObject(typeof(NativeWorkspacePage));
        Set(page, "_service", service);
        // The application editor of a new record under an enrolment, with the guardian the search applied.
        var editorType = typeof(NativeWorkspacePage).GetNestedType("AdmissionEditor", BindingFlags.NonPublic)!;
        // GetField without binding flags finds only public instance fields, so every name in the
        // list below must be a public field of the editor.
        var editor = Activator.CreateInstance(editorType)!;
        // The parent's id 12 and enrollment id 40 are expected back as parentId and enrollmentId
        // in the request the host receives.
        foreach (var (name, value) in new (string, object?)[] { ("page", page), ("kind", "application"), ("values", new JObject()), ("choices", new JArray()),
            ("guardianId", "31"), ("guardianChildId", "5"), ("parent", new JObject { ["id"] = 12, ["enrollmentId"] = 40 }) })
            editorType.GetField(name)!.SetValue(editor, value);
        // Form values handed to SaveAsync; the _requestId entry must leave the fields and become
        // the request's requestId, as the last assertions check.
        var fields = new JObject { ["child_id"] = "5", ["first_name"] = "Ана", ["end_date"] = "2026-06-30", ["service"] = "Образовни услуги", ["_requestId"] = "0f8fad5b-d9cb-469f-a165-70867728950e" };

        // A host that keeps the write-recovery journal and refuses the admission after reading it.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        // Binding port 0 lets the operating system choose a free loopback port; the probe is
        // stopped at once so that HttpListener can take that port in its prefix.
        probe.Start();
        // HttpListener prefixes must end with a slash.
        var url = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/api/commands/";
        probe.Stop();
        using var host = new HttpListener();
        host.Prefixes.Add(url);
        host.Start();
        // The previous endpoint is kept so the finally block can restore it; restoring null
        // removes the variable again.
        var endpoint = Environment.GetEnvironmentVariable(AlmanacApiClient.EndpointVariable);
        Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, url);
        JObject? sent = null;
        try
        {
            // Invoke hands back the save's Task, and the loop below serves the HTTP requests that
            // task makes.
            var save = (Task)editorType.GetMethod("SaveAsync", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(editor, [fields])!;
            while (!save.IsCompleted)
            {
                var next = host.GetContextAsync();
                // Each pass waits for the next request, the end of the save or ten seconds; if
                // anything but a request comes first, the loop stops.
                if (await Task.WhenAny(next, save, Task.Delay(10000)) != next) break;
                var context = await next;
                using var reader = new StreamReader(context.Request.InputStream);
                var request = JObject.Parse(await reader.ReadToEndAsync());
                var data = (JObject)request["data"]!;
                // Every reply echoes messageId and operation and is stamped with an ISO 8601 send
                // time.
                var answer = new JObject { ["schemaVersion"] = 1, ["messageId"] = request["messageId"], ["operation"] = request["operation"], ["sentAtUtc"] = DateTimeOffset.UtcNow.ToString("O") };
                // The kindergarten command is recorded and refused with access-denied. Any other
                // operation, the write-recovery journal, completes with no entries, its reserved
                // entry echoed and replay false, so the save carries on to the kindergarten
                // request.
                if (request.Value<string>("operation") == "almanac.kindergarten") { sent = data; answer["status"] = "failed"; answer["error"] = new JObject { ["code"] = "access-denied" }; }
                else { answer["status"] = "completed"; answer["data"] = new JObject { ["recoveryVersion"] = 1, ["entries"] = new JObject(), ["reserved"] = data["entry"], ["replay"] = false }; }
                var body = Encoding.UTF8.GetBytes(answer.ToString());
                await context.Response.OutputStream.WriteAsync(body);
                context.Response.Close();
            }
            // The host's refusal reaches the caller as an AlmanacApiException that carries the
            // host's error code.
            Assert.Equal("access-denied", (await Assert.ThrowsAsync<AlmanacApiException>(() => save)).Code);
        }
        finally
        {
            Environment.SetEnvironmentVariable(AlmanacApiClient.EndpointVariable, endpoint);
        }

        // A non-null request shows that the admission actually went to the host, so the refusal
        // came from there and not from the local access check.
        Assert.NotNull(sent);
        // The request carries admission_save with the editor's kind, the parent's ids, the request
        // id taken from the form values, and the guardian id added to the fields.
        Assert.Equal("admission_save", sent.Value<string>("action"));
        Assert.Equal("application", sent.Value<string>("kind"));
        Assert.Equal(12, sent.Value<long>("parentId"));
        Assert.Equal(40, sent.Value<long>("enrollmentId"));
        Assert.Equal("0f8fad5b-d9cb-469f-a165-70867728950e", sent.Value<string>("requestId"));
        Assert.Equal("31", sent["fields"]!.Value<string>("guardian_id"));
        // The _requestId entry is removed from fields once it has been copied to requestId.
        Assert.Null(sent["fields"]!["_requestId"]);
    }

    /// <summary>
    /// Writes a private instance field by name; a misspelt name makes GetField return null, and the
    /// null-forgiving call then throws and fails the test.
    /// </summary>
    static void Set(object target, string field, object value) =>
        target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(target, value);
}
