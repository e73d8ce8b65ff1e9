namespace Almanac;

/// <summary>
/// How a child's age on a start date fits an age range: inside it, or outside it by no more than
/// the tolerance.
/// </summary>
internal enum AgeMatchKind { Fits, Close }

internal static partial class AlmanacValues
{
   /// <summary>
   /// The picked day of a date picker's value, or null when nothing is picked.
   /// </summary>
   internal static DateOnly? DateOnlyFromDate(DateTimeOffset? date) => date is {} d ? DateOnly.FromDateTime(d.Date) : null;
   internal static DateTime? DateTimeFromDate(DateTimeOffset? date) => date?.Date;
   /// <summary>
   /// Whole months from the birth day to the given day: a child born on 15 March is 1 month old
   /// on 15 April and still 0 on 14 April. Null when either day is missing.
   /// </summary>
   internal static int? AgeMonths(DateTimeOffset? birth, DateTime? at) => birth is {} b && at is {} d ? (d.Year - b.Year) * 12 + d.Month - b.Month - (d.Day < b.Day ? 1 : 0) : null;
   internal static int? AgeYears(DateTimeOffset? birth, DateTime? at) => AgeMonths(birth, at) is {} months ? months / 12 : null;
   /// <summary>
   /// Fits when the age in months lies within the range, Close when it lies outside by at most
   /// the tolerance, otherwise (or with a missing day) null.
   /// </summary>
   internal static AgeMatchKind? AgeMatch(DateTimeOffset? birth, DateOnly? at, int minimumMonths, int maximumMonths, int toleranceMonths) =>
      AgeMonths(birth, at?.ToDateTime(TimeOnly.MinValue)) is not {} months ? null
      : months >= minimumMonths && months <= maximumMonths ? AgeMatchKind.Fits
      : months >= minimumMonths - toleranceMonths && months <= maximumMonths + toleranceMonths ? AgeMatchKind.Close : null;
}
