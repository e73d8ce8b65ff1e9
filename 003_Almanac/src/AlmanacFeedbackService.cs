/*
 * Wraps feedback-ticket operations for one user and turns the JSON replies into FeedbackTicket,
 * FeedbackTicketDetail and FeedbackMessage objects. The constructor fixes a scope id that the
 * create, list and unread checks use as the company filter. That id is the school's Company_ID, or
 * a per-user string when no school is given. Each public call builds a root.Data_In with a single
 * operation type and passes it to SendAsync. SendAsync copies only the non-null ticket, filter and
 * message parts into an envelope and throws unless the reply reports success. MarkReadAsync takes
 * the messages returned by GetAsync and updates their ReadAt in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    public sealed class AlmanacFeedbackService
    {
        internal const string PersonalContextKey = "almanac:main-user";
        private readonly root.User _user;
        private readonly root.User_Connection _school;
        private readonly string _scopeId;
        private readonly string _contextKey;
        private readonly string _contextTitle;
        private readonly string _contextRoute;
        /// <summary>
        /// Builds the personal scope id; for example, user 42 gives "user:42". Invariant formatting
        /// keeps the digits independent of the current culture.
        /// </summary>
        internal static string PersonalScope(int userId) => FormattableString.Invariant($"user:{userId}");

        /// <summary>
        /// A static constructor, so EnsureRegistered runs once per process, before the first
        /// instance is created or any static member is used.
        /// </summary>
        static AlmanacFeedbackService() => root.FeedbackReadReceiptText.EnsureRegistered();

        public AlmanacFeedbackService(
            root.User user,
            root.User_Connection school,
            string contextKey,
            string contextTitle,
            string contextRoute)
        {
            // Only user is required. A null school switches the service to personal scope, which
            // affects both the scope id and the company name sent on create.
            _user = user ?? throw new ArgumentNullException(nameof(user));
            _school = school;
            _scopeId = school is null ? PersonalScope(user.ID) : school.Company_ID;
            _contextKey = contextKey;
            _contextTitle = contextTitle;
            _contextRoute = contextRoute;
        }

        public async Task<long> CreateAsync(
            string title,
            string description,
            IReadOnlyDictionary<string, object> formSnapshot = null,
            string category = "feedback",
            string priority = "normal")
        {
            // Without a school, the company name falls back to the username and the role passed to
            // the sender snapshot is 0. The display name is trimmed, so a missing surname leaves
            // no trailing space.
            root.Data_In request = new(_user, root.Operation_Type.Feedback_Ticket_Create)
            {
                Feedback_Ticket = new()
                {
                    Title = title,
                    Description = description,
                    Category = category,
                    Priority = priority,
                    SourceApp = "Almanac",
                    AppVersion = typeof(App).Assembly.GetName().Version?.ToString(),
                    ContextKey = _contextKey,
                    ContextTitle = _contextTitle,
                    ContextRoute = _contextRoute,
                    CompanyGuid = _scopeId,
                    CompanyName = _school is null ? _user.Username : _school.Short_Name,
                    SenderUsername = _user.Username,
                    SenderDisplayName = $"{_user.Name} {_user.Surname}".Trim(),
                    SenderSnapshot = DiagnosticPrivacy.FeedbackSender(
                        _school is null ? default : (int)_school.Role,
                        _user.Language_ID.GetValueOrDefault()),
                    SystemSnapshot = DiagnosticPrivacy.FeedbackSystem(),
                    FormSnapshot = BuildFormSnapshot(formSnapshot)
                }
            };
            root.Data_Out response = await SendAsync(request);
            // Accepts only a positive ticket id. A missing ticket, a missing id, or an id of 0 or
            // less all become the same remote failure that a failed send produces.
            return response.Ticket?.Value<long?>("id") is > 0 and var id
                ? id
                : throw DiagnosticPrivacy.RemoteFailure("feedback-error");
        }

        public async Task<IReadOnlyList<FeedbackTicket>> ListAsync(bool contextOnly = false)
        {
            // ContextKey narrows the list to this context when contextOnly is set, and always in
            // personal scope. With a school and contextOnly false, all of the company's tickets
            // are listed, capped at 100.
            root.Feedback_Filter_Data_In filter = new()
            {
                ContextKey = contextOnly || _school is null ? _contextKey : null,
                CompanyGuid = _scopeId,
                Limit = 100
            };
            root.Data_In request = new(_user, root.Operation_Type.Feedback_Ticket_List) { Feedback_Filter = filter };
            IReadOnlyList<FeedbackTicket> result = ParseTickets((await SendAsync(request)).Tickets);
            // With a school, a context-only search that finds nothing is resent without the
            // company filter, so tickets for this context from any scope come back. This works
            // because request holds the same filter object that is changed here.
            if (result.Count == 0 && contextOnly && _school is not null && !string.IsNullOrWhiteSpace(_scopeId))
            {
                filter.CompanyGuid = null;
                result = ParseTickets((await SendAsync(request)).Tickets);
            }
            return result;
        }

        public async Task<bool> HasUnreadRepliesAsync()
        {
            root.Data_In request = new(_user, root.Operation_Type.Feedback_Ticket_List)
            {
                Feedback_Filter = new() { ContextKey = _contextKey, CompanyGuid = _scopeId, Limit = 1 }
            };
            // Requests a single ticket and reads its scope_has_unread_replies field.
            JToken value = (await SendAsync(request)).Tickets?.OfType<JObject>().FirstOrDefault()
                ?["scope_has_unread_replies"];
            // Accepts the flag as an integer, where any non-zero value is true, or as a boolean.
            // No tickets, a missing field or any other token type gives false.
            return value?.Type switch
            {
                JTokenType.Integer => value.Value<int>() != 0,
                JTokenType.Boolean => value.Value<bool>(),
                _ => false
            };
        }

        public async Task<FeedbackTicketDetail> GetAsync(long id)
        {
            root.Data_Out response = await SendAsync(new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_Get)
            {
                Feedback_Ticket = new() { TicketId = id }
            });
            // A missing or empty ticket object means not found and returns null. A failed send
            // still throws inside SendAsync.
            if (response.Ticket is null || response.Ticket.Count == 0)
            {
                return null;
            }
            FeedbackTicket ticket = ParseTicket(response.Ticket);
            // A missing messages array gives an empty list. The author falls back from display
            // name to username to an empty string, and blank action suggestions are dropped.
            List<FeedbackMessage> messages = response.Messages?.OfType<JObject>().Select(item =>
            {
                FeedbackMessage message = new(
                    item.Value<string>("author_display_name") ?? item.Value<string>("author_username") ?? string.Empty,
                    item.Value<string>("body") ?? string.Empty,
                    item.Value<string>("created_at") ?? string.Empty,
                    item.Value<string>("author_type") ?? string.Empty,
                    item["action_suggestions"] is JArray actions
                        ? actions.Values<string>().Where(value => !string.IsNullOrWhiteSpace(value))
                            .Select(value => value).ToList()
                        : new List<string>())
                {
                    // Id defaults to 0 when absent. IsOwn compares author_user_id with the user's
                    // ID when that field exists. Only without it does IsOwn fall back to a "user"
                    // author whose username matches case-insensitively.
                    Id = item.Value<long?>("id") ?? 0,
                    ReadAt = item.Value<string>("read_at"),
                    IsOwn = (item.Value<long?>("author_user_id") is { } owner ? owner == _user.ID :
                        item.Value<string>("author_type") == "user" &&
                        string.Equals(item.Value<string>("author_username"), _user.Username,
                            StringComparison.OrdinalIgnoreCase))
                };
                return message;
            }).ToList() ?? new List<FeedbackMessage>();
            return new(ticket, messages);
        }

        public async Task MarkReadAsync(long id, IReadOnlyList<FeedbackMessage> messages)
        {
            // Only admin messages without a ReadAt are sent. An empty selection returns without
            // any request.
            List<long> ids = messages.Where(message => message.AuthorType == "admin" && string.IsNullOrWhiteSpace(message.ReadAt))
                .Select(message => message.Id)
                .ToList();
            if (ids.Count == 0) return;
            root.Data_In request = new(_user, root.Operation_Type.Feedback_Ticket_Message_List_Read)
            {
                Feedback_Ticket = new() { TicketId = id, MessageIds = ids }
            };
            // Each receipt is matched back to a passed-in message by id, and setting ReadAt raises
            // that message's change notifications. Receipts with unknown ids, or a missing array,
            // change nothing.
            foreach (JObject receipt in ((await SendAsync(request)).Messages ?? new JArray()).OfType<JObject>())
            {
                if (messages.FirstOrDefault(item => item.Id == receipt.Value<long?>("id")) is { } message)
                {
                    message.ReadAt = receipt.Value<string>("read_at");
                }
            }
        }

        public async Task ReplyAsync(long id, string body)
        {
            // Sends no scope or context; the ticket id alone identifies the thread. A rejected
            // reply surfaces as the exception thrown by SendAsync.
            await SendAsync(new root.Data_In(_user, root.Operation_Type.Feedback_Ticket_Message_Create)
            {
                Feedback_Message = new()
                {
                    TicketId = id,
                    Description = body,
                    SourceApp = "Almanac",
                    SenderUsername = _user.Username,
                    SenderDisplayName = $"{_user.Name} {_user.Surname}".Trim()
                }
            });
        }

        private async Task<root.Data_Out> SendAsync(root.Data_In request)
        {
            // The operation type is sent as its integer value. Parts that are null on the request
            // are left out of the envelope entirely.
            JObject envelope = new() { ["Operation_Type"] = (int)request.Operation_Type };
            if (request.Feedback_Ticket is not null)
            {
                envelope["Feedback_Ticket"] = AlmanacApiClient.Fields(request.Feedback_Ticket);
            }
            if (request.Feedback_Filter is not null)
            {
                envelope["Feedback_Filter"] = AlmanacApiClient.Fields(request.Feedback_Filter);
            }
            if (request.Feedback_Message is not null)
            {
                envelope["Feedback_Message"] = AlmanacApiClient.Fields(request.Feedback_Message);
            }
            JObject raw = await AlmanacApiClient.SendAsync(_user, "root.data", new { request = envelope }, null);
            root.Data_Out response = raw.ToObject<root.Data_Out>();
            // A null response or a Success that is not true throws the shared remote failure, so
            // callers never receive an unsuccessful Data_Out.
            return response?.Success == true ? response : throw DiagnosticPrivacy.RemoteFailure("feedback-error");
        }

        private Dictionary<string, object> BuildFormSnapshot(IReadOnlyDictionary<string, object> snapshot)
        {
            return DiagnosticPrivacy.FeedbackForm(snapshot);
        }

        /// <summary>
        /// A null array yields an empty list, and entries that are not objects are skipped.
        /// </summary>
        private static IReadOnlyList<FeedbackTicket> ParseTickets(JArray source) =>
            source?.OfType<JObject>().Select(ParseTicket).ToList() ?? new List<FeedbackTicket>();

        /// <summary>
        /// Missing fields become 0 or empty strings. The sender falls back from display name to
        /// username, and UpdatedAt falls back to created_at. Each of the three snapshots goes
        /// through DiagnosticPrivacy.FeedbackSnapshot with its own label.
        /// </summary>
        private static FeedbackTicket ParseTicket(JObject item) =>
            new(
                item.Value<long?>("id") ?? default,
                item.Value<string>("title") ?? string.Empty,
                item.Value<string>("status") ?? string.Empty,
                item.Value<string>("priority") ?? string.Empty,
                item.Value<string>("created_at") ?? string.Empty,
                item.Value<string>("context_title") ?? string.Empty,
                item.Value<string>("sender_display_name") ?? item.Value<string>("sender_username") ?? string.Empty,
                item.Value<string>("context_route") ?? string.Empty,
                item.Value<string>("company_name") ?? string.Empty,
                DiagnosticPrivacy.FeedbackSnapshot(item["sender_snapshot"], "sender"),
                DiagnosticPrivacy.FeedbackSnapshot(item["system_snapshot"], "system"),
                DiagnosticPrivacy.FeedbackSnapshot(item["form_snapshot"], "form"))
            {
                LastMessage = item.Value<string>("last_message") ?? "",
                UpdatedAt = item.Value<string>("updated_at") ?? item.Value<string>("created_at") ?? ""
            };
    }
}
