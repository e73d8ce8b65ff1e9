#pragma warning disable SA1313

namespace Almanac
{
    /// <summary>
    /// One support ticket as listed by AlmanacFeedbackService; the snapshots are the sanitized
    /// texts DiagnosticPrivacy.FeedbackSnapshot gives back.
    /// </summary>
    public sealed record FeedbackTicket(
        long Id,
        string Title,
        string Status,
        string Priority,
        string CreatedAt,
        string ContextTitle,
        string SenderName,
        string ContextRoute,
        string CompanyName,
        string SenderSnapshot,
        string SystemSnapshot,
        string FormSnapshot)
    {
        public string LastMessage { get; init; } = "";
        public string UpdatedAt { get; init; } = "";

        /// <summary>The text a list shows for the ticket.</summary>
        public override string ToString() => $"#{Id} · {Title}";
    }
}
