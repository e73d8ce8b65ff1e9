/*
 * Builds the page's toolbar buttons and implements the actions behind them: lesson snapshots,
 * revision history, CSV and JSON export, filtering and paging. The parameterless toolbar handlers
 * start the async methods without awaiting them. Both exports run inside RunAsync and follow the
 * same order: check that the list is complete and that export is allowed, open an audit, ask for a
 * file, check export permission again, then write the file. The audit is completed after writing,
 * or cancelled if no file was chosen.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class KindergartenPage : Page
{
    private async Task ShowLessonSnapshotAsync(string module, JObject row)
    {
        try
        {
            // If the snapshot fails, the exception message is translated and shown in the status
            // bar instead of being passed on.
            await CenterLessonControls.SnapshotAsync(_service!, module, row, XamlRoot, ActualTheme,
                _owner, T, _language);
        }
        catch (Exception e)
        {
            _status.Message = T(e.Message);
            _status.IsOpen = true;
        }
    }

    private async Task HistoryAsync(JObject row) =>
        await RunAsync(async () =>
        {
            // A row without an id is requested as id 0.
            JArray h = await _service!.HistoryAsync(_module!, (long?)row["id"] ?? 0);
            // Each revision becomes a block showing its number, its translated state in upper
            // case, its change time, the translated names of changed fields and the user. A reason
            // line is added only when the reason is non-empty. Blocks are separated by a blank
            // line.
            await Dialog("Историја", string.Join("\n\n", from r in h.Cast<JObject>() select $"Ревизија {r["revision"]} · {T(((string?)r["state"])?.ToUpperInvariant() ?? "")}\n{r["changedAt"]:yyyy-MM-dd HH:mm}\n{string.Join(", ", from p in (r["changedFields"]?.ToObject<JToken[]>() ?? []) select T((string)p!))} · {T("Измени")}: {r["username"]}{(((string?)r["reason"])is {Length:>0}reason?"\n"+T("Причина: ")+reason:"")}"));
        }, true);

    private async Task ExportAsync() => await RunAsync(async () =>
    {
        RequireComplete();
        _service!.RequireExport(_module!);
        // The audit is disposed when this lambda exits, including when an exception skips both
        // CancelAsync and CompleteAsync.
        await using var audit = await _service.BeginAuditAsync(_module!, "export");
        // Rows are collected before the picker opens, so the file holds the rows that matched at
        // that moment.
        List<JObject> rows = MatchingRows();
        var picker = new Windows.Storage.Pickers.FileSavePicker
        { SuggestedFileName = "Almanac-" + _module };
        picker.FileTypeChoices.Add("CSV", new List<string> { ".csv" });
        WinRT.Interop.InitializeWithWindow.Initialize(picker, _owner);
        var file = await picker.PickSaveFileAsync();
        // The picker returns null when the user dismisses it.
        if (file is null) await audit.CancelAsync();
        else
        {
            // Export permission is checked again after the picker closes and before anything is
            // written.
            _service.RequireExport(_module!);
            JObject[] fields = [.. ((JArray)_definition!["fields"]!).OfType<JObject>()];
            // The header is ID, revision and status, followed by each field's translated "mk"
            // label in definition order. Data cells follow the same order.
            List<string> lines = [string.Join(",", (new[] { "ID", T("Ревизија"), T("Статус") }
                .Concat(fields.Select(f => T((string)f["mk"]!)))).Select(Csv))];
            // A field missing from a row is written as an empty cell. Values starting with =, +, -
            // or @ get a leading apostrophe, so "-5" is written as "'-5".
            foreach (var row in rows) lines.Add(string.Join(",",
                (new[] { $"{row["id"]}", $"{row["revision"]}", $"{row["state"]}" }
                .Concat(fields.Select(f => row["fields"]?[(string)f["key"]!]?.ToString() ?? "")))
                .Select(v => Csv(v.Length > 0 && "=+-@".Contains(v[0]) ? "'" + v : v))));
            // A byte-order mark is prepended, and lines are joined with CRLF with no trailing line
            // break.
            await Windows.Storage.FileIO.WriteTextAsync(file, "\uFEFF" + string.Join("\r\n", lines));
            await audit.CompleteAsync();
        }
    }, false);

    private async Task ExportDocumentAsync() => await RunAsync(async () =>
    {
        RequireComplete();
        _service!.RequireExport(_module!);
        await using var audit = await _service.BeginAuditAsync(_module!, "export");
        // The document is fetched for the year and state that are currently loaded.
        var data = await _service.SendAsync("document", _module!, year: _loadedYear,
            state: _loadedState);
        var picker = new Windows.Storage.Pickers.FileSavePicker();
        WinRT.Interop.InitializeWithWindow.Initialize(picker, _owner);
        // Slashes in the year are replaced so that the file name stays valid, for example "a/b"
        // becomes "a-b".
        picker.SuggestedFileName = "kindergarten-" + _module + "-" + _loadedYear.Replace('/', '-').Replace('\\', '-');
        picker.FileTypeChoices.Add("JSON", new List<string> { ".json" });
        var file = await picker.PickSaveFileAsync();
        if (file is null) await audit.CancelAsync();
        else
        {
            _service.RequireExport(_module!);
            await Windows.Storage.FileIO.WriteTextAsync(file, data.ToString(Formatting.Indented));
            await audit.CompleteAsync();
        }
    }, true);

    /// <summary>
    /// Throws while _complete is false. The message asks the user to refresh before exporting or
    /// printing.
    /// </summary>
    private void RequireComplete()
    {
        if (!_complete)
            throw new AlmanacContractException(
                "Листата не е целосна или е променета при читањето. Освежете пред извоз или печатење.", false);
    }

    /// <summary>
    /// Quotes the value and doubles any inner quotes, so a"b becomes "a""b".
    /// </summary>
    internal static string Csv(string value) => "\"" + value.Replace("\"", "\"\"") + "\"";

    private string LocalizedLabel(JObject p) => T(p.Value<string>("mk")!);

    /// <summary>
    /// Plain buttons keep their text label. Subject-card buttons become square icon buttons sized
    /// ChildToolbarHeight, with the label used as accessible name and tooltip. When a count is
    /// given, the icon and count sit side by side and the button widens.
    /// </summary>
    private void AddToolbarAction(string label, string glyph, Action click, bool subjectCard, Panel actions, string? count = null)
    {
        var button = Button(label, click, false);
        if (subjectCard)
        {
            var icon = new FontIcon { Glyph = glyph, FontSize = 16 };
            if (count is null) button.Content = icon;
            button.Width = button.Height = ChildToolbarHeight;
            button.Padding = new(0);
            AutomationProperties.SetName(button, T(label));
            ToolTipService.SetToolTip(button, T(label));
            if (count is not null)
            {
                var content = new Grid { ColumnSpacing = 8 };
                content.ColumnDefinitions.Add(new() { Width = GridLength.Auto });
                content.ColumnDefinitions.Add(new());
                var text = new TextBlock { Text = count, HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };
                Grid.SetColumn(text, 1);
                content.Children.Add(icon); content.Children.Add(text);
                // NaN width lets the button size to its content, with a minimum of 72.
                button.Content = content; button.Width = double.NaN; button.MinWidth = 72;
                button.Padding = new(10, 0, 10, 0); button.HorizontalContentAlignment = HorizontalAlignment.Stretch;
                AutomationProperties.SetName(button, T(label) + " · " + count);
            }
        }
        actions.Children.Add(button);
    }
    /// <summary>
    /// Filter changes go back to the first page. Changes made while _busy are ignored.
    /// </summary>
    private void OnFilterTextChanged(object sender, TextChangedEventArgs e) { if (!_busy) { _page = 0; BindRecords(); } }
    private void OnFilterSelectionChanged(object sender, SelectionChangedEventArgs e) { if (!_busy) { _page = 0; BindRecords(); } }
    /// <summary>
    /// Buttons tagged "group-new" take 40% of the toolbar width but at least 140: a width of 500
    /// gives 200, and a width of 300 gives 140.
    /// </summary>
    private void OnToolsSizeChanged(object sender, SizeChangedEventArgs e) { foreach (var button in _tools.Children.OfType<Button>().Where(d => d.Tag?.ToString() == "group-new")) button.Width = Math.Max(140, _tools.ActualWidth * .4); }
    private void ShowProfile() => ProfileAsync();
    private async void OnBackClick(object sender, RoutedEventArgs e) { if (BackRequested != null) await BackRequested(); }
    private void Refresh() { _page = 0; LoadAsync(); }
    /// <summary>
    /// The ec_groups module creates new entries through ActivateGroupAsync instead of the editor.
    /// </summary>
    private void CreateNew() { if (_module == "ec_groups") ActivateGroupAsync(null); else EditAsync(null, null, null); }
    private void ToggleFilters() { _filtersVisible = !_filtersVisible; ApplyLanguage(_language); }
    private void ManagePeriods() => ManagePeriodsAsync();
    private void Export() => ExportAsync();
    private void Print() => PrintAsync();
    private void ExportDocument() => ExportDocumentAsync();
    private void PrintAnnual() => PrintAsync(annual: true);
    /// <summary>
    /// Paging stops at page 0 going back and stops going forward when _hasMore is false.
    /// </summary>
    private void PreviousPage() { if (_page > 0) { _page--; BindRecords(); } }
    private void NextPage() { if (_hasMore) { _page++; BindRecords(); } }
}
