/*
 * Sends one assistant request to the remote service for a signed-in user and returns the validated
 * result object. Each call first checks role and profile permissions. It then wraps the message
 * history in a versioned envelope that carries a per-instance session and conversation id and a
 * rising turn number. It checks both the envelope status and the result's shape before recording
 * release information.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

internal sealed class NativeRootyService
{
    readonly User _user;
    readonly string _company;
    readonly User_Role _role;
    readonly JObject _profile;
    readonly Guid _conversation = Guid.NewGuid();
    readonly Guid _session = Guid.NewGuid();
    int _turn;
    /// <summary>
    /// Shared by every instance, with redirects disabled and a 75-second timeout.
    /// </summary>
    static readonly HttpClient Http = new(new HttpClientHandler { AllowAutoRedirect = false }) { Timeout = TimeSpan.FromSeconds(75) };

    public NativeRootyService(User user, string companyGuid, User_Role role, JObject profile)
    {
        _user = user; _company = companyGuid; _role = role; _profile = profile;
    }

    internal async Task<JObject> SendAsync(string action, string language, JArray messages)
    {
        DesktopAccessPolicy.Require(_role, "rooty");
        // Only profiles that can manage and are education centers may proceed.
        if ((_profile.Value<bool?>("canManage") != true || _profile.Value<string>("institutionType") != "education_center")) throw new DesktopAccessException();
        InstitutionId.Read(_company);
        // Only ask actions are audited, and the audit is completed only after a fully validated
        // response.
        await using var audit = action == "ask" ? await ClientAuditAction.BeginAsync(_user, _company, _role, "rooty", "rooty") : null;
        var requestIdentifier = Guid.NewGuid();
        // The turn number goes up before sending, so a failed request still uses up a turn.
        object request = new { contractVersion = 1, requestId = requestIdentifier, authentication = AlmanacApiClient.Authentication(_user.Username, _user.Password), client = new { platform = "almanac", appVersion = DesktopRelease.AppVersion, session = _session }, conversation = new { conversationId = _conversation, turn = ++_turn }, capability = "almanac.rooty", sentAtUtc = AlmanacValues.UtcNow, payload = new { action, companyGuid = _company, language, messages } };
        using var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
        using var response = await Http.PostAsync("https://service.example/api.php", content);
        var envelope = AlmanacContract.ParseEnvelope(await response.Content.ReadAsStringAsync(), requestIdentifier, "almanac.rooty", false, false);
        // Codes the contract marks as unsupported raise a version-mismatch message; other failures
        // go through DiagnosticPrivacy.
        if (!response.IsSuccessStatusCode || envelope.Value<string>("status") != "completed") { var code = envelope["error"]?.Value<string>("code") ?? "rooty-error"; throw AlmanacContract.Unsupported(code) ? new AlmanacContractException("Оваа функција не е достапна со тековните верзии на клиентот и серверот. Потребно е усогласување.", false) : DiagnosticPrivacy.RemoteFailure(code, false, true); }
        var result = AlmanacContract.Result(envelope, false);
        // status must return a boolean available and ask a string answer; other actions are not
        // shape-checked.
        if ((action == "status" && result["available"]?.Type != JTokenType.Boolean) || (action == "ask" && result["answer"]?.Type != JTokenType.String)) throw new AlmanacContractException("Серверскиот одговор не е компатибилен со оваа верзија на апликацијата. Освежете или побарајте усогласување на верзиите.", false);
        DesktopRelease.Observe(true, new JObject { ["companyGuid"] = _company }, envelope, result);
        if (audit != null) await audit.CompleteAsync();
        return result;
    }
}
