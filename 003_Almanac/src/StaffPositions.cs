/*
 * Turns stored staff title text into canonical titles and tests a staff record for the teacher
 * title.
 */
namespace Almanac {
    // Staff titles may be stored in English; they are normalised to the
    // Macedonian titles.
    internal static class StaffPositions {
        internal static readonly string[] All = {
            "Директор", "Заменик директор", "Наставник", "Секретар", "Архивер"
        };
        private static readonly string[] English = {
            "Director", "Deputy director", "Teacher", "Secretary", "Archivist"
        };
        /// <summary>
        /// Splits on ';' and ',', trimming and dropping blanks. An English title maps to the entry
        /// at the same index in All, a case-insensitive match in All takes its canonical spelling,
        /// and other tokens are kept as typed. Duplicates are removed after mapping, so "Teacher,
        /// teacher" yields one entry.
        /// </summary>
        internal static List<string> Parse(string? value) =>
            (value ?? "")
                .Split(new[] { ';', ',' },
                    StringSplitOptions.RemoveEmptyEntries |
                        StringSplitOptions.TrimEntries)
                .Select(token => {
                    int index = Array.FindIndex(English, name => name.Equals(token,
                        StringComparison.OrdinalIgnoreCase));
                    return index < 0
                        ? All.FirstOrDefault(name => name.Equals(token,
                            StringComparison.OrdinalIgnoreCase)) ?? token
                        : All[index];
                })
                .Distinct()
                .ToList();
        /// <summary>
        /// A null title parses to an empty list, so that staff member is not a teacher.
        /// </summary>
        internal static bool IsTeacher(root.Almanac_Staff staff) =>
            Parse(staff.Role_Title).Contains("Наставник");
    }
}
