using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    /// <summary>The row whose id is the given id, ids compared as text; null when none is.</summary>
    JObject? FindRow(IEnumerable<JObject> rows, string? id) => rows.FirstOrDefault(row => row["id"]?.ToString() == id);

    /// <summary>The loaded row of a module that another row's reference field names; null for no row.</summary>
    JObject? FindRow(string module, JObject? row, string key) => row is null ? null : FindRow(Rows(module), F(row, key));
}
