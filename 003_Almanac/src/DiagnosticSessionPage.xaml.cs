/*
 * Runs three diagnostic modules, benchmark, universal screener and real-time, for one student and
 * subject against a SchoolWorkspaceService built from the navigation parameter. Navigation creates
 * the service, applies the language and loads the students and subjects. "Load" asks the service
 * for curriculum questions. In the batch modules the user ticks each question answered correctly,
 * and "Save" posts the counts plus per-question JSON. In real-time mode each correct or wrong
 * click saves one event, and the returned events set the score that picks the next question by
 * difficulty. The _busy flag and SetBusy keep handlers from overlapping.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using System.Diagnostics;
using System.Globalization;
using System.Text.Json;

namespace Almanac;

public sealed partial class DiagnosticSessionPage : Page
{
    /// <summary>
    /// Stays null unless OnNavigatedTo gets a valid parameter the role may open, and every handler
    /// returns early while it is null.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// Last full read, kept so BindRealtimeEvents can turn curriculum node IDs into titles.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    private TranslateX.LanguageX _language;
    /// <summary>
    /// Question currently shown in real-time mode; null when there is nothing to ask, which blocks
    /// saving an event.
    /// </summary>
    private Almanac_Curriculum_Question? _currentQuestion;
    /// <summary>
    /// Stopwatch timestamp of when the current real-time question was shown, used for that event's
    /// duration.
    /// </summary>
    private long? _questionStartedAt;
    /// <summary>
    /// Stopwatch timestamp taken after each Load, from which Save measures the whole session's
    /// duration.
    /// </summary>
    private long? _startedAt;
    /// <summary>
    /// Module key that chooses server actions, headings, visible panels and score text; navigation
    /// overwrites this default.
    /// </summary>
    private string _module = "benchmark_diagnostics";
    private bool _busy;
    /// <summary>
    /// Questions of the current session; in batch modes each entry carries the Correct flag toggled
    /// by its checkbox.
    /// </summary>
    private List<QuestionChoice> _questions = [];
    /// <summary>
    /// Real-time events as returned by the service; the one with the highest ID is treated as the
    /// latest score.
    /// </summary>
    private List<Almanac_Realtime_Diagnostic_Event> _events = [];

    public DiagnosticSessionPage() => InitializeComponent();

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // Leaves the page inert when the parameter has the wrong type or the school role may not
        // open the requested module.
        if (e.Parameter is not DiagnosticSessionNavigation navigation
            || !SchoolWorkspaceService.CanOpen(navigation.School.Role, navigation.Module))
            return;
        _module = navigation.Module;
        _service = new(navigation.User, navigation.School, navigation.Module);
        StartDate.Date = AlmanacValues.TodayForPicker;
        EndDate.Date = AlmanacValues.TodayForPicker;
        // Runs before loading because it sets _language, used by T and ShowStatus, and the
        // module-dependent panel visibility.
        ApplyLanguage(navigation.Language);
        await LoadDataAsync();
    }

    public void ApplyLanguage(TranslateX.LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == TranslateX.LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        // Any module key other than the two named ones gets the screener heading.
        HeadingText.Text = T(_module switch { "benchmark_diagnostics" => "Benchmark дијагностика", "realtime_diagnostics" => "Real-time дијагностика", _ => "Универзален скрининг" });
        RefreshButton.Content = T("Освежи");
        StudentBox.Header = T("Ученик");
        SubjectBox.Header = T("Предмет");
        StartDate.Header = T("Почетен датум");
        EndDate.Header = T("Краен датум");
        LoadButton.Content = T(_module == "realtime_diagnostics" ? "Започни дијагностика" : "Подготви прашања");
        SaveButton.Content = T("Зачувај резултат");
        // Real-time mode hides the save button, the date pickers and the batch panel and shows the
        // real-time panel instead; the batch modules do the reverse.
        SaveButton.Visibility = _module == "realtime_diagnostics" ? Visibility.Collapsed : Visibility.Visible;
        StartDate.Visibility = EndDate.Visibility = _module == "realtime_diagnostics" ? Visibility.Collapsed : Visibility.Visible;
        BatchPanel.Visibility = _module == "realtime_diagnostics" ? Visibility.Collapsed : Visibility.Visible;
        RealtimePanel.Visibility = _module == "realtime_diagnostics" ? Visibility.Visible : Visibility.Collapsed;
        QuestionsHeading.Text = T("Прашања");
        SessionsHeading.Text = T("Претходни резултати");
        RealtimeQuestionHeading.Text = T("Прашање");
        RealtimeResponseBox.Header = T("Твој одговор");
        RealtimeCorrectButton.Content = T("Точно");
        RealtimeWrongButton.Content = T("Неточно");
        RealtimeNextButton.Content = T("Следно прашање");
        WeaknessHeading.Text = T("Слаби вештини");
        RealtimeHistoryHeading.Text = T("Историја на одговори");
        // Rewrites the score line so it matches the new language and module.
        UpdateScore();
    }

    private string T(string text) => KindergartenService.Translate(text, _language);

    /// <summary>
    /// Wraps an entity so the ComboBox shows Label through ToString, while Selected can still get
    /// the entity back.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label)
    {
        public override string ToString() => Label;
    }

    /// <summary>
    /// Yields null when nothing is selected or the wrapped value is not a T.
    /// </summary>
    private static T? Selected<T>(ComboBox box) where T : class
        => (box.SelectedItem as ChoiceItem)?.Value as T;

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadDataAsync();

    private async Task LoadDataAsync()
    {
        // Skips the load while another request is running.
        if (_service is null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            var students = _data.Students.OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
            var subjects = _data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
            StudentBox.ItemsSource = students;
            SubjectBox.ItemsSource = subjects;
            // FirstOrDefault gives null for an empty list, leaving the box without a selection.
            StudentBox.SelectedItem = students.FirstOrDefault();
            SubjectBox.SelectedItem = subjects.FirstOrDefault();
            // Drops the previous session's questions and events so old answers are neither scored
            // nor saved against new data.
            _questions = [];
            _events = [];
            QuestionsList.ItemsSource = null;
            BindSessions(_data);
            UpdateScore();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally { SetBusy(false); }
    }

    private async void Load_Click(object sender, RoutedEventArgs e)
    {
        var student = Selected<Almanac_Student>(StudentBox);
        var subject = Selected<Almanac_Subject>(SubjectBox);
        if (_service is null || _busy) return;
        if (student is null || subject is null)
        {
            ShowStatus(T("Избери ученик и предмет."), true);
            return;
        }
        SetBusy(true);
        try
        {
            // Sends the module's read action for the chosen student and subject; the response
            // carries the questions plus either events or past sessions.
            var result = await _service.SaveAsync(new()
            {
                Action = _module switch { "benchmark_diagnostics" => "read_benchmark", "realtime_diagnostics" => "read_realtime_diagnostic", _ => "read_universal_screener" },
                Student_ID = student.ID,
                Subject_ID = subject.ID
            });
            // Sorts easiest first, with ties broken by ID; batch modes keep 20 at most and
            // real-time keeps all. With 35 questions, a benchmark shows the 20 easiest.
            _questions = result.Curriculum_Questions
                .OrderBy(item => item.Difficulty).ThenBy(item => item.ID)
                .Take(_module == "realtime_diagnostics" ? int.MaxValue : 20)
                .Select(item => new QuestionChoice(item)).ToList();
            if (_module == "realtime_diagnostics")
            {
                _events = [.. result.Realtime_Diagnostic_Events];
                BindRealtimeEvents();
                PickNextQuestion();
            }
            else
            {
                QuestionsList.ItemsSource = _questions;
                BindSessions(result);
            }
            // Restarts the session clock on every Load, so Save's duration counts from the latest
            // preparation.
            _startedAt = Stopwatch.GetTimestamp();
            UpdateScore();
            // An empty question list is reported with error severity.
            ShowStatus(_questions.Count == 0 ? T("Нема прашања за избраниот предмет.") : T("Прашањата се подготвени."), _questions.Count == 0);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally { SetBusy(false); }
    }

    private void Question_Checked(object sender, RoutedEventArgs e)
    {
        // The checkbox's Tag holds its QuestionChoice; an unchecked or indeterminate box counts as
        // not correct.
        if (sender is CheckBox box && box.Tag is QuestionChoice choice)
            choice.Correct = box.IsChecked == true;
        UpdateScore();
    }

    private void UpdateScore()
    {
        // Returns early when ScoreText is not yet available.
        if (ScoreText is null) return;
        var total = _questions.Count;
        var correct = _questions.Count(item => item.Correct);
        // Rounds to a whole percent and gives 0 when there are no questions. For example, 7 of 9
        // is 77.8, which shows as 78.
        var percent = total == 0 ? 0 : (int)Math.Round(correct * 100.0 / total);
        ScoreText.Text = $"{percent}% · {T("Точно")}: {correct}/{total}";
        if (_module == "realtime_diagnostics")
            ScoreText.Text = $"SmartScore: {(_events.Count == 0 ? 0 : _events.OrderByDescending(item => item.ID).First().Score_After)}";
        else if (_module == "universal_screener" && total > 0)
            ScoreText.Text += " · " + T(percent < 50 ? "Висок ризик" : percent < 75 ? "Среден ризик" : "Низок ризик");
    }

    private void BindSessions(Almanac_Structure_Data_Out result)
    {
        // Column layout is pipe-separated, and the screener table adds a risk column; rows are
        // ordered newest first by the Created_At string.
        SessionsList.Configure(_module == "benchmark_diagnostics"
            ? "Датум|Резултат|Точни / вкупно"
            : "Датум|Резултат|Ризик|Точни / вкупно");
        SessionsList.ItemsSource = _module == "benchmark_diagnostics"
            ? result.Benchmark_Sessions.OrderByDescending(item => item.Created_At).Select(item => new TableRow(
                item.Created_At ?? "", string.Create(AlmanacValues.Culture(_language), $"{item.Score_Percent:0.##}%"), $"{item.Correct_Count}/{item.Question_Count}")).ToList()
            : result.Screener_Sessions.OrderByDescending(item => item.Created_At).Select(item => new TableRow(
                item.Created_At ?? "", string.Create(AlmanacValues.Culture(_language), $"{item.Score_Percent:0.##}%"), item.Risk_Band ?? "", $"{item.Correct_Count}/{item.Question_Count}")).ToList();
    }

    private void PickNextQuestion()
    {
        if (_questions.Count == 0)
        {
            _currentQuestion = null;
            RealtimeQuestionText.Text = T("Нема прашања за избраниот предмет.");
            RealtimeDifficultyText.Text = string.Empty;
            _questionStartedAt = null;
            return;
        }
        var score = _events.Count == 0 ? 0 : _events.OrderByDescending(item => item.ID).First().Score_After;
        // Maps the latest score to a target difficulty from 1 to 5. For example, 72 gives 4, 85
        // gives 5 and 29 gives 1.
        var target = score >= 85 ? 5 : score >= 70 ? 4 : score >= 50 ? 3 : score >= 30 ? 2 : 1;
        // Prefers questions this student has not answered yet; once every question has an event,
        // the full list is used again so repeats are possible.
        var answered = _events.Select(item => item.Question_ID).ToHashSet();
        var pool = _questions.Where(item => !answered.Contains(item.Question.ID)).ToList();
        if (pool.Count == 0) pool = _questions;
        // Chooses the question whose difficulty is closest to the target, with ties going to the
        // easier one and then the lower ID. For a target of 3 with difficulties 2 and 4 left, the
        // 2 is chosen.
        _currentQuestion = pool.OrderBy(item => Math.Abs(item.Question.Difficulty - target)).ThenBy(item => item.Question.Difficulty).ThenBy(item => item.Question.ID).First().Question;
        RealtimeQuestionText.Text = _currentQuestion.Question_Text;
        RealtimeDifficultyText.Text = $"{T("Тежина")}: {_currentQuestion.Difficulty}";
        RealtimeResponseBox.Text = string.Empty;
        // Starts timing this question for the next saved event.
        _questionStartedAt = Stopwatch.GetTimestamp();
    }

    private void BindRealtimeEvents()
    {
        // History is listed newest first, showing each answer's score change.
        RealtimeEventsList.ItemsSource = _events.OrderByDescending(item => item.ID).Select(item => new TableRow(
            item.Created_At ?? "", item.Correct ? T("Точно") : T("Неточно"), $"{item.Score_Before} → {item.Score_After}")).ToList();
        RealtimeAccuracyText.Text = $"{T("Точност")}: {_events.Count(item => item.Correct)}/{_events.Count}";
        // Groups wrong answers by curriculum node and lists the six nodes with the most errors.
        // The title comes from _data, or the node ID as text when no node matches.
        WeaknessList.ItemsSource = _events.Where(item => !item.Correct).GroupBy(item => item.Curriculum_Node_ID)
            .OrderByDescending(group => group.Count()).Take(6)
            .Select(group => new TableRow(
                _data?.Curriculum_Nodes.FirstOrDefault(node => node.ID == group.Key)?.Title ?? group.Key.ToString(),
                $"{group.Count()}"))
            .ToList();
        UpdateScore();
    }

    /// <summary>
    /// Moves on without saving anything; it clears the response box and restarts the question
    /// timer.
    /// </summary>
    private void RealtimeNext_Click(object sender, RoutedEventArgs e) => PickNextQuestion();

    private async void RealtimeCorrect_Click(object sender, RoutedEventArgs e) => await SaveRealtimeEventAsync(true);

    private async void RealtimeWrong_Click(object sender, RoutedEventArgs e) => await SaveRealtimeEventAsync(false);

    private async Task SaveRealtimeEventAsync(bool correct)
    {
        var student = Selected<Almanac_Student>(StudentBox);
        var subject = Selected<Almanac_Subject>(SubjectBox);
        if (_service is null || _busy) return;
        if (student is null || subject is null || _currentQuestion is null)
        {
            ShowStatus(T("Прво започни real-time дијагностика."), true);
            return;
        }
        // Seconds since the question was shown, clamped to 0 through 86400 and truncated to an
        // int; 0 when no timer is running.
        var duration = _questionStartedAt is null ? 0
            : (int)Math.Clamp(Stopwatch.GetElapsedTime(_questionStartedAt.Value).TotalSeconds, 0, 86400);
        SetBusy(true);
        try
        {
            var result = await _service.SaveAsync(new()
            {
                Action = "save_realtime_diagnostic_event",
                Student_ID = student.ID,
                Subject_ID = subject.ID,
                Question_ID = _currentQuestion.ID,
                Correct = correct,
                Response_Text = RealtimeResponseBox.Text,
                Duration_Seconds = duration
            });
            // The save response replaces the question list, with no cap, and the events, so the
            // next pick uses the updated score.
            _questions = result.Curriculum_Questions
                .OrderBy(item => item.Difficulty).ThenBy(item => item.ID)
                .Select(item => new QuestionChoice(item)).ToList();
            _events = [.. result.Realtime_Diagnostic_Events];
            BindRealtimeEvents();
            PickNextQuestion();
            ShowStatus(T("Real-time настанот е зачуван."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally { SetBusy(false); }
    }

    private async void Save_Click(object sender, RoutedEventArgs e)
    {
        var student = Selected<Almanac_Student>(StudentBox);
        var subject = Selected<Almanac_Subject>(SubjectBox);
        if (_service is null || _busy) return;
        // Saving needs a prepared question list, even when no answer is ticked.
        if (student is null || subject is null || _questions.Count == 0)
        {
            ShowStatus(T("Прво подготви прашања."), true);
            return;
        }
        // One record per question, including whether it was marked correct, serialized below into
        // Details_JSON.
        var details = _questions.Select(item => new
        {
            Curriculum_Question_ID = item.Question.ID,
            Curriculum_Node_ID = item.Question.Curriculum_Node_ID,
            Difficulty = item.Question.Difficulty,
            Correct = item.Correct,
            Prompt = item.Question.Question_Text,
            Answer_Key = item.Question.Answer_Key
        }).ToList();
        var duration = _startedAt is null ? 0
            : (int)Math.Clamp(Stopwatch.GetElapsedTime(_startedAt.Value).TotalSeconds, 0, 86400);
        SetBusy(true);
        try
        {
            var result = await _service.SaveAsync(new()
            {
                Action = _module == "benchmark_diagnostics" ? "save_benchmark" : "save_universal_screener",
                Student_ID = student.ID,
                Subject_ID = subject.ID,
                Start_Date = StartDate.Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                End_Date = EndDate.Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                Question_Count = _questions.Count,
                Correct_Count = _questions.Count(item => item.Correct),
                Duration_Seconds = duration,
                Details_JSON = JsonSerializer.Serialize(details)
            });
            // Rebinds the history from the response; the current questions and ticks stay as they
            // are.
            BindSessions(result);
            UpdateScore();
            ShowStatus(T("Резултатот е зачуван."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally { SetBusy(false); }
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        // Disables every action button, the real-time ones included, for as long as a request
        // runs.
        RefreshButton.IsEnabled = LoadButton.IsEnabled = SaveButton.IsEnabled = RealtimeCorrectButton.IsEnabled = RealtimeWrongButton.IsEnabled = RealtimeNextButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        // Status text passes through the language translation, and the error flag only selects the
        // InfoBar severity.
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// Pairs a question with the mutable Correct flag that the checkboxes set; Label shows
    /// difficulty, text and answer key.
    /// </summary>
    public sealed class QuestionChoice(Almanac_Curriculum_Question question)
    {
        public Almanac_Curriculum_Question Question { get; } = question;
        public bool Correct { get; set; }
        public string Label => $"{Question.Difficulty} · {Question.Question_Text} · {Question.Answer_Key}";
    }
}
