/*
 * Browses and edits a curriculum hierarchy of subjects, areas, topics and skills, together with
 * each skill's linked resources and practice questions. Navigation creates a workspace service and
 * loads a full snapshot into _data. The subject box then drives a cascade: RefreshTree fills
 * areas, RefreshTopics fills topics and RefreshSkills fills skills, and each level selects its
 * first item and then refreshes the level below it. Search text and the resource filter are
 * reduced to one set of matching skill IDs, and areas and topics stay listed when a skill beneath
 * them matches. Saves go through SaveAsync, which replaces _data with the service's response,
 * while _busy disables the action buttons.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

public sealed partial class CurriculumContentPage : Page
{
    /// <summary>
    /// Records the current selection path and the number of listed questions for a feedback report,
    /// with 0 for any level that has no selection.
    /// </summary>
    public IReadOnlyDictionary<string, object?> CreateFeedbackSnapshot()
    {
        var subject = Selected<Almanac_Subject>(SubjectBox);
        var area = Selected<Almanac_Curriculum_Node>(AreasList);
        var topic = Selected<Almanac_Curriculum_Node>(TopicsList);
        var skill = Selected<Almanac_Curriculum_Node>(SkillsList);
        return new Dictionary<string, object?>
        {
            ["window"] = nameof(CurriculumContentPage),
            ["subject_id"] = subject?.ID ?? 0,
            ["area_id"] = area?.ID ?? 0,
            ["topic_id"] = topic?.ID ?? 0,
            ["skill_id"] = skill?.ID ?? 0,
            ["questions_loaded"] = QuestionsList.Items.Count
        };
    }

    /// <summary>
    /// Set only when navigation passes a SchoolModuleNavigation whose role may open the curriculum
    /// module; while it is null, loads and saves return without doing anything.
    /// </summary>
    private SchoolWorkspaceService? _service;
    /// <summary>
    /// The latest snapshot from the service. Each load and save replaces it wholesale, while
    /// question loads swap only its question list.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    /// <summary>
    /// Incremented at the start of each question load. A load whose number no longer matches when
    /// its response arrives drops that response.
    /// </summary>
    private int _questionLoadVersion;
    /// <summary>
    /// Set for the duration of a load or save. LoadAsync and SaveAsync return early while it is
    /// set, so an overlapping request is dropped rather than queued, and no status is shown for it.
    /// </summary>
    private bool _busy;

    public CurriculumContentPage()
    {
        InitializeComponent();
    }

    /// <summary>
    /// An unsupported parameter, or a role without curriculum access, returns before _service is
    /// created, so every later load and save does nothing.
    /// </summary>
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        if (e.Parameter is not SchoolModuleNavigation context
            || !SchoolWorkspaceService.CanOpen(context.School.Role, "curriculum"))
        {
            return;
        }
        _service = new SchoolWorkspaceService(context.User, context.School, "curriculum");
        DifficultyBox.Text = "1";
        // The catalogue import is offered only to administrators.
        ImportUsButton.Visibility = SchoolModuleAccess.IsAdministrator(context.School.Role)
            ? Visibility.Visible
            : Visibility.Collapsed;
        // Language is applied before the first load; the RefreshTree call inside ApplyLanguage
        // does nothing yet because _data is still null.
        ApplyLanguage(context.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        HeadingText.Text = T("Наставна содржина");
        RefreshButton.Content = T("Освежи");
        ImportUsButton.Content = T("Увези US K-5 каталог");
        SubjectBox.Header = T("Предмет");
        SearchBox.Header = T("Пребарај");
        ResourceFilterBox.Header = T("Ресурс");
        DifficultyFilterBox.Header = T("Тежина");
        AreasHeading.Text = T("Области");
        TopicsHeading.Text = T("Теми");
        SkillsHeading.Text = T("Вештини");
        QuestionsHeading.Text = T("Прашања");
        AreaTitleBox.Header = T("Нова област");
        TopicTitleBox.Header = T("Нова тема");
        SkillTitleBox.Header = T("Нова вештина");
        AddAreaButton.Content = T("Додај област");
        AddTopicButton.Content = T("Додај тема");
        AddSkillButton.Content = T("Додај вештина");
        NewQuestionButton.Content = T("Ново прашање");
        QuestionTextBox.Header = T("Текст на прашање");
        AnswerKeyBox.Header = T("Точен одговор");
        ExplanationBox.Header = T("Објаснување");
        DifficultyBox.Header = T("Тежина 1–5");
        SaveQuestionButton.Content = T("Зачувај прашање");
        // Each filter item keeps a fixed English key as its Value, which MatchingSkills switches
        // on, and a translated Label for display, so only the label depends on the language.
        ResourceFilterBox.ItemsSource = new[]
        {
            new ChoiceItem("All", T("Сите")),
            new ChoiceItem("Video", T("Видео")),
            new ChoiceItem("Text", T("Текст")),
            new ChoiceItem("Step-by-step", T("Чекор по чекор")),
            new ChoiceItem("Lesson plan", T("План за час")),
            new ChoiceItem("Framework", T("Рамка"))
        };
        // Rebuilding the item sources resets both filters to their first entry, which is "All", so
        // a change of language discards the filter choices.
        ResourceFilterBox.SelectedIndex = 0;
        // Difficulty options are plain strings, and BindQuestions reads them back as strings.
        DifficultyFilterBox.ItemsSource = new[] { "All", "1", "2", "3", "4", "5" };
        DifficultyFilterBox.SelectedIndex = 0;
        RefreshTree();
    }

    private string T(string text)
        => KindergartenService.Translate(text, _language);

    private void UpdateBreadcrumb()
    {
        // Blank levels are dropped before joining, so with only a subject and an area chosen the
        // text is "Subject  ›  Area".
        BreadcrumbText.Text = string.Join("  ›  ", new[]
        {
            Selected<Almanac_Subject>(SubjectBox)?.Title,
            Selected<Almanac_Curriculum_Node>(AreasList)?.Title,
            Selected<Almanac_Curriculum_Node>(TopicsList)?.Title,
            Selected<Almanac_Curriculum_Node>(SkillsList)?.Title
        }.Where(value => !string.IsNullOrWhiteSpace(value)));
    }

    private void CurriculumStage_Click(object sender, ItemClickEventArgs e)
    {
        if (sender is not ListView list)
        {
            return;
        }
        list.SelectedItem = e.ClickedItem;
        // Areas map to tab 1, topics to tab 2, and any other list, meaning skills, to tab 3.
        SectionTabs.SelectedIndex = list == AreasList ? 1 : list == TopicsList ? 2 : 3;
        UpdateBreadcrumb();
    }

    /// <summary>
    /// Both overloads unwrap the ChoiceItem wrapper. They give null when nothing is selected or
    /// when the wrapped value is of another type.
    /// </summary>
    private static T? Selected<T>(ComboBox box) where T : class
        => (box.SelectedItem as ChoiceItem)?.Value as T;

    private static T? Selected<T>(ListView list) where T : class
        => (list.SelectedItem as ChoiceItem)?.Value as T;

    private async void Refresh_Click(object sender, RoutedEventArgs e)
        => await LoadAsync();

    private async Task LoadAsync()
    {
        if (_service is null || _busy)
        {
            return;
        }
        // The subject is captured before reloading so that the same subject can be selected again
        // in the new data.
        var subjectId = Selected<Almanac_Subject>(SubjectBox)?.ID;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            var subjects = _data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
            SubjectBox.ItemsSource = subjects;
            // Falls back to the first subject by title when the previous subject is not in the new
            // list.
            SubjectBox.SelectedItem = subjects.FirstOrDefault(item => ((Almanac_Subject)item.Value!).ID == subjectId)
                ?? subjects.FirstOrDefault();
            RefreshTree();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception exception)
        {
            // The exception goes to EditConflictPresentation before its message is shown.
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void SubjectBox_SelectionChanged(object sender, SelectionChangedEventArgs e) => RefreshTree();
    private void SearchBox_TextChanged(object sender, TextChangedEventArgs e) => RefreshTree();
    /// <summary>
    /// Filters decide both which skills appear and which questions are listed, so both are rebuilt.
    /// </summary>
    private void FilterBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        RefreshTree();
        BindQuestions();
    }
    /// <summary>
    /// A change at one level refreshes only the levels below it.
    /// </summary>
    private void AreasList_SelectionChanged(object sender, SelectionChangedEventArgs e) => RefreshTopics();
    private void TopicsList_SelectionChanged(object sender, SelectionChangedEventArgs e) => RefreshSkills();

    /// <summary>
    /// An area is listed when the search is blank, when its own text matches, or when it is the
    /// grandparent of a matching skill. topicIds holds the parents of matching skills and areaIds
    /// holds their parents. For example, a search that matches only skill S under topic T under
    /// area A keeps A, even though A's title lacks the term.
    /// </summary>
    private void RefreshTree()
    {
        if (_data is null)
        {
            return;
        }
        var subject = Selected<Almanac_Subject>(SubjectBox);
        var matchingSkills = MatchingSkills();
        var topicIds = _data.Curriculum_Nodes
            .Where(item => matchingSkills.Contains(item.ID))
            .Select(item => item.Parent_ID)
            .ToHashSet();
        var areaIds = _data.Curriculum_Nodes
            .Where(item => topicIds.Contains(item.ID))
            .Select(item => item.Parent_ID)
            .ToHashSet();
        var areas = _data.Curriculum_Nodes
            .Where(item => subject is not null
                           && item.Subject_ID == subject.ID
                           && item.Node_Type == "area"
                           && (string.IsNullOrWhiteSpace(SearchBox.Text)
                               || Matches(item.Title, item.Code, item.Description)
                               || areaIds.Contains(item.ID)))
            .OrderBy(item => item.Sequence_No)
            .Select(item => new ChoiceItem(item, item.Title))
            .ToList();
        AreasList.ItemsSource = areas;
        // Always selects the first area, so a rebuild loses any earlier area choice.
        AreasList.SelectedItem = areas.FirstOrDefault();
        RefreshTopics();
    }

    private void RefreshTopics()
    {
        if (_data is null)
        {
            return;
        }
        var area = Selected<Almanac_Curriculum_Node>(AreasList);
        var matchingSkills = MatchingSkills();
        var topicIds = _data.Curriculum_Nodes
            .Where(item => matchingSkills.Contains(item.ID))
            .Select(item => item.Parent_ID)
            .ToHashSet();
        // Topics follow the same rule as areas, one level down: blank search, an own-text match,
        // or being the parent of a matching skill.
        var topics = _data.Curriculum_Nodes
            .Where(item => area is not null
                           && item.Parent_ID == area.ID
                           && item.Node_Type == "topic"
                           && (string.IsNullOrWhiteSpace(SearchBox.Text)
                               || Matches(item.Title, item.Code, item.Description)
                               || topicIds.Contains(item.ID)))
            .OrderBy(item => item.Sequence_No)
            .Select(item => new ChoiceItem(item, item.Title))
            .ToList();
        TopicsList.ItemsSource = topics;
        TopicsList.SelectedItem = topics.FirstOrDefault();
        RefreshSkills();
    }

    private void RefreshSkills()
    {
        if (_data is null)
        {
            return;
        }
        var topic = Selected<Almanac_Curriculum_Node>(TopicsList);
        var matchingSkills = MatchingSkills();
        // Unlike areas and topics, a skill must itself be in the matching set. A resource filter
        // or a search can therefore leave a listed topic with no skills.
        var skills = _data.Curriculum_Nodes
            .Where(item => topic is not null && item.Parent_ID == topic.ID && item.Node_Type == "skill"
                           && matchingSkills.Contains(item.ID))
            .OrderBy(item => item.Sequence_No)
            .Select(item => new ChoiceItem(item, item.Title))
            .ToList();
        SkillsList.ItemsSource = skills;
        SkillsList.SelectedItem = skills.FirstOrDefault();
        UpdateBreadcrumb();
    }

    /// <summary>
    /// A skill matches when it passes both the resource filter and the search. The search checks
    /// the skill's title, code and description, or the title, provider, URL and description of any
    /// linked resource.
    /// </summary>
    private HashSet<int> MatchingSkills()
    {
        if (_data is null)
        {
            return new HashSet<int>();
        }
        // No selection counts as "All".
        var resource = (ResourceFilterBox.SelectedItem as ChoiceItem)?.Value as string ?? "All";
        // "All" yields an empty type list and is let through by the resource == "All" test
        // instead. "Text" accepts either text_lesson or textbook_curriculum, and types are
        // compared case-insensitively.
        var types = resource switch
        {
            "Video" => new[] { "video_lesson" },
            "Text" => new[] { "text_lesson", "textbook_curriculum" },
            "Step-by-step" => new[] { "step_by_step" },
            "Lesson plan" => new[] { "lesson_plan" },
            "Framework" => new[] { "framework" },
            _ => Array.Empty<string>()
        };
        var mapped = _data.Curriculum_Resource_Map
            .Where(item => types.Contains(item.Relationship_Type, StringComparer.OrdinalIgnoreCase))
            .Select(item => item.Curriculum_Node_ID)
            .ToHashSet();
        return _data.Curriculum_Nodes
            .Where(item => item.Node_Type == "skill"
                           && (resource == "All" || mapped.Contains(item.ID))
                           && (string.IsNullOrWhiteSpace(SearchBox.Text)
                               || Matches(item.Title, item.Code, item.Description)
                               || SkillResources(item.ID).Any(r => Matches(r.Title, r.Provider, r.Url, r.Description))))
            .Select(item => item.ID)
            .ToHashSet();
    }

    private bool Matches(params string?[] values)
    {
        // The term is trimmed, and the test is a case-insensitive substring match. A blank term
        // matches everything, and a null value never matches.
        var term = SearchBox.Text?.Trim();
        return string.IsNullOrWhiteSpace(term)
               || values.Any(item => item?.Contains(term, StringComparison.OrdinalIgnoreCase) == true);
    }

    private IEnumerable<Almanac_Curriculum_Resource> SkillResources(int skillId)
    {
        if (_data is null)
        {
            return Array.Empty<Almanac_Curriculum_Resource>();
        }
        // Resolves a skill's resources through the resource map. The returned query is lazy and
        // reads _data.Curriculum_Resources only when it is enumerated.
        var ids = _data.Curriculum_Resource_Map
            .Where(item => item.Curriculum_Node_ID == skillId)
            .Select(item => item.Resource_ID)
            .ToHashSet();
        return _data.Curriculum_Resources.Where(item => ids.Contains(item.ID));
    }

    private async void SkillsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var skill = Selected<Almanac_Curriculum_Node>(SkillsList);
        // Shows the description, or the title when the description is null, followed by one line
        // per linked resource as "title · provider · url".
        SkillDetailsText.Text = skill is null
            ? string.Empty
            : string.Join(Environment.NewLine, new[] { skill.Description ?? skill.Title }
                .Concat(SkillResources(skill.ID).Select(item => $"{item.Title} · {item.Provider} · {item.Url}")));
        await LoadQuestionsAsync();
    }

    private async Task LoadQuestionsAsync()
    {
        // The counter is taken before any await, so a later call always carries a higher number.
        var version = ++_questionLoadVersion;
        var skill = Selected<Almanac_Curriculum_Node>(SkillsList);
        // The list is cleared first so that the previous skill's questions don't stay visible
        // during the request.
        QuestionsList.ItemsSource = null;
        if (_service is null || _data is null || skill is null)
        {
            return;
        }
        try
        {
            // Questions are fetched through the save endpoint with a read action. This call does
            // not set _busy, so it can run alongside other loads and saves.
            var refreshed = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "read_questions",
                Curriculum_Node_ID = skill.ID
            });
            // Drops stale responses. For example, selecting skill A and then B quickly gives A
            // version 1 and B version 2; when A's response arrives the counter is 2, so A's
            // questions are not bound.
            if (version != _questionLoadVersion)
            {
                return;
            }
            // Only the question list is merged into the existing snapshot; everything else stays
            // as loaded.
            _data.Curriculum_Questions = refreshed.Curriculum_Questions;
            BindQuestions();
        }
        catch (Exception exception)
        {
            EditConflictPresentation.ClearSelection(this, exception);
            // The selection is always cleared, but only the current load reports its error.
            if (version == _questionLoadVersion)
            {
                ShowStatus(exception.Message, true);
            }
        }
    }

    private void BindQuestions()
    {
        if (_data is null)
        {
            return;
        }
        var skill = Selected<Almanac_Curriculum_Node>(SkillsList);
        // A difficulty of "All", or text that does not parse (including null when nothing is
        // selected), lets every difficulty through, while "3" keeps only difficulty 3. Results are
        // ordered by difficulty, then by ID.
        var difficulty = DifficultyFilterBox.SelectedItem as string;
        var items = _data.Curriculum_Questions
            .Where(item => skill is not null && item.Curriculum_Node_ID == skill.ID
                           && (difficulty == "All" || !int.TryParse(difficulty, out var value) || item.Difficulty == value)
                           && Matches(item.Question_Text, item.Answer_Key, item.Explanation))
            .OrderBy(item => item.Difficulty)
            .ThenBy(item => item.ID)
            .Select(item => new ChoiceItem(item, $"{item.Difficulty} · {item.Question_Text}"))
            .ToList();
        QuestionsList.ItemsSource = items;
    }

    private void QuestionsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var question = Selected<Almanac_Curriculum_Question>(QuestionsList);
        // A cleared selection leaves the editor's contents as they are.
        if (question is null)
        {
            return;
        }
        QuestionEditor.IsExpanded = true;
        QuestionTextBox.Text = question.Question_Text;
        AnswerKeyBox.Text = question.Answer_Key;
        ExplanationBox.Text = question.Explanation;
        DifficultyBox.Text = question.Difficulty.ToString();
    }
    private void NewQuestion_Click(object sender, RoutedEventArgs e)
    {
        QuestionEditor.IsExpanded = true;
        // Clearing the list selection means the next save sends no ID and so creates a new
        // question.
        QuestionsList.SelectedItem = null;
        QuestionTextBox.Text = AnswerKeyBox.Text = ExplanationBox.Text = string.Empty;
        DifficultyBox.Text = "1";
    }

    private async void AddArea_Click(object sender, RoutedEventArgs e)
        => await AddNodeAsync("area", AreaTitleBox, null);
    private async void AddTopic_Click(object sender, RoutedEventArgs e)
        => await AddNodeAsync("topic", TopicTitleBox, Selected<Almanac_Curriculum_Node>(AreasList)?.ID);
    private async void AddSkill_Click(object sender, RoutedEventArgs e)
        => await AddNodeAsync("skill", SkillTitleBox, Selected<Almanac_Curriculum_Node>(TopicsList)?.ID);

    private async Task AddNodeAsync(string type, TextBox titleBox, int? parentId)
    {
        var subject = Selected<Almanac_Subject>(SubjectBox);
        // A subject and a non-blank title are always required; topics and skills also need a
        // selected parent.
        if (subject is null || string.IsNullOrWhiteSpace(titleBox.Text) || type != "area" && parentId is null)
        {
            ShowStatus(T("Избери предмет, родителска содржина и внеси назив."), true);
            return;
        }
        await SaveAsync(new Almanac_Structure_Data_In
        {
            Action = "save_curriculum_node",
            Subject_ID = subject.ID,
            Parent_ID = parentId,
            Node_Type = type,
            Title = titleBox.Text.Trim()
        }, T("Содржината е зачувана."), () =>
        {
            // Runs after _data has been replaced, so the rebuilt tree includes the new node and
            // selections reset to the first item.
            titleBox.Text = string.Empty;
            RefreshTree();
        });
    }

    private async void SaveQuestion_Click(object sender, RoutedEventArgs e)
    {
        var skill = Selected<Almanac_Curriculum_Node>(SkillsList);
        if (skill is null || string.IsNullOrWhiteSpace(QuestionTextBox.Text))
        {
            ShowStatus(T("Избери вештина и внеси текст на прашање."), true);
            return;
        }
        // When a question is selected, its ID is sent so the save updates that question instead of
        // adding one.
        var existing = Selected<Almanac_Curriculum_Question>(QuestionsList);
        // Out-of-range input is clamped: "9" becomes 5, "0" becomes 1, and non-numeric text
        // becomes 1.
        var difficulty = int.TryParse(DifficultyBox.Text, out var parsed) ? Math.Clamp(parsed, 1, 5) : 1;
        await SaveAsync(new Almanac_Structure_Data_In
        {
            Action = "save_question",
            ID = existing?.ID,
            Curriculum_Node_ID = skill.ID,
            Question_Text = QuestionTextBox.Text.Trim(),
            Answer_Key = AnswerKeyBox.Text.Trim(),
            Explanation = ExplanationBox.Text.Trim(),
            Difficulty = difficulty,
            Locale = "en"
        }, T("Прашањето е зачувано."), () =>
        {
            BindQuestions();
            // After binding, the editor is reset to a blank new-question state.
            NewQuestion_Click(this, new RoutedEventArgs());
        });
    }
    private async void ImportUs_Click(object sender, RoutedEventArgs e)
        => await SaveAsync(new Almanac_Structure_Data_In { Action = "save_curriculum_pack" }, T("US K-5 каталогот е подготвен."), () =>
        {
            if (_data is null)
            {
                return;
            }
            var subjects = _data.Subjects.OrderBy(item => item.Title)
                .Select(item => new ChoiceItem(item, item.Title)).ToList();
            SubjectBox.ItemsSource = subjects;
            SubjectBox.SelectedItem = subjects.FirstOrDefault(item => ((Almanac_Subject)item.Value!).Code == "US-ELA")
                ?? subjects.FirstOrDefault();
            RefreshTree();
        });

    /// <summary>
    /// The callback runs only after a successful response, after _data is replaced and before the
    /// success message. An exception thrown by the callback is reported the same way as a failed
    /// save.
    /// </summary>
    private async Task SaveAsync(Almanac_Structure_Data_In request, string success, Action? afterSave = null)
    {
        if (_service is null || _busy)
        {
            return;
        }
        SetBusy(true);
        try
        {
            _data = await _service.SaveAsync(request);
            afterSave?.Invoke();
            ShowStatus(success, false);
        }
        catch (Exception exception)
        {
            EditConflictPresentation.ClearSelection(this, exception);
            ShowStatus(exception.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        // Only the action buttons are disabled; lists, filters and the new-question button stay
        // usable during a request.
        RefreshButton.IsEnabled = ImportUsButton.IsEnabled = AddAreaButton.IsEnabled =
            AddTopicButton.IsEnabled = AddSkillButton.IsEnabled = SaveQuestionButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        // Every message passes through translation, including exception messages from the service.
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// Wraps any value with its display label. ToString returns the label, which is the text the
    /// lists and combo boxes show.
    /// </summary>
    private sealed record ChoiceItem(object? Value, string Label)
    {
        public override string ToString() => Label;
    }
}
