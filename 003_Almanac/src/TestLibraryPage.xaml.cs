/*
 * Shows a read-only browser of tests and curriculum questions for one school subject, opened only
 * when the caller's school role may open the test library. Navigation creates the workspace
 * service, applies the language and loads the subject list. Choosing a subject replaces the tests
 * and questions held in `_data`, and the search box filters those lists locally. Picking an entry
 * fills the preview card. The `_busy` flag stops loads from overlapping.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using System;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

public sealed partial class TestLibraryPage : Page
{
    /// <summary>
    /// Stays null when navigation is refused, which turns every load method into a no-op.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// Holds the subject list from the first read; its test and question lists are overwritten with
    /// each subject's library.
    /// </summary>
    private root.Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    /// <summary>
    /// Set by `SetBusy`; both load methods return at once while it is true.
    /// </summary>
    private bool _busy;

    public TestLibraryPage()
    {
        InitializeComponent();
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // Returns silently for any other parameter type or a role that cannot open the library,
        // leaving the page empty.
        if (e.Parameter is not SchoolModuleNavigation navigation || !SchoolWorkspaceService.CanOpen(navigation.School.Role, "test_library")) return;
        _service = new SchoolWorkspaceService(navigation.User, navigation.School, "test_library");
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Библиотека со тестови");
        RefreshButton.Content = T("Освежи");
        SubjectBox.Header = T("Предмет");
        SearchBox.Header = T("Пребарај");
        TestsHeading.Text = T("Тестови");
        QuestionsHeading.Text = T("Прашања");
        // Rebuilds the lists so that item labels built with `T` pick up the new language.
        if (_data is not null) ApplyFilters();
    }

    private string T(string value) => KindergartenService.Translate(value, _language);

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadLibraryAsync();

    private async Task LoadAsync()
    {
        if (_service is null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            // Subjects are sorted by title, and the first one is preselected.
            var subjects = _data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
            SubjectBox.ItemsSource = subjects;
            SubjectBox.SelectedItem = subjects.FirstOrDefault();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception exception) { EditConflictPresentation.ClearSelection(this, exception); ShowStatus(exception.Message, true); }
        finally { SetBusy(false); }
        // Runs only after `finally` clears the busy flag. If setting `SelectedItem` above raised
        // `SelectionChanged` while the flag was still set, that load was skipped by its guard, so
        // this call performs it.
        await LoadLibraryAsync();
    }

    private async void SubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => await LoadLibraryAsync();
    private void SearchBox_TextChanged(object sender, TextChangedEventArgs e) => ApplyFilters();

    private async Task LoadLibraryAsync()
    {
        var subject = (SubjectBox.SelectedItem as ChoiceItem)?.Value as root.Almanac_Subject;
        if (_service is null || _data is null || subject is null || _busy) return;
        SetBusy(true);
        try
        {
            // The library comes back through `SaveAsync` with the `read_admin_tests` action. Only
            // its two lists are copied into `_data`, so the subjects stay as they were.
            var library = await _service.SaveAsync(new root.Almanac_Structure_Data_In { Action = "read_admin_tests", Subject_ID = subject.ID });
            _data.Curriculum_Questions = library.Curriculum_Questions;
            _data.Admin_Tests = library.Admin_Tests;
            ApplyFilters();
            ShowStatus($"{T("Вчитани тестови")}: {library.Admin_Tests.Count} · {T("Вчитани прашања")}: {library.Curriculum_Questions.Count}", false);
        }
        catch (Exception exception) { EditConflictPresentation.ClearSelection(this, exception); ShowStatus(exception.Message, true); }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Both list sources are replaced, so the preview is reset to the prompt, because any earlier
    /// selection is gone.
    /// </summary>
    private void ApplyFilters()
    {
        if (_data is null) return;
        var term = SearchBox.Text?.Trim() ?? string.Empty;
        // Tests are listed newest ID first. Questions are listed by difficulty, with ID breaking
        // ties.
        TestsList.ItemsSource = _data.Admin_Tests.Where(item => Matches(term, item.Title, item.Description, item.Questions_JSON)).OrderByDescending(item => item.ID)
            .Select(item => new ChoiceItem(item, $"{item.Title} · {CountQuestions(item.Questions_JSON)} {T("прашања")}")).ToList();
        QuestionsList.ItemsSource = _data.Curriculum_Questions.Where(item => Matches(term, item.Question_Text, item.Answer_Key, item.Explanation))
            .OrderBy(item => item.Difficulty).ThenBy(item => item.ID).Select(item => new ChoiceItem(item, $"D{item.Difficulty} · {item.Question_Text}")).ToList();
        PreviewTitle.Text = T("Избери тест или прашање.");
        PreviewMeta.Text = string.Empty;
        PreviewBody.Text = PreviewAnswers.Text = string.Empty;
    }

    /// <summary>
    /// A blank term matches everything, and null fields never match. For example, the term "alg"
    /// matches a title "Algebra" because the comparison ignores case.
    /// </summary>
    private static bool Matches(string term, params string?[] values) =>
        string.IsNullOrWhiteSpace(term) || values.Any(value => value?.Contains(term, StringComparison.OrdinalIgnoreCase) == true);

    /// <summary>
    /// Returns the element count for a JSON array, for example 2 for `[{},{}]`. Blank text, a
    /// non-array root or JSON that fails to parse gives 0.
    /// </summary>
    private static int CountQuestions(string json)
    {
        if (string.IsNullOrWhiteSpace(json)) return 0;
        try { using var document = JsonDocument.Parse(json); return document.RootElement.ValueKind == JsonValueKind.Array ? document.RootElement.GetArrayLength() : 0; }
        catch { return 0; }
    }

    private void TestsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if ((TestsList.SelectedItem as ChoiceItem)?.Value is not root.Almanac_Admin_Test test) return;
        PreviewCard.IsExpanded = true;
        PreviewTitle.Text = test.Title;
        PreviewMeta.Text = $"{T("Тест")} · {CountQuestions(test.Questions_JSON)} {T("прашања")}";
        PreviewBody.Text = string.IsNullOrWhiteSpace(test.Description) ? T("Нема опис.") : test.Description!;
        PreviewAnswers.Text = BuildQuestionsPreview(test.Questions_JSON);
    }

    private void QuestionsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if ((QuestionsList.SelectedItem as ChoiceItem)?.Value is not root.Almanac_Curriculum_Question question) return;
        PreviewCard.IsExpanded = true;
        PreviewTitle.Text = question.Question_Text;
        PreviewMeta.Text = $"{T("Прашање")} · D{question.Difficulty}";
        PreviewBody.Text = string.IsNullOrWhiteSpace(question.Explanation) ? T("Нема објаснување.") : question.Explanation!;
        PreviewAnswers.Text = T("Одговор") + ": " + question.Answer_Key;
    }

    /// <summary>
    /// Numbers at most the first 12 array entries, separated by blank lines. A non-array root is
    /// shown as the raw text, and so is a parse failure.
    /// </summary>
    private string BuildQuestionsPreview(string json)
    {
        if (string.IsNullOrWhiteSpace(json)) return T("Нема прашања во тестот.");
        try
        {
            using var document = JsonDocument.Parse(json);
            if (document.RootElement.ValueKind != JsonValueKind.Array) return json;
            return string.Join(Environment.NewLine + Environment.NewLine, document.RootElement.EnumerateArray().Take(12)
                .Select((item, index) => $"{index + 1}. {Get(item, "question_text")}{Environment.NewLine}{T("Одговор")}: {Get(item, "answer_key")}"));
        }
        catch { return json; }
    }

    /// <summary>
    /// A missing key yields an empty string. A non-string value makes `GetString` throw, and the
    /// catch in `BuildQuestionsPreview` then falls back to the raw JSON.
    /// </summary>
    private static string Get(JsonElement item, string key) => item.TryGetProperty(key, out var value) ? value.GetString() ?? string.Empty : string.Empty;

    /// <summary>
    /// Only the refresh button is disabled while busy. Selection changes still arrive but are
    /// stopped by the `_busy` guards.
    /// </summary>
    private void SetBusy(bool busy) { _busy = busy; RefreshButton.IsEnabled = !busy; LoadingRing.IsActive = busy; LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed; }
    private void ShowStatus(string message, bool error) { message = KindergartenService.Translate(message, _language); Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success; Status.Message = KindergartenService.Translate(message, _language); Status.IsOpen = true; }

    /// <summary>
    /// Wraps a subject, test or question with the label the list shows through `ToString`.
    /// `QuestionCount` gives a count only for tests and a dash for anything else.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label)
    {
        public string QuestionCount => Value is root.Almanac_Admin_Test test ? CountQuestions(test.Questions_JSON).ToString() : "—";

        public override string ToString() => Label;
    }
}
