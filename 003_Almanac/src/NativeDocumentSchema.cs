/*
 * Converts plain text and a nested rich-text tree of JObject nodes (each with "type" and
 * optionally "content", "attrs" and "marks") into other forms. Walk lists the tree depth-first for
 * FirstTable and Resolve. Values flattens a stored row into string fields keyed the way
 * contractField placeholders name them. Resolve inlines those fields into a copy of the tree, and
 * ForPrint fills them while turning the tree into paragraph, table and page-break blocks of styled
 * runs.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace Almanac;

internal static class NativeDocumentSchema
{
    /// <summary>
    /// Each '\n'-separated line becomes a paragraph with one text node, so empty input still yields
    /// one empty paragraph, and any '\r' stays in the text.
    /// </summary>
    internal static JObject FromText(string text) => new()
    {
        ["type"] = "doc",
        ["content"] = new JArray(text.Split('\n').Select(line => new JObject
        {
            ["type"] = "paragraph",
            ["content"] = new JArray(new JObject
            {
                ["type"] = "text",
                ["text"] = line
            })
        }))
    };

    /// <summary>
    /// Walks pre-order and lazily: the node first, then each child's subtree in array order,
    /// skipping non-object entries and treating a missing content array as no children.
    /// </summary>
    internal static IEnumerable<JObject> Walk(JObject node)
    {
        yield return node;
        foreach (var child in (node["content"] as JArray ?? new JArray()).OfType<JObject>())
            foreach (var nested in Walk(child))
                yield return nested;
    }

    /// <summary>
    /// The first table node of a document in reading order, or null when it has none.
    /// </summary>
    internal static JObject? FirstTable(JObject document) => Walk(document).FirstOrDefault(node => node.Value<string>("type") == "table");

    /// <summary>
    /// Starts from a copy of the row's fields and layers derived keys on top, so the row is left
    /// unchanged and later steps overwrite earlier keys.
    /// </summary>
    internal static JObject Values(JObject row, string? language = null)
    {
        var fields = (JObject)(row["fields"]?.DeepClone() ?? new JObject());
        // Missing top-level keys become empty strings under their snake_case names.
        foreach (var key in new[] { "number", "enrollmentId", "createdBy", "approvedBy" })
            fields[key switch { "enrollmentId" => "enrollment_id", "createdBy" => "created_by", "approvedBy" => "approved_by", _ => key }] = row[key]?.DeepClone() ?? "";
        // Blank name parts are dropped, so a row with only a last name yields just that name with
        // no leading space.
        fields["child_name"] = string.Join(" ", new[] { fields.Value<string>("first_name"), fields.Value<string>("last_name") }.Where(s => !string.IsNullOrWhiteSpace(s)));
        if (fields.Value<string>("child_name") == "") fields["child_name"] = row["fields"]?.Value<string>("child_name") ?? "";
        foreach (var (source, target) in new[] { ("createdAtUtc", "created_at"), ("updatedAtUtc", "updated_at") })
        {
            var value = row.Value<string>(source) ?? "";
            // Keeps at most the first ten characters; shorter values are kept whole.
            fields[target] = value[..Math.Min(value.Length, 10)];
        }
        // custom_values is a JSON string, and only its custom_-prefixed properties are copied; any
        // parse failure is swallowed.
        try
        {
            foreach (var custom in JObject.Parse(fields.Value<string>("custom_values") ?? "{}").Properties())
                if (custom.Name.StartsWith("custom_")) fields[custom.Name] = custom.Value.DeepClone();
        }
        catch { }
        var monthly = fields.Value<string>("frequency") == "monthly";
        // Only monthly and total are replaced; the language argument overrides the row's language,
        // and unlisted languages get the last arm's labels.
        if (fields.Value<string>("frequency") is "monthly" or "total")
            fields["frequency"] = (language ?? fields.Value<string>("language")) switch { "en" => monthly ? "Monthly" : "Total", "sq" => monthly ? "Mujor" : "Gjithsej", "ro" => monthly ? "Lunar" : "Total", _ => monthly ? "Месечен" : "Вкупен за договорот" };
        return fields;
    }

    internal static JObject Resolve(JObject document, JObject values)
    {
        var resolved = (JObject)document.DeepClone();
        foreach (var node in Walk(resolved).Where(n => n.Value<string>("type") == "contractField"))
        {
            var key = node["attrs"]?.Value<string>("key") ?? "";
            node["type"] = "text";
            // A key missing from values stays visible, e.g. key fee becomes the text {{fee}}.
            node["text"] = values.Value<string>(key) ?? "{{" + key + "}}";
            node.Remove("attrs");
        }
        return resolved;
    }

    internal static JObject ForPrint(JObject document, string title, string language, JObject? values = null)
    {
        var blocks = new JArray();
        // Gathers the text runs under one block node (a paragraph, heading or table cell).
        JArray Runs(JObject node)
        {
            JArray output = new();
            void Visit(JObject n)
            {
                var type = n.Value<string>("type");
                if (type is not ("text" or "contractField" or "hardBreak"))
                {
                    foreach (var child in (n["content"] as JArray ?? new JArray()).OfType<JObject>()) Visit(child);
                    // Each nested paragraph or heading ends with a newline run, e.g. a cell with
                    // paragraphs a and b gives a, newline, b, newline.
                    if (type is "paragraph" or "heading" && n != node) output.Add(new JObject { ["text"] = "\n" });
                    return;
                }
                var text = type == "contractField" ? values?.Value<string>(n["attrs"]?.Value<string>("key") ?? "") ?? "{{" + n["attrs"]?["key"] + "}}" : type == "hardBreak" ? "\n" : n.Value<string>("text") ?? "";
                var marks = (n["marks"] as JArray ?? new JArray()).OfType<JObject>().ToArray();
                var style = marks.FirstOrDefault(m => m.Value<string>("type") == "textStyle")?["attrs"];
                // Bold and size also follow the enclosing block: headings and tableHeader cells
                // are bold, heading level 1 is 24, level 3 is 14, other headings 18, and
                // everything else 11.
                var run = new JObject
                {
                    ["text"] = text,
                    ["bold"] = marks.Any(m => m.Value<string>("type") == "bold") || node.Value<string>("type") is "heading" or "tableHeader",
                    ["italic"] = marks.Any(m => m.Value<string>("type") == "italic"),
                    ["underline"] = marks.Any(m => m.Value<string>("type") == "underline"),
                    ["strike"] = marks.Any(m => m.Value<string>("type") == "strike"),
                    ["size"] = node.Value<string>("type") == "heading" ? (node["attrs"]?.Value<int?>("level") is 1 ? 24 : node["attrs"]?.Value<int?>("level") is 3 ? 14 : 18) : 11,
                    ["fontFamily"] = style?.Value<string>("fontFamily") ?? "Arial"
                };
                // An explicit fontSize wins: its first run of digits and dots is used, so 12pt
                // gives 12.
                if (float.TryParse(Regex.Match(style?.Value<string>("fontSize") ?? "", @"[\d.]+").Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var points)) run["size"] = points;
                foreach (var key in new[] { "color", "backgroundColor", "lineHeight" })
                    if (style?[key] != null) run[key] = style[key]!.DeepClone();
                output.Add(run);
            }
            Visit(node);
            return output;
        }
        // depth counts enclosing lists, and prefix is the marker still waiting for the next
        // paragraph.
        void Block(JObject n, int depth = 0, string? prefix = null)
        {
            var type = n.Value<string>("type");
            if (type == "table")
            {
                blocks.Add(new JObject { ["type"] = "table", ["rows"] = new JArray((n["content"] as JArray ?? new JArray()).OfType<JObject>().Select(row => new JArray((row["content"] as JArray ?? new JArray()).OfType<JObject>().Select(cell => new JObject
                {
                    ["runs"] = Runs(cell),
                    ["colspan"] = cell["attrs"]?["colspan"] ?? 1,
                    ["rowspan"] = cell["attrs"]?["rowspan"] ?? 1,
                    ["colwidth"] = cell["attrs"]?["colwidth"]?.DeepClone(),
                    ["align"] = cell["content"]?.First?["attrs"]?["textAlign"] ?? "left"
                })))) });
                return;
            }
            if (type == "pageBreak")
            {
                blocks.Add(new JObject { ["type"] = "pageBreak" });
                return;
            }
            if (type is "paragraph" or "heading")
            {
                var runs = Runs(n);
                if (prefix != null) runs.Insert(0, new JObject { ["text"] = prefix });
                // Indent is list depth plus the node's own indent, times 47.244; depth 1 with
                // indent 1 gives 94.488.
                blocks.Add(new JObject { ["type"] = "paragraph", ["runs"] = runs, ["align"] = n["attrs"]?["textAlign"] ?? "left", ["indent"] = (depth + (n["attrs"]?.Value<int?>("indent") ?? 0)) * 47.244 });
                return;
            }
            // Every other type, including the root, is a container; ordered lists count up from
            // start, default 1.
            var first = n["attrs"]?.Value<int?>("start") ?? 1;
            foreach (var item in (n["content"] as JArray ?? new JArray()).OfType<JObject>())
            {
                // Lists add a depth level and give each item a marker, e.g. start 3 gives 3. then
                // 4.
                Block(item, depth + (type is "bulletList" or "orderedList" ? 1 : 0), type == "bulletList" ? "• " : type == "orderedList" ? first++ + ". " : prefix);
                // Only a list item's first child keeps the marker.
                if (type == "listItem") prefix = null;
            }
        }
        Block(document);
        return new JObject { ["title"] = title, ["language"] = language, ["blocks"] = blocks };
    }
}
