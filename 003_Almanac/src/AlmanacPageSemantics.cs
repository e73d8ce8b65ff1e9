namespace Almanac;

/// <summary>
/// Date rules of the centre calendar's picker: in week view its range runs from the start of
/// the first week to the end of the last one, and a chosen date is kept inside that range.
/// </summary>
internal static class AlmanacPageSemantics
{
    internal static DateOnly CenterWeekStart(DateOnly date) => CenterCalendarRules.StartOfWeek(date);

    internal static DateOnly CenterWeekEnd(DateOnly date) => CenterCalendarRules.StartOfWeek(date).AddDays(6);

    /// <summary>
    /// The current date while the picked one lies in the range; otherwise the nearer bound.
    /// </summary>
    internal static DateOnly CenterBoundaryDate(DateTime picked, DateOnly current, DateTime minimum, DateTime maximum) =>
        picked.Date < minimum.Date ? DateOnly.FromDateTime(minimum)
        : picked.Date > maximum.Date ? DateOnly.FromDateTime(maximum)
        : current;
}
