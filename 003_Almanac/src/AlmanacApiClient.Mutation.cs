using Newtonsoft.Json.Linq;

namespace Almanac
{
    static partial class AlmanacApiClient
    {
        /// <summary>
        /// The school services' form of SendAsync. Whether the request is a write is decided by
        /// WriteRecovery from its action; mutation says whether a completed read may settle the
        /// user's pending writes (reconcileRead). The re-read taken before a write to compare the
        /// snapshot passes false, so it does not touch the journal.
        /// </summary>
        public static Task<JObject> SendAsync(
            root.User user,
            string operation,
            object data,
            bool mutation,
            Func<Guid, JObject, Task> beforeAcknowledge = null,
            Func<Task> beforeSend = null) =>
            SendAsync(user, operation, data, null, mutation, beforeAcknowledge, beforeSend);
    }
}
