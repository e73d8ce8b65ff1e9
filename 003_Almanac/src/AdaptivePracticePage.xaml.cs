/*
 * Drives a practice screen where a user picks a student and a curriculum skill, loads that pair's
 * progress and next question from the workspace service, records right or wrong answers with their
 * timing, and saves a personal target score. Navigation creates the service and triggers a full
 * read. The subject, area, topic and skill boxes are then filled as a cascade from that snapshot.
 * Starting practice, saving a goal and saving an attempt each send one action through SaveAsync
 * and render the reply with ApplyPracticeResult. The _busy flag shields all of these calls from
 * overlapping, and the captured question fields tie each answer to the question it belongs to.
 */
using System.Diagnostics;
using System.Globalization;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;

namespace Almanac;

public sealed partial class AdaptivePracticePage : Page
{
    /// <summary>
    /// Stays null until navigation supplies a workspace whose role may open this section; the load
    /// and save methods return early while it is null.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// Snapshot from the last successful ReadAsync; the Bind methods do nothing until it is set.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    /// <summary>
    /// The question on screen, together with the student and skill it was loaded for. Attempts are
    /// saved against these captured values rather than the current box selections, so changing a
    /// box after loading does not redirect an answer.
    /// </summary>
    private Almanac_Curriculum_Question? _question;
    private Almanac_Student? _questionStudent;
    private Almanac_Curriculum_Node? _questionSkill;
    /// <summary>
    /// Stopwatch timestamp taken when a question is shown; null when none is shown, which makes the
    /// saved duration 0.
    /// </summary>
    private long? _questionStartedAt;
    private LanguageX _language;
    /// <summary>
    /// Set by SetBusy around each service call; while it is true, further clicks are dropped rather
    /// than queued.
    /// </summary>
    private bool _busy;

    public AdaptivePracticePage()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Parents are redirected, and roles that fail CanOpen get a page with no service, so nothing
    /// loads. The goal fields get defaults of 80 and today plus 14 days before the first load,
    /// which may overwrite them with a saved goal.
    /// </summary>
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolModuleNavigation workspace) return;
        if (workspace.School.Role == User_Role.Parent)
        {
            // The with expression copies the navigation record, changing only Section.
            Frame.Navigate(typeof(RestrictedSchoolPortalPage), workspace with { Section = "adaptive_practice" });
            return;
        }
        if (!SchoolWorkspaceService.CanOpen(workspace.School.Role, "adaptive_practice")) return;
        _service = new SchoolWorkspaceService(workspace.User, workspace.School, "adaptive_practice");
        GoalScoreBox.Text = "80";
        GoalDueDate.Date = AlmanacValues.TodayForPicker.AddDays(14);
        ApplyLanguage(workspace.Language);
        await LoadAsync();
    }

    /// <summary>
    /// The goal status is reset only while no question is loaded, so an active goal's status text
    /// survives a language switch; recommendations are rebound so their "new" labels are
    /// retranslated.
    /// </summary>
    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Адаптивна практика");
        RefreshButton.Content = T("Освежи");
        StudentBox.Header = T("Ученик");
        SubjectBox.Header = T("Предмет");
        AreaBox.Header = T("Област");
        TopicBox.Header = T("Тема");
        SkillBox.Header = T("Вештина");
        StartButton.Content = T("Започни практика");
        RecommendationsHeading.Text = T("Препорачани вештини");
        QuestionHeading.Text = T("Прашање");
        ResponseBox.Header = T("Твој одговор");
        CorrectButton.Content = T("Точно");
        WrongButton.Content = T("Неточно");
        AttemptsHeading.Text = T("Обиди");
        GoalHeading.Text = T("Лична цел");
        GoalScoreBox.Header = T("Цел SmartScore");
        GoalDueDate.Header = T("Рок");
        GoalNoteBox.Header = T("Забелешка");
        SaveGoalButton.Content = T("Зачувај цел");
        if (_question is null) GoalStatusText.Text = T("Нема поставена цел за оваа вештина.");
        BindRecommendations();
    }

    private string T(string text) => KindergartenService.Translate(text, _language);
    /// <summary>
    /// Returns null when nothing is selected or when the selected item's Value is not a T.
    /// </summary>
    private static T? Selected<T>(ComboBox box) where T : class => (box.SelectedItem as ChoiceItem)?.Value as T;
    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    /// <summary>
    /// Rereads the whole workspace, refills the student and subject boxes sorted by name, selects
    /// the first of each, and rebuilds the cascade and the recommendations from the new snapshot.
    /// </summary>
    private async Task LoadAsync()
    {
        if (_service is null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            var students = _data.Students.OrderBy(item => item.Display_Name)
                .Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
            var subjects = _data.Subjects.OrderBy(item => item.Title)
                .Select(item => new ChoiceItem(item, item.Title)).ToList();
            StudentBox.ItemsSource = students;
            SubjectBox.ItemsSource = subjects;
            StudentBox.SelectedItem = students.FirstOrDefault();
            SubjectBox.SelectedItem = subjects.FirstOrDefault();
            BindAreas();
            BindRecommendations();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception error)
        {
            EditConflictPresentation.ClearSelection(this, error);
            ShowStatus(error.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void StudentBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindRecommendations();
    }

    private void SubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindAreas();
        BindRecommendations();
    }

    private void AreaBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindTopics();
    }

    private void TopicBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        BindSkills();
    }

    /// <summary>
    /// Areas are the selected subject's nodes of type "area", compared case-insensitively and
    /// ordered by Sequence_No, then Title. The first area is selected and the chain continues down
    /// to topics and skills, so a subject with no areas leaves all three lower boxes empty.
    /// </summary>
    private void BindAreas()
    {
        if (_data is null) return;
        var subject = Selected<Almanac_Subject>(SubjectBox);
        var areas = _data.Curriculum_Nodes.Where(item => subject is not null &&
            item.Subject_ID == subject.ID && string.Equals(item.Node_Type, "area", StringComparison.OrdinalIgnoreCase))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
        AreaBox.ItemsSource = areas;
        AreaBox.SelectedItem = areas.FirstOrDefault();
        BindTopics();
    }

    private void BindTopics()
    {
        if (_data is null) return;
        var area = Selected<Almanac_Curriculum_Node>(AreaBox);
        // Topics are the children of the selected area, linked through Parent_ID.
        var topics = _data.Curriculum_Nodes.Where(item => area is not null && item.Parent_ID == area.ID &&
            string.Equals(item.Node_Type, "topic", StringComparison.OrdinalIgnoreCase))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
        TopicBox.ItemsSource = topics;
        TopicBox.SelectedItem = topics.FirstOrDefault();
        BindSkills();
    }

    private void BindSkills()
    {
        if (_data is null) return;
        var topic = Selected<Almanac_Curriculum_Node>(TopicBox);
        // Skills are the children of the selected topic; the first one is preselected, so Start
        // works without any further choice.
        var skills = _data.Curriculum_Nodes.Where(item => topic is not null && item.Parent_ID == topic.ID &&
            string.Equals(item.Node_Type, "skill", StringComparison.OrdinalIgnoreCase))
            .OrderBy(item => item.Sequence_No).ThenBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
        SkillBox.ItemsSource = skills;
        SkillBox.SelectedItem = skills.FirstOrDefault();
    }

    /// <summary>
    /// Ranks the skills of the selected subject, or of every subject when none is selected, for the
    /// selected student. Untried skills come first, then scores under 70, then under 100, then 100
    /// and above; ties go by ascending score and then Sequence_No, and only the top 8 are kept.
    /// Example: untried A, B at 45, C at 85 and D at 100 list as A, B, C, D.
    /// </summary>
    private void BindRecommendations()
    {
        if (_data is null) return;
        var student = Selected<Almanac_Student>(StudentBox);
        var subject = Selected<Almanac_Subject>(SubjectBox);
        if (student is null) { RecommendationsList.ItemsSource = null; return; }
        // A student can hold several states for one node; only the one with the latest
        // Last_Attempt_At is used.
        var states = _data.Practice_States.Where(item => item.Student_ID == student.ID)
            .GroupBy(item => item.Curriculum_Node_ID).ToDictionary(group => group.Key,
            group => group.OrderByDescending(item => item.Last_Attempt_At).First());
        RecommendationsList.ItemsSource = _data.Curriculum_Nodes
            .Where(item => item.Node_Type == "skill" && (subject is null || item.Subject_ID == subject.ID))
            .Select(item => new { Skill = item, State = states.GetValueOrDefault(item.ID) })
            .OrderBy(item => item.State is null ? 0 : item.State.Smart_Score < 70 ? 1 : item.State.Smart_Score < 100 ? 2 : 3)
            .ThenBy(item => item.State?.Smart_Score ?? 0).ThenBy(item => item.Skill.Sequence_No).Take(8)
            .Select(item => new ChoiceItem(item.Skill, $"{item.Skill.Title} · {(item.State is null ? T("Ново") : item.State.Smart_Score.ToString())}", item.State is null ? T("Ново") : item.State.Smart_Score.ToString()))
            .ToList();
    }

    /// <summary>
    /// Walks up from the chosen skill through Parent_ID to its topic and area. The boxes are then
    /// set from subject down to skill, so each lower box is searched after its parent has been
    /// chosen. The casts hold because each box is filled only with items of that type.
    /// </summary>
    private async void RecommendationsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if ((RecommendationsList.SelectedItem as ChoiceItem)?.Value is not Almanac_Curriculum_Node skill || _data is null) return;
        var topic = _data.Curriculum_Nodes.FirstOrDefault(item => item.ID == skill.Parent_ID);
        var area = _data.Curriculum_Nodes.FirstOrDefault(item => item.ID == topic?.Parent_ID);
        SubjectBox.SelectedItem = SubjectBox.Items.OfType<ChoiceItem>().FirstOrDefault(item => ((Almanac_Subject)item.Value!).ID == skill.Subject_ID);
        AreaBox.SelectedItem = AreaBox.Items.OfType<ChoiceItem>().FirstOrDefault(item => ((Almanac_Curriculum_Node)item.Value!).ID == area?.ID);
        TopicBox.SelectedItem = TopicBox.Items.OfType<ChoiceItem>().FirstOrDefault(item => ((Almanac_Curriculum_Node)item.Value!).ID == topic?.ID);
        SkillBox.SelectedItem = SkillBox.Items.OfType<ChoiceItem>().FirstOrDefault(item => ((Almanac_Curriculum_Node)item.Value!).ID == skill.ID);
        await LoadPracticeAsync();
    }

    private async void Start_Click(object sender, RoutedEventArgs e) => await LoadPracticeAsync();

    /// <summary>
    /// Sends "read_adaptive" for the chosen pair. The pair is captured only after a successful
    /// reply, so a failed load keeps the previous question's student and skill.
    /// </summary>
    private async Task LoadPracticeAsync()
    {
        var student = Selected<Almanac_Student>(StudentBox);
        var skill = Selected<Almanac_Curriculum_Node>(SkillBox);
        if (_service is null || _busy) return;
        if (student is null || skill is null) { ShowStatus(T("Избери ученик и вештина."), true); return; }
        SetBusy(true);
        try
        {
            var result = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "read_adaptive",
                Student_ID = student.ID,
                Curriculum_Node_ID = skill.ID
            });
            ApplyPracticeResult(result);
            _questionStudent = student;
            _questionSkill = skill;
            FeedbackText.Text = T("Одговори на прашањето за да добиеш повратна информација.");
            ShowStatus(T("Практиката е подготвена."), false);
        }
        catch (Exception error)
        {
            EditConflictPresentation.ClearSelection(this, error);
            ShowStatus(error.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// Totals come from the first practice state when one is returned; otherwise they are counted
    /// from the attempt list. Example: 7 correct out of 9 gives 77.8, shown as 78%. A total of 0
    /// shows 0% instead of dividing, and negative durations add 0 to the time, which is shown in
    /// "c" format, so 125 s displays as 00:02:05.
    /// </summary>
    private void ApplyPracticeResult(Almanac_Structure_Data_Out result)
    {
        var state = result.Practice_States.FirstOrDefault();
        var attempts = result.Practice_Attempts;
        var total = state?.Attempts ?? attempts.Count;
        var correct = state?.Correct_Count ?? attempts.Count(item => item.Correct);
        var seconds = attempts.Sum(item => Math.Max(0, item.Duration_Seconds));
        ScoreText.Text = $"SmartScore: {state?.Smart_Score ?? 0} · {state?.Proficiency_Level ?? "start"}";
        SummaryText.Text = $"{T("Обиди")}: {total} · {T("Точност")}: {(total == 0 ? 0 : (int)Math.Round(correct * 100.0 / total))}% · " +
            $"{T("Конзистентност")}: {state?.Streak ?? 0} · {T("Време")}: {TimeSpan.FromSeconds(seconds).ToString("c", CultureInfo.InvariantCulture)}";
        AttemptsList.ItemsSource = attempts.Select(item => new TableRow(item.Attempted_At ?? "",
            (item.Correct ? T("Точно") : T("Неточно")) ?? "", $"{item.Score_Before} → {item.Score_After}", $"{item.Duration_Seconds}s")).ToList();
        // The goal with the latest Updated_At wins. Its due date is copied to the picker only when
        // it parses; otherwise the picker keeps its previous date.
        var goal = result.Practice_Goals.OrderByDescending(item => item.Updated_At).FirstOrDefault();
        if (goal is null)
        {
            GoalStatusText.Text = T("Нема поставена цел за оваа вештина.");
        }
        else
        {
            GoalScoreBox.Text = goal.Target_Score.ToString(CultureInfo.InvariantCulture);
            GoalNoteBox.Text = goal.Note;
            if (AlmanacValues.TryCalendarDate(goal.Due_Date, out var dueDate)) GoalDueDate.Date = AlmanacValues.ForPicker(dueDate);
            GoalStatusText.Text = $"{T("Активна цел")}: {goal.Target_Score} · {goal.Due_Date}";
        }

        _question = result.Next_Practice_Question;
        // An ID of 0 or less counts as no question. Each shown question restarts the timer,
        // including the next question returned after an attempt or a goal save.
        if (_question is null || _question.ID <= 0)
        {
            QuestionText.Text = T("Нема прашања за избраната вештина.");
            DifficultyText.Text = string.Empty;
            _questionStartedAt = null;
        }
        else
        {
            QuestionText.Text = _question.Question_Text;
            DifficultyText.Text = $"{T("Тежина")}: {_question.Difficulty}";
            _questionStartedAt = Stopwatch.GetTimestamp();
        }
    }

    /// <summary>
    /// Example: "150" saves 100, "0" saves 1, and text that is not an integer saves 80. An empty
    /// date picker sends a null Due_Date.
    /// </summary>
    private async void SaveGoal_Click(object sender, RoutedEventArgs e)
    {
        var student = Selected<Almanac_Student>(StudentBox);
        var skill = Selected<Almanac_Curriculum_Node>(SkillBox);
        if (_service is null || _busy) return;
        if (student is null || skill is null) { ShowStatus(T("Избери ученик и вештина."), true); return; }
        var target = int.TryParse(GoalScoreBox.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var score)
            ? Math.Clamp(score, 1, 100) : 80;
        SetBusy(true);
        try
        {
            var result = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "save_goal",
                Student_ID = student.ID,
                Curriculum_Node_ID = skill.ID,
                Target_Score = target,
                Due_Date = GoalDueDate.Date?.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                Note = GoalNoteBox.Text
            });
            ApplyPracticeResult(result);
            _questionStudent = student;
            _questionSkill = skill;
            BindRecommendations();
            ShowStatus(T("Целта е зачувана."), false);
        }
        catch (Exception error)
        {
            EditConflictPresentation.ClearSelection(this, error);
            ShowStatus(error.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private async void Correct_Click(object sender, RoutedEventArgs e) => await SaveAttemptAsync(true);
    private async void Wrong_Click(object sender, RoutedEventArgs e) => await SaveAttemptAsync(false);

    /// <summary>
    /// The answered question is copied before the call because ApplyPracticeResult replaces
    /// _question with the next question, while the feedback must describe the question that was
    /// answered.
    /// </summary>
    private async Task SaveAttemptAsync(bool correct)
    {
        var student = _questionStudent;
        var skill = _questionSkill;
        if (_service is null || _busy) return;
        if (student is null || skill is null || _question is null || _question.ID <= 0) { ShowStatus(T("Прво вчитај прашање."), true); return; }
        var answered = _question;
        var response = ResponseBox.Text;
        // Elapsed time is clamped to between 0 and 86,400 seconds, which is one day, and then
        // truncated to whole seconds.
        var duration = _questionStartedAt is null ? 0 : (int)Math.Clamp(Stopwatch.GetElapsedTime(_questionStartedAt.Value).TotalSeconds, 0, 86_400);
        SetBusy(true);
        try
        {
            var result = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "save_practice_attempt",
                Student_ID = student.ID,
                Curriculum_Node_ID = skill.ID,
                Question_ID = answered.ID,
                Correct = correct,
                Response_Text = response,
                Duration_Seconds = duration
            });
            // The response is cleared only after a successful save, so a failed save leaves the
            // typed answer in place for a retry.
            ResponseBox.Text = string.Empty;
            ApplyPracticeResult(result);
            FeedbackText.Text = BuildFeedback(answered, response, correct);
            BindRecommendations();
            ShowStatus(T(correct ? "Одговорот е зачуван како точен." : "Одговорот е зачуван како неточен."), false);
        }
        catch (Exception error)
        {
            EditConflictPresentation.ClearSelection(this, error);
            ShowStatus(error.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    /// <summary>
    /// Joins the feedback lines with newlines and drops any line that is empty or whitespace, so a
    /// correct answer without an explanation shows only the short confirmation.
    /// </summary>
    private string BuildFeedback(Almanac_Curriculum_Question question, string response, bool correct)
    {
        if (correct) return string.Join(Environment.NewLine, new[] { T("Точно. Продолжи со следното прашање."), question.Explanation }
            .Where(item => !string.IsNullOrWhiteSpace(item)));
        return string.Join(Environment.NewLine, new[]
        {
            T("Неточно. Провери ја разликата пред да продолжиш."),
            T("Твој одговор") + ": " + response,
            T("Точен одговор") + ": " + question.Answer_Key,
            T("Објаснување") + ": " + question.Explanation
        }.Where(item => !string.IsNullOrWhiteSpace(item)));
    }

    /// <summary>
    /// All five action buttons are switched together, so no second request can start from the UI
    /// while one is in flight.
    /// </summary>
    private void SetBusy(bool busy)
    {
        _busy = busy;
        RefreshButton.IsEnabled = StartButton.IsEnabled = SaveGoalButton.IsEnabled = CorrectButton.IsEnabled = WrongButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    /// <summary>
    /// Every message, including exception text, is run through the translation lookup before it is
    /// shown.
    /// </summary>
    private void ShowStatus(string message, bool error)
    {
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// Wraps a domain object for the boxes and lists. ToString returns Label so that the item
    /// displays its text. Score carries the bare score or the "new" text for recommendation items
    /// and is empty everywhere else.
    /// </summary>
    private sealed record ChoiceItem(object? Value, string Label, string Score = "")
    {
        public override string ToString() => Label;
    }
}
