/*
 * Pairs one ticket with its message thread, as GetAsync returns them.
 */
#pragma warning disable SA1313

using System.Collections.Generic;

namespace Almanac
{
    public sealed record FeedbackTicketDetail(
        FeedbackTicket Ticket,
        IReadOnlyList<FeedbackMessage> Messages);
}
