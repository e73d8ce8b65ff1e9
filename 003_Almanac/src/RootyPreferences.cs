using System;
using System.IO;
using System.Net.Http;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media.Animation;
using Newtonsoft.Json.Linq;


namespace Almanac;

/// <summary>
/// Local preference store. An update merges only the known settings into the
/// stored file instead of replacing the complete stored object.
/// </summary>
static class RootyPreferences
{
    static readonly string FilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Almanac", "rooty-preferences.json");

    /// <summary>
    /// Keeps only boolean sound and motion and finite x and y within ±100000, so a malformed file
    /// or update can't store other keys or extreme positions.
    /// </summary>
    static JObject Project(JObject source)
    {
        var result = new JObject();
        foreach(var name in new[]{"sound","motion"})
            if(source[name]?.Type==JTokenType.Boolean)result[name]=source[name]!.DeepClone();
        foreach(var name in new[]{"x","y"})
            if(source[name]?.Type is JTokenType.Float or JTokenType.Integer){var value=source.Value<double>(name);if(double.IsFinite(value)&&Math.Abs(value)<=100000)result[name]=value;}
        return result;
    }

    internal static JObject Read()
    {
        // A missing or unreadable file gives empty preferences.
        try{return Project(JObject.Parse(File.ReadAllText(FilePath)));}
        catch{return new JObject();}
    }

    internal static void Update(JObject values)
    {
        try
        {
            // Merging into what was read keeps settings that this update leaves out, for example
            // changing sound keeps the stored position.
            var merged=Read();merged.Merge(Project(values));
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath)!);
            File.WriteAllText(FilePath,merged.ToString(Newtonsoft.Json.Formatting.None));
        }
        catch{ /* Preferences are local; controls remain usable if the file is unavailable. */ }
    }
}
