/*
 * Shows a translated summary of legacy implementation progress. The language comes from the
 * navigation parameter or from a direct ApplyLanguage call. The JSON catalog under the app's
 * Catalogs folder is cached after the first successful read. Each language change recomputes an
 * overall percentage and rebuilds a flat list of category, task and status rows.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using TranslateX;

namespace Almanac;

public sealed partial class ImplementationProgressPage : Page
{
    /// <summary>
    /// Stays null until deserialization yields a document, so a failed or null read is retried on
    /// the next ApplyLanguage call.
    /// </summary>
    private ProgressDocument? _document;
    private LanguageX _language;

    public ImplementationProgressPage()
    {
        InitializeComponent();
    }

    protected override void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // Any other parameter type leaves the page with its XAML defaults.
        if (e.Parameter is LanguageX language)
        {
            ApplyLanguage(language);
        }
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        // Set before the first T call, so every string below uses the new language.
        _language = language;
        // Only Arabic switches to right-to-left; every other language resets to left-to-right, so
        // switching back restores the layout.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Напредок на старата апликација");
        try
        {
            if (_document == null)
            {
                var path = Path.Combine(AppContext.BaseDirectory, "Catalogs", "legacy-progress.json");
                _document = JsonSerializer.Deserialize<ProgressDocument>(File.ReadAllText(path), new JsonSerializerOptions { PropertyNameCaseInsensitive = true });
            }
            if (_document == null)
            {
                return;
            }
            CutoffText.Text = $"{T("Историска состојба")}: {_document.UpdatedAt}. {T("За тековната WinUI миграција погледни MIGRATION_PLAN.md во проектот.")}";

            var tasks = _document.Categories.SelectMany(item => item.Tasks).ToList();
            // A completed task counts 1, in progress 0.5, and anything else 0. For example, 1
            // completed, 1 in progress and 1 pending give 1.5 / 3 * 100 = 50. An empty list yields
            // 0 rather than dividing by zero.
            var percent = tasks.Count == 0 ? 0 : tasks.Sum(item => item.Status == "completed" ? 1.0 : item.Status == "in_progress" ? 0.5 : 0.0) / tasks.Count * 100;
            OverallProgress.Value = percent;
            PercentText.Text = $"{percent:0}% · {tasks.Count} {T("задачи")}";

            // Builds one row per task, carrying its category title. Unknown status strings fall
            // back to the pending label.
            ProgressList.ItemsSource = _document.Categories.SelectMany(category => category.Tasks.Select(task => new TableRow(
                T(category.Title),
                T(task.Title),
                T(task.Status switch { "completed" => "Завршено", "in_progress" => "Во тек", "blocked" => "Блокирано", _ => "На чекање" }))))
                .ToList();
        }
        catch (Exception exception)
        {
            // Text set earlier in the try block stays in place; only the cutoff line shows the
            // error.
            CutoffText.Text = exception.Message;
        }
    }
    private string T(string text) => KindergartenService.Translate(text, _language);
    private sealed class ProgressDocument
    {
        /// <summary>
        /// Explicit mapping for the snake_case key; the other properties match by case-insensitive
        /// name.
        /// </summary>
        [JsonPropertyName("updated_at")] public string UpdatedAt { get; set; } = string.Empty;
        public List<ProgressCategory> Categories { get; set; } = new();
    }

    private sealed class ProgressCategory
    {
        public string Title { get; set; } = string.Empty;
        public List<ProgressTask> Tasks { get; set; } = new();
    }

    private sealed class ProgressTask
    {
        public string Title { get; set; } = string.Empty;
        public string Status { get; set; } = string.Empty;
    }
}
