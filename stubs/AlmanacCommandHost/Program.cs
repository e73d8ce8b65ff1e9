// Stand-in for Almanac's JSON command host, which is not part of the project and cannot be had.
// A console program that listens (HttpListener) on the loopback URL given on its command line and
// answers each command envelope AlmanacApiClient posts: schemaVersion 1, the messageId and operation
// echoed, sentAtUtc, and status "completed" with data or "failed" with error.code. Users and their
// schools come from AlmanacCommandHost.users.json beside it; what requests change is kept in
// memory. It serves sign-in and the dashboard: user.me, user.update, almanac.schools,
// almanac.school.search, almanac.school.connection.request, the write-recovery journal and the support
// tickets sent through root.data (310, 311, 312, 313). Any other operation fails with
// "unknown-operation". Start: dotnet run --project stubs/AlmanacCommandHost -- http://127.0.0.1:5080/api/commands/
using System.Net;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace AlmanacCommandHost;

public static class Program
{
    public static void Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.Error.WriteLine("usage: AlmanacCommandHost <http://127.0.0.1:PORT/api/commands/>");
            Environment.Exit(2);
        }
        using var listener = CommandHost.Start(args[0], Path.Combine(AppContext.BaseDirectory, CommandHost.UsersFile));
        Console.WriteLine("Almanac command host on " + listener.Prefixes.First());
        Thread.Sleep(Timeout.Infinite);
    }
}

/// <summary>A refused command: its code goes back as error.code.</summary>
sealed class Refusal(string code) : Exception(code)
{
    public string Code { get; } = code;
}

public sealed class CommandHost
{
    public const string UsersFile = "AlmanacCommandHost.users.json";
    readonly JsonArray _users;
    readonly JsonArray _schools;
    readonly Dictionary<int, JsonObject> _journals = [];
    readonly HashSet<string> _done = [];
    readonly List<(int UserId, string Guid)> _requests = [];
    readonly List<JsonObject> _tickets = [];
    readonly Dictionary<long, List<JsonObject>> _messages = [];
    long _lastMessage;

    CommandHost(string usersFile)
    {
        var file = JsonNode.Parse(File.ReadAllText(usersFile))!.AsObject();
        _users = file["users"]!.AsArray();
        _schools = file["schools"]!.AsArray();
    }

    /// <summary>Starts listening on the prefix and answers until the listener is closed.</summary>
    public static HttpListener Start(string prefix, string usersFile)
    {
        var host = new CommandHost(usersFile);
        var listener = new HttpListener();
        listener.Prefixes.Add(prefix.EndsWith('/') ? prefix : prefix + "/");
        listener.Start();
        _ = Task.Run(async () =>
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await listener.GetContextAsync(); }
                catch (Exception ex) when (ex is HttpListenerException or ObjectDisposedException) { return; }
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                {
                    var body = Encoding.UTF8.GetBytes(host.Answer(await reader.ReadToEndAsync()));
                    context.Response.ContentType = "application/json; charset=utf-8";
                    await context.Response.OutputStream.WriteAsync(body);
                }
                context.Response.Close();
            }
        });
        return listener;
    }

    static string? Text(JsonNode? node, string key) =>
        node is JsonObject o && o[key] is JsonValue v && v.TryGetValue<string>(out var s) ? s : null;

    static long? Number(JsonNode? node, string key) =>
        node is JsonObject o && o[key] is JsonValue v && v.TryGetValue<long>(out var n) ? n : null;

    static bool SameGuid(string? left, string? right) =>
        Guid.TryParse(left, out var l) && Guid.TryParse(right, out var r) && l == r;

    static string Now => DateTimeOffset.UtcNow.ToString("O");

    string Answer(string body)
    {
        JsonObject envelope;
        try { envelope = JsonNode.Parse(body) as JsonObject ?? new JsonObject(); }
        catch (JsonException) { envelope = new JsonObject(); }
        var operation = Text(envelope, "operation");
        var reply = new JsonObject
        {
            ["schemaVersion"] = 1,
            ["messageId"] = Text(envelope, "messageId"),
            ["operation"] = operation,
            ["sentAtUtc"] = Now
        };
        try
        {
            if (Number(envelope, "schemaVersion") != 1 || !Guid.TryParse(Text(envelope, "messageId"), out _) || operation is null)
                throw new Refusal("invalid-envelope");
            var user = SignIn(envelope["authentication"]);
            var data = envelope["data"] as JsonObject ?? new JsonObject();
            reply["data"] = Run(user, operation, data, Text(data, "requestId") ?? Text(envelope, "messageId")!);
            reply["status"] = "completed";
        }
        catch (Exception ex)
        {
            // A request the host cannot read fails as "invalid-request"; the host keeps answering.
            reply["status"] = "failed";
            reply["error"] = new JsonObject { ["code"] = ex is Refusal refusal ? refusal.Code : "invalid-request" };
        }
        return reply.ToJsonString(new JsonSerializerOptions { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping });
    }

    /// <summary>The user whose username (any case) and password the envelope carries.</summary>
    JsonObject SignIn(JsonNode? authentication) =>
        _users.OfType<JsonObject>().FirstOrDefault(user =>
            string.Equals(Text(user, "username"), Text(authentication, "username"), StringComparison.OrdinalIgnoreCase) &&
            Text(authentication, "password") is { } password && Text(user, "password") == password)
        ?? throw new Refusal("invalid-credentials");

    JsonObject Run(JsonObject user, string operation, JsonObject data, string requestId)
    {
        var userId = (int)Number(user, "userId")!;
        switch (operation)
        {
            case "user.me":
                return Profile(user);
            case "user.update":
                foreach (var key in new[] { "name", "surname", "email", "phone", "address", "city", "country" })
                    if (Text(data, key) is { } value) user[key] = value;
                if (Number(data, "languageId") is { } language) user["languageId"] = language;
                _done.Add(requestId);
                return Profile(user);
            case "almanac.schools":
                return new JsonObject
                {
                    ["items"] = new JsonArray(user["schools"]!.AsArray().OfType<JsonObject>()
                        .Select(link => School(Text(link, "guid")) is { } school ? Item(school, link) : null)
                        .Where(item => item is not null).ToArray())
                };
            case "almanac.school.search":
                var search = Text(data, "searchText")?.Trim() ?? "";
                var type = Text(data, "type") ?? "school";
                return new JsonObject
                {
                    ["items"] = new JsonArray(_schools.OfType<JsonObject>()
                        .Where(school => (Text(school, "institutionType") ?? "school") == type &&
                            new[] { "shortName", "wholeName", "city" }.Any(key => Text(school, key)?.Contains(search, StringComparison.OrdinalIgnoreCase) == true))
                        .Select(school => new JsonObject
                        {
                            ["guid"] = Text(school, "guid"),
                            ["shortName"] = Text(school, "shortName"),
                            ["city"] = Text(school, "city"),
                            ["connectionStatus"] = Status(user, Text(school, "guid"))
                        }).ToArray())
                };
            case "almanac.school.connection.request":
                var guid = Text(data, "companyGuid");
                if (School(guid) is null) throw new Refusal("school-not-found");
                var status = Status(user, guid);
                if (status != "available") throw new Refusal(status == "connected" ? "connection-exists" : "connection-already-requested");
                _requests.Add((userId, guid!));
                _done.Add(requestId);
                return new JsonObject { ["companyGuid"] = guid, ["status"] = "requested" };
            case "almanac.write-recovery":
                return Journal(userId, data);
            case "root.data":
                return Tickets(user, userId, data["request"] as JsonObject ?? throw new Refusal("invalid-request"), requestId);
            default:
                throw new Refusal("unknown-operation");
        }
    }

    static JsonObject Profile(JsonObject user)
    {
        var profile = new JsonObject();
        foreach (var key in new[] { "userId", "username", "name", "surname", "email", "phone", "address", "city", "country", "pid", "languageId", "profilePicture" })
            profile[key] = user[key]?.DeepClone();
        return profile;
    }

    JsonObject? School(string? guid) => _schools.OfType<JsonObject>().FirstOrDefault(school => SameGuid(Text(school, "guid"), guid));

    static JsonNode Item(JsonObject school, JsonObject link)
    {
        var item = school.DeepClone().AsObject();
        item["role"] = link["role"]?.DeepClone();
        return item;
    }

    /// <summary>How the user stands to a school: connected, requested (pending) or available.</summary>
    string Status(JsonObject user, string? guid) =>
        user["schools"]!.AsArray().Any(link => SameGuid(Text(link, "guid"), guid)) ? "connected" :
        _requests.Any(request => request.UserId == (int)Number(user, "userId")! && SameGuid(request.Guid, guid)) ? "requested" : "available";

    /// <summary>
    /// The user's write-recovery journal (server scope to entry, as WriteRecovery sends them). A scope
    /// holds one request; another reserve on it is a conflict.
    /// An anchor completes only for a write this host did; finish and abandon release a held lease.
    /// </summary>
    JsonObject Journal(int userId, JsonObject data)
    {
        if (!_journals.TryGetValue(userId, out var journal)) _journals[userId] = journal = new JsonObject();
        var answer = new JsonObject();
        var scope = Text(data, "scope") ?? "";
        var held = journal[scope] as JsonObject;
        bool Holds() => held is not null && Text(held, "Lease") == Text(data, "lease") && Text(held, "RequestId") == Text(data, "requestId");
        switch (Text(data, "action"))
        {
            case "list":
                break;
            case "import":
                foreach (var (key, value) in data["entries"] as JsonObject ?? throw new Refusal("write-recovery-invalid"))
                    if (journal[key] is null && value is JsonObject) journal[key] = value.DeepClone();
                break;
            case "reserve":
                var entry = data["entry"] as JsonObject;
                if (scope == "" || Text(entry, "RequestId") is null || Text(entry, "Hash") is null || Text(entry, "Lease") is null)
                    throw new Refusal("write-recovery-invalid");
                if (held is not null) throw new Refusal("write-recovery-conflict");
                journal[scope] = entry!.DeepClone();
                answer["reserved"] = entry.DeepClone();
                break;
            case "complete" or "confirm":
                var completed = Holds() && _done.Contains(Text(data, "requestId")!);
                if (completed) journal.Remove(scope);
                answer["completed"] = completed;
                break;
            case "finish" or "abandon":
                if (Holds()) journal.Remove(scope);
                break;
            default:
                throw new Refusal("unknown-action");
        }
        answer["recoveryVersion"] = 1;
        answer["entries"] = journal.DeepClone();
        return answer;
    }

    /// <summary>Support tickets (root.data): create 310, list 311, get 312, reply 313; a user sees their own.</summary>
    JsonObject Tickets(JsonObject user, int userId, JsonObject request, string requestId)
    {
        var answer = new JsonObject { ["Success"] = true };
        var input = request["Feedback_Ticket"] as JsonObject;
        JsonObject Own(long? id) => _tickets.FirstOrDefault(ticket => Number(ticket, "id") == id && Number(ticket, "user_id") == userId)
            ?? throw new Refusal("feedback-not-found");
        switch (Number(request, "Operation_Type"))
        {
            case 310:
                var scope = Text(input, "CompanyGuid");
                if (scope != $"user:{userId}" && !user["schools"]!.AsArray().Any(link => SameGuid(Text(link, "guid"), scope)))
                    throw new Refusal("feedback-access-denied");
                var created = Now;
                var ticket = new JsonObject
                {
                    ["id"] = (long)_tickets.Count + 1, ["user_id"] = (long)userId, ["title"] = Text(input, "Title")!.Trim(),
                    ["status"] = "open", ["priority"] = Text(input, "Priority"),
                    ["created_at"] = created, ["updated_at"] = created, ["company_guid"] = scope,
                    ["company_name"] = Text(input, "CompanyName"), ["context_key"] = Text(input, "ContextKey"),
                    ["context_title"] = Text(input, "ContextTitle"), ["context_route"] = Text(input, "ContextRoute"),
                    ["sender_username"] = Text(user, "username"), ["sender_display_name"] = Text(input, "SenderDisplayName"),
                    ["sender_snapshot"] = input!["SenderSnapshot"]?.DeepClone(), ["system_snapshot"] = input["SystemSnapshot"]?.DeepClone(),
                    ["form_snapshot"] = input["FormSnapshot"]?.DeepClone(), ["last_message"] = ""
                };
                _tickets.Add(ticket);
                _messages[_tickets.Count] = [];
                if (!string.IsNullOrWhiteSpace(Text(input, "Description"))) Message(user, ticket, Text(input, "Description")!);
                answer["ticket"] = ticket.DeepClone();
                break;
            case 311:
                var filter = request["Feedback_Filter"] as JsonObject;
                answer["tickets"] = new JsonArray(_tickets
                    .Where(ticket => Number(ticket, "user_id") == userId &&
                        (Text(filter, "CompanyGuid") is not { } company || Text(ticket, "company_guid") == company || SameGuid(Text(ticket, "company_guid"), company)) &&
                        (Text(filter, "ContextKey") is not { } context || Text(ticket, "context_key") == context))
                    .OrderByDescending(ticket => Text(ticket, "updated_at")).ThenByDescending(ticket => Number(ticket, "id"))
                    .Take((int)Math.Clamp(Number(filter, "Limit") ?? 100, 1, 100))
                    .Select(ticket => ticket.DeepClone()).ToArray());
                break;
            case 312:
                var found = Own(Number(input, "TicketId"));
                answer["ticket"] = found.DeepClone();
                answer["messages"] = new JsonArray(_messages[Number(found, "id")!.Value].Select(message => message.DeepClone()).ToArray());
                break;
            case 313:
                var reply = request["Feedback_Message"] as JsonObject;
                Message(user, Own(Number(reply, "TicketId")), Text(reply, "Description") ?? "");
                break;
            default:
                throw new Refusal("unknown-operation");
        }
        if (Number(request, "Operation_Type") is not (311 or 312)) _done.Add(requestId);
        return answer;
    }

    void Message(JsonObject user, JsonObject ticket, string body)
    {
        var message = new JsonObject
        {
            ["id"] = ++_lastMessage, ["author_user_id"] = Number(user, "userId"), ["author_username"] = Text(user, "username"),
            ["author_display_name"] = $"{Text(user, "name")} {Text(user, "surname")}".Trim(), ["author_type"] = "user",
            ["body"] = body, ["created_at"] = Now, ["read_at"] = null, ["action_suggestions"] = new JsonArray()
        };
        _messages[Number(ticket, "id")!.Value].Add(message);
        ticket["last_message"] = body;
        ticket["updated_at"] = Text(message, "created_at");
    }
}
