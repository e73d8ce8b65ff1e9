/*
 * Checks three workspace pieces without opening any window: contract templates whose contractField
 * nodes are filled from a record, the workflow text translations, and the home dashboard's
 * enrolment lookup. The template test loads the shipped starter document from the build output,
 * derives placeholder values from a record row and resolves a copy of the document. The dashboard
 * test creates the private nested HomeDashboard by reflection and gives it an unconstructed page,
 * so only the fields it sets take part.
 */
using System.Reflection;
using System.Runtime.CompilerServices;
using Almanac;
using Newtonsoft.Json.Linq;
using TranslateX;
using Xunit;

namespace Almanac.Tests;

public class NativeWorkspaceTests
{
    /// <summary>
    /// Reads the starter contract from the Catalogs folder copied beside the test assembly; each
    /// call parses a fresh tree.
    /// </summary>
    static JObject Starter() => JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "contract-starter.json")));

    [Fact]
    public void StarterTemplateFieldsResolveFromTheRecord()
    {
        var document = Starter();
        // Walk visits the document's nodes, and each contractField node holds its placeholder key
        // under attrs.key.
        var keys = NativeDocumentSchema.Walk(document).Where(n => n.Value<string>("type") == "contractField").Select(n => n["attrs"]!.Value<string>("key")).ToList();
        Assert.Contains("child_name", keys);
        Assert.Contains("number", keys);

        // The blank last name leaves child_name as the first name alone, the UTC timestamp becomes
        // a date-only created_at, and the stored code "monthly" becomes its label "Monthly".
        var row = new JObject { ["number"] = "D-7", ["createdAtUtc"] = "2025-03-05T10:00:00Z", ["fields"] = new JObject { ["first_name"] = "Ана", ["last_name"] = " ", ["frequency"] = "monthly", ["language"] = "en" } };
        var values = NativeDocumentSchema.Values(row);
        Assert.Equal("Ана", values.Value<string>("child_name"));
        Assert.Equal("2025-03-05", values.Value<string>("created_at"));
        Assert.Equal("Monthly", values.Value<string>("frequency"));

        // Resolve returns a new tree in which every contractField node becomes text, either the
        // value or the {{key}} placeholder.
        var resolved = NativeDocumentSchema.Resolve(document, values);
        var text = string.Concat(NativeDocumentSchema.Walk(resolved).Select(n => n.Value<string>("text")));
        Assert.Contains("D-7", text);
        Assert.Contains("Ана", text);
        // A field the record has no value for stays visible as its placeholder.
        Assert.Contains("{{institution_name}}", text);
        Assert.DoesNotContain(NativeDocumentSchema.Walk(resolved), n => n.Value<string>("type") == "contractField");
        // The stored template itself is left untouched.
        Assert.Contains(NativeDocumentSchema.Walk(document), n => n.Value<string>("type") == "contractField");
    }

    [Fact]
    public void WorkflowTextsComeInEachLanguageAndUnknownTextsFallThrough()
    {
        // Find maps a Macedonian source text to the text of the requested language.
        Assert.Equal("Refresh", NativeWorkflowLocalization.Find("Освежи", LanguageX.Angliski));
        Assert.Equal("Rifresko", NativeWorkflowLocalization.Find("Освежи", LanguageX.Albanski));
        Assert.Equal("Draft", NativeWorkflowLocalization.Find("Нацрт", LanguageX.Angliski));
        Assert.Equal("Ciornă", NativeWorkflowLocalization.Find("Нацрт", LanguageX.Romanski));
        // Macedonian is the source language, so its text comes back unchanged.
        Assert.Equal("Нацрт", NativeWorkflowLocalization.Find("Нацрт", LanguageX.Makedonski));
        // A text no catalog holds gives null, so the caller falls back to its general table.
        Assert.Null(NativeWorkflowLocalization.Find("Текст што не постои во ниту еден каталог", LanguageX.Angliski));
    }

    [Fact]
    public void TodaysBookingFindsTheEnrollmentOfItsOwnStudent()
    {
        // The home dashboard's lookup reads only the page's field helper, so the page is not constructed.
        var type = typeof(NativeWorkspacePage).GetNestedType("HomeDashboard", BindingFlags.NonPublic)!;
        // Passing true lets CreateInstance use a non-public parameterless constructor.
        var home = Activator.CreateInstance(type, true)!;
        type.GetField("page")!.SetValue(home, RuntimeHelpers.GetUninitializedObject(typeof(NativeWorkspacePage)));
        // The rows share a term and differ only in student and child.
        static JObject Row(string student, string child) => new() { ["fields"] = new JObject { ["student_id"] = student, ["term_id"] = "5", ["child_id"] = child } };
        type.GetField("sources")!.SetValue(home, new Dictionary<string, List<JObject>> { ["enrollments"] = [Row("1", "10"), Row("2", "20")] });
        // The booking asks for student 2 with an empty child id, so the match has to come from the
        // student; the enrolment with child 20 is expected.
        var enrollment = (JObject)type.GetMethod("EnrollmentFor", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(home, [Row("2", "")])!;
        Assert.Equal("20", enrollment["fields"]!.Value<string>("child_id"));
    }
}
