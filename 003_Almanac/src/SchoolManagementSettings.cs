using Newtonsoft.Json.Linq;

namespace Almanac;

/// <summary>The educational year picked on the kindergarten pages, shared while the program runs.</summary>
internal static class SchoolManagementSettings
{
    internal static JObject SelectedYear { get; private set; }

    /// <summary>Stores the picked year and tells whether it differs from the one stored before.</summary>
    internal static bool SetSelectedYear(JObject year)
    {
        var changed = SelectedYear?.Value<string>("Year_Name") != year?.Value<string>("Year_Name");
        SelectedYear = (JObject)year?.DeepClone();
        return changed;
    }
}
