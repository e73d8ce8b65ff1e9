/*
 * Reads a folder of OneRoster-style CSV exports into typed user, class, enrollment and
 * academic-session records, and collects most problems as error strings instead of throwing. Load
 * first checks that the three required files exist and returns early with errors if any are
 * missing. Otherwise it reads each file through SchoolCsvService, keeps only rows whose record
 * reports Valid, then adds errors for empty user or class lists and for repeated ids. SummaryLines
 * turns the resulting counts and errors into report lines.
 */
namespace Almanac;

public sealed record OneRosterUser(
    string SourceId,
    string Identifier,
    string GivenName,
    string FamilyName,
    string Email,
    string Role)
{
    /// <summary>
    /// Substring match, so any role containing "teacher" in any letter case counts as a teacher.
    /// </summary>
    public bool IsTeacher => Role.Contains("teacher", StringComparison.OrdinalIgnoreCase);
    /// <summary>
    /// Rows with other roles, such as "parent", fail this check and are dropped by Load without an
    /// error. Identifier and Email may be blank.
    /// </summary>
    public bool Valid =>
        !string.IsNullOrWhiteSpace(SourceId) &&
        !string.IsNullOrWhiteSpace(GivenName) &&
        !string.IsNullOrWhiteSpace(FamilyName) &&
        (IsTeacher || Role.Contains("student", StringComparison.OrdinalIgnoreCase));
}

public sealed record OneRosterClass(
    string SourceId,
    string Title,
    string ClassCode,
    string Grade)
{
    /// <summary>
    /// Only the id and title are required; ClassCode and Grade may be blank.
    /// </summary>
    public bool Valid =>
        !string.IsNullOrWhiteSpace(SourceId) &&
        !string.IsNullOrWhiteSpace(Title);
}

public sealed record OneRosterEnrollment(
    string SourceId,
    string ClassSourceId,
    string UserSourceId,
    string Role)
{
    /// <summary>
    /// Only student enrollments pass, so teacher enrollment rows are dropped. Nothing here checks
    /// that the class or user ids exist in the package.
    /// </summary>
    public bool Valid =>
        !string.IsNullOrWhiteSpace(SourceId) &&
        !string.IsNullOrWhiteSpace(ClassSourceId) &&
        !string.IsNullOrWhiteSpace(UserSourceId) &&
        Role.Contains("student", StringComparison.OrdinalIgnoreCase);
}

public sealed record OneRosterAcademicSession(
    string SourceId,
    string Title,
    DateTime? StartDate,
    DateTime? EndDate);

public sealed class OneRosterPackage
{
    public List<OneRosterUser> Users { get; } = [];
    public List<OneRosterClass> Classes { get; } = [];
    public List<OneRosterEnrollment> Enrollments { get; } = [];
    public List<OneRosterAcademicSession> AcademicSessions { get; } = [];
    /// <summary>
    /// Load still returns the package when this list is non-empty, so callers must check it
    /// themselves.
    /// </summary>
    public List<string> Errors { get; } = [];

    public static OneRosterPackage Load(string folder)
    {
        if (!Directory.Exists(folder))
        {
            throw new DirectoryNotFoundException(folder);
        }

        OneRosterPackage package = new();
        // academicSessions.csv is not listed because it is optional and read only if present.
        string[] required = ["users.csv", "classes.csv", "enrollments.csv"];

        foreach (string file in required)
        {
            if (!File.Exists(Path.Combine(folder, file)))
            {
                package.Errors.Add("Missing required file: " + file);
            }
        }

        // Returning here leaves every list empty and avoids reading files that do not exist.
        if (package.Errors.Count > 0)
        {
            return package;
        }

        package.Users.AddRange(
            SchoolCsvService.Read(Path.Combine(folder, "users.csv"))
                .Select(row => new OneRosterUser(
                    Get(row, "sourcedId"),
                    Get(row, "identifier"),
                    Get(row, "givenName"),
                    Get(row, "familyName"),
                    Get(row, "email"),
                    Get(row, "role")))
                .Where(item => item.Valid));

        package.Classes.AddRange(
            SchoolCsvService.Read(Path.Combine(folder, "classes.csv"))
                .Select(row => new OneRosterClass(
                    Get(row, "sourcedId"),
                    Get(row, "title"),
                    Get(row, "classCode"),
                    Get(row, "grades")))
                .Where(item => item.Valid));

        package.Enrollments.AddRange(
            SchoolCsvService.Read(Path.Combine(folder, "enrollments.csv"))
                .Select(row => new OneRosterEnrollment(
                    Get(row, "sourcedId"),
                    Get(row, "classSourcedId"),
                    Get(row, "userSourcedId"),
                    Get(row, "role")))
                .Where(item => item.Valid));

        string sessionsPath = Path.Combine(folder, "academicSessions.csv");

        if (File.Exists(sessionsPath))
        {
            package.AcademicSessions.AddRange(
                SchoolCsvService.Read(sessionsPath)
                    .Select(row => new OneRosterAcademicSession(
                        Get(row, "sourcedId"),
                        Get(row, "title"),
                        ParseDate(Get(row, "startDate")),
                        ParseDate(Get(row, "endDate"))))
                    .Where(item => !string.IsNullOrWhiteSpace(item.SourceId)));
        }

        // Rows are filtered before this check, so a users.csv that holds only parents also
        // produces this error.
        if (package.Users.Count == 0)
        {
            package.Errors.Add("users.csv does not contain valid students or teachers");
        }

        if (package.Classes.Count == 0)
        {
            package.Errors.Add("classes.csv does not contain valid classes");
        }

        // Ids are checked after filtering, so repeats among dropped rows go unreported. Academic
        // sessions are never checked.
        CheckDuplicates(package.Users.Select(item => item.SourceId), "users.csv", package.Errors);
        CheckDuplicates(package.Classes.Select(item => item.SourceId), "classes.csv", package.Errors);
        CheckDuplicates(package.Enrollments.Select(item => item.SourceId), "enrollments.csv", package.Errors);

        return package;
    }

    static string Get(IReadOnlyDictionary<string, string> row, string name)
    {
        return SchoolCsvService.Get(row, name);
    }

    /// <summary>
    /// A blank value gives null. An unparseable value throws, which aborts the whole Load instead
    /// of adding to Errors.
    /// </summary>
    static DateTime? ParseDate(string value)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return null;
        }

        if (!AlmanacValues.TryWireDate(value, out DateOnly date))
        {
            throw new AlmanacValueException(false);
        }

        // The date becomes a DateTime at midnight.
        return date.ToDateTime(TimeOnly.MinValue);
    }

    static void CheckDuplicates(
        IEnumerable<string> ids,
        string source,
        List<string> errors)
    {
        // Ids are compared ignoring case, so "U1" and "u1" yield one error keyed by the first
        // spelling seen.
        foreach (var group in ids
                    .GroupBy(item => item, StringComparer.OrdinalIgnoreCase)
                    .Where(group => group.Count() > 1))
        {
            errors.Add("Duplicate sourcedId in " + source + ": " + group.Key);
        }
    }

    /// <summary>
    /// The four count lines always come first, then each error prefixed with "ERROR: ". The counts
    /// are taken after filtering.
    /// </summary>
    public IEnumerable<string> SummaryLines()
    {
        List<string> lines =
        [
            $"users.csv: {Users.Count}",
            $"classes.csv: {Classes.Count}",
            $"enrollments.csv: {Enrollments.Count}",
            $"academicSessions.csv: {AcademicSessions.Count}"
        ];
        lines.AddRange(Errors.Select(item => "ERROR: " + item));
        return lines.AsReadOnly();
    }
}
