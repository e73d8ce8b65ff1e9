/*
 * Sends one command to the command host and turns the answer into checked data, keeping the
 * write-recovery journal in step. A write first ensures the journal is loaded, reserves its scope,
 * and records a replay if the entry is replay-safe. A read made while the user has pending entries
 * snapshots the journal first. After the envelope is posted, the answer is parsed, its status,
 * receipt and identity are checked, and then Validate rebuilds it per operation. Only then is the
 * reservation completed or the read reconciled, LastFeedback set and FeedbackReceived raised.
 * Journal commands go back through SendCoreAsync itself.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    static partial class AlmanacApiClient
    {
        /// <summary>
        /// Sent as client.appId in every envelope.
        /// </summary>
        internal const string AppId = "almanac";
        internal const string EndpointVariable = "ALMANAC_COMMANDS_ENDPOINT";

        /// <summary>
        /// The command host. ALMANAC_COMMANDS_ENDPOINT points it at another host; otherwise
        /// DefaultEndpoint is used.
        /// </summary>
        internal static string Endpoint =>
            Environment.GetEnvironmentVariable(EndpointVariable) is { Length: > 0 } variable ? variable : DefaultEndpoint;

        /// <summary>
        /// Sends one command envelope and returns the checked data of a completed answer.
        /// A write first reserves its scope in the write-recovery journal; a transport failure
        /// after that leaves the outcome unknown and the reservation pending, a refusal from the
        /// host releases it, and a completed answer completes it. Scoped operations' answers must
        /// carry the audit receipt of this message.
        /// </summary>
        static async Task<JObject> SendCoreAsync(
            string username,
            string password,
            string operation,
            object data,
            Guid? messageId,
            string googleToken,
            string authSession = null,
            bool reconcileRead = true,
            int? userId = null,
            Func<Guid, JObject, Task> beforeAcknowledge = null,
            Func<Task> beforeSend = null)
        {
            // A JObject is used as the payload itself, anything else is serialized, and null
            // becomes an empty object.
            JObject payload = data as JObject ?? JObject.FromObject(data ?? new { });
            AlmanacIdentityContract.ValidateRequest(operation, payload, userId);
            // The same id is the envelope's messageId, the answer's required echo and, when the
            // payload has no requestId, the journal's request id.
            Guid id = messageId ?? Guid.NewGuid();
            // Journal commands reuse the caller's credentials but pass reconcileRead false, so a
            // journal call never starts a reconcile of its own.
            Task<JObject> Journal(JObject request) => SendCoreAsync(
                username, password, WriteRecovery.Operation, request, null, googleToken, authSession, false, userId);
            bool write = WriteRecovery.IsWrite(operation, payload);
            WriteRecovery.Ticket ticket = null;
            IReadOnlyDictionary<string, WriteRecovery.Entry> startedWith = null;
            if (write)
            {
                await WriteRecovery.EnsureAsync(username, Journal);
                string scope = WriteRecovery.Scope(username, operation, payload);
                // The reservation keys on the scope and on the payload's requestId, or failing
                // that the message id in "D" form.
                ticket = await WriteRecovery.ReserveAsync(username, scope,
                    payload.Value<string>("requestId") ?? id.ToString("D"), operation, payload, Journal);
                // Only a replay-safe write can be sent again from the pending-requests view.
                if (ticket.Entry.ReplaySafe)
                    lock (ReplayGate)
                        Replays[scope] = new Replay(ticket.Entry.RequestId, operation, (JObject)payload.DeepClone(), id, ticket.Entry.Lease);
            }
            else if (reconcileRead && operation != WriteRecovery.Operation && WriteRecovery.ForUser(username).Count > 0)
            {
                // Taken only when this is not a journal operation and the user has pending
                // entries; ReadCompletedAsync later compares the answer against this snapshot.
                startedWith = WriteRecovery.Snapshot();
            }

            // One clock reading serves both sentAtUtc and expiresAtUtc, so the answer window is
            // exactly two minutes.
            DateTimeOffset now = DateTimeOffset.UtcNow;
            var envelope = new JObject
            {
                ["schemaVersion"] = 1,
                ["messageId"] = id.ToString("D"),
                ["client"] = new JObject
                {
                    ["appId"] = AppId,
                    ["appVersion"] = DesktopRelease.AppVersion,
                    ["clientSessionId"] = ClientSessionId.ToString("D")
                },
                ["conversation"] = new JObject { ["id"] = Guid.NewGuid().ToString("D"), ["turn"] = 1 },
                ["operation"] = operation,
                ["sentAtUtc"] = now.ToString("O"),
                ["expiresAtUtc"] = now.AddMinutes(2).ToString("O"),
                ["data"] = payload,
                ["authentication"] = new JObject
                {
                    ["username"] = username?.Trim(),
                    ["password"] = password,
                    ["googleToken"] = googleToken,
                    ["authSession"] = authSession
                }
            };

            string text;
            long started;
            // Transport failures are turned into an uncertain-write error only when a reservation
            // exists; for reads they propagate unchanged.
            try
            {
                if (beforeSend is not null) await beforeSend();
                using var content = new StringContent(envelope.ToString(Formatting.None), Encoding.UTF8, "application/json");
                // Taken just before the post, so ObserveServerTime can pair the host's sentAtUtc
                // with the round trip.
                started = Stopwatch.GetTimestamp();
                using HttpResponseMessage response = await Http.PostAsync(Endpoint, content);
                text = await response.Content.ReadAsStringAsync();
            }
            catch (Exception ex) when (ticket is not null && ex is HttpRequestException or OperationCanceledException)
            {
                // The write may have reached the host: the reservation stays pending.
                throw new AlmanacUncertainWriteException(WriteRecovery.Unknown, ex);
            }

            JObject result;
            try
            {
                // listener true demands schemaVersion 1 and echoes of this messageId and
                // operation. Passing write as uncertain means an unreadable answer to a write
                // throws an uncertain contract error. The release filter below skips that error,
                // so the reservation stays pending.
                JObject answer = AlmanacContract.ParseEnvelope(text, id, operation, write, true);
                AlmanacValues.ObserveServerTime(answer.Value<string>("sentAtUtc"), started);
                // ParseEnvelope has already required an error object with a string code on a
                // failed answer, which the ! relies on.
                if (answer.Value<string>("status") != "completed")
                    throw DiagnosticPrivacy.RemoteFailure(answer["error"]!.Value<string>("code"), false);
                // Checks run in order: data object, audit receipt for this id, identity, then the
                // per-operation rebuild, whose output replaces result.
                result = AlmanacContract.Result(answer, write);
                SecurityAuditService.RequireReceipt(operation, payload, result, id, write);
                AlmanacIdentityContract.ValidateResult(operation, payload, result, write);
                result = Validate(operation, payload, result, write);
                DesktopRelease.Observe(false, payload, answer, result);
            }
            catch (AlmanacApiException ex) when (ticket is not null && !ex.Uncertain)
            {
                // The host refused the write, so nothing was written: release the reservation.
                ForgetReplay(ticket);
                await WriteRecovery.FinishAsync(username, ticket, Journal);
                throw;
            }

            if (ticket is not null)
            {
                // If this callback throws, the code skips ForgetReplay and CompleteAsync, so the
                // reservation is not completed.
                if (beforeAcknowledge is not null) await beforeAcknowledge(id, result);
                ForgetReplay(ticket);
                await WriteRecovery.CompleteAsync(username, ticket, Journal);
            }
            else if (startedWith is not null)
            {
                // Hands the journal snapshot and the checked answer to ReadCompletedAsync.
                await WriteRecovery.ReadCompletedAsync(username, operation, payload, result, startedWith, Journal);
            }
            // Set only after every check and journal step succeeded; the event handlers run inline
            // before the result is returned.
            LastFeedback = result;
            FeedbackReceived?.Invoke(result);
            return result;
        }
    }
}
