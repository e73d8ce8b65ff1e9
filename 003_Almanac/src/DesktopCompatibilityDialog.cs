/*
 * Builds and shows a modal dialog listing version and compatibility facts for the desktop app: the
 * local build, the local package manifest with catalog hashes, the last observed listener and
 * rooty replies, and the catalog states the institution advertises. Each fact becomes one text
 * line in a scrollable panel. The constants are source strings that are translated when the dialog
 * is shown. If the manifest cannot be read, a single missing-package line takes the place of the
 * manifest details and the rest of the dialog still appears.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

internal static class DesktopCompatibilityDialog
{
    internal const string Title = "Верзии и усогласеност";
    internal const string Local = "Локален build";
    internal const string Public = "Јавен deployment: непроверен.";
    internal const string Server = "Серверската build верзија не е објавена во постојниот договор.";
    internal const string NoReply = "Нема забележан проверен одговор во оваа сесија.";
    internal const string LastReply = "Последен проверен одговор";
    internal const string Catalogs = "Каталози";
    internal const string Schema = "Договор на Listener";
    internal const string Package = "Пакет";
    internal const string Capabilities = "Објавени договори";
    internal const string Missing = "Недостига или не може да се прочита локалниот build manifest. Потребен е целосниот десктоп пакет.";
    internal const string Match = "Усогласено";
    internal const string NotAdvertised = "Не е објавено";
    internal const string Mismatch = "Неусогласено";

    internal static async System.Threading.Tasks.Task ShowAsync(string company, XamlRoot root, ElementTheme theme, LanguageX language)
    {
        var panel = new StackPanel { Spacing = 12, MinWidth = 420 };
        // T translates into the dialog's language, and Line appends a wrapping, selectable
        // TextBlock, so lines appear in the order they are called.
        string T(string text) => KindergartenService.Translate(text, language);
        void Line(string text) => panel.Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true });
        Line(T(Local) + ": Almanac " + DesktopRelease.AppVersion);
        Line(T(Public));
        Line(T(Server));
        try
        {
            var local = DesktopRelease.LocalManifest();
            Line(T(Schema) + ": " + local["listenerSchema"] + " · " + T(Package) + ": " + local["packageVersion"]);
            Line(T(Catalogs));
            // A missing or non-array "catalogs" value becomes an empty array, entries that are not
            // objects are skipped, and a null version is shown as "—".
            foreach (var catalog in (local["catalogs"] as JArray ?? new()).OfType<JObject>())
                Line(catalog.Value<string>("file") + " · " + (catalog["version"] is JValue v && v.Type == JTokenType.Null ? "—" : catalog["version"]) + "\nSHA-256: " + catalog["sha256"]);
        }
        catch (Exception ex) when (ex is IOException or JsonException or UnauthorizedAccessException)
        {
            Line(T(Missing));
        }
        var facts = DesktopRelease.Facts(company);
        // Only the listener and rooty entries that are JSON objects are kept, so NoReply appears
        // only when neither of them is an object.
        JObject[] replies = new[] { facts["listener"], facts["rooty"] }.OfType<JObject>().ToArray();
        if (replies.Length == 0) Line(T(NoReply));
        foreach (var reply in replies)
            Line(T(LastReply) + ": " + AlmanacValues.DisplayInstant(reply.Value<string>("observedAtUtc") ?? "", language) + "\n" + reply["endpoint"] + "\n" + reply["operation"] + " · schema: " + (reply["schemaVersion"] is JValue sv && sv.Type == JTokenType.Null ? "—" : reply["schemaVersion"]));
        if (facts["institution"] is JObject institution)
        {
            // Capabilities are written as compact JSON; if they are absent, the line ends after
            // the colon.
            Line(T(Capabilities) + ": " + institution["capabilities"]?.ToString(Formatting.None));
            foreach (var item in (institution["catalogs"] as JObject ?? new()).Properties())
            {
                // "matching" maps to Match and "mismatch" to Mismatch, and any other value maps to
                // NotAdvertised; for example, a catalog named "x" with the value "mismatch" shows
                // "x: " followed by the translated Mismatch text.
                var state = item.Value.ToString() switch { "matching" => Match, "mismatch" => Mismatch, _ => NotAdvertised };
                Line(item.Name + ": " + T(state));
            }
        }
        // The call waits until the dialog is closed, and the 560 height cap makes long lists
        // scroll.
        await new ContentDialog
        {
            XamlRoot = root,
            RequestedTheme = theme,
            Title = T(Title),
            Content = new ScrollViewer { Content = panel, MaxHeight = 560 },
            CloseButtonText = T("Затвори")
        }.ShowAsync();
    }
}
