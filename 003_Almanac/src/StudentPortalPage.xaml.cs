/*
 * Shows one student's homework, weakest skills, rewards and a points leaderboard, and lets an
 * administrator grant that student a reward. Navigation checks the role: roles that can open the
 * portal but are not administrators are sent to a restricted page, while administrators get a
 * service, the chosen language and a first load. LoadAsync stores the whole structure snapshot in
 * _data and fills the student picker. BindStudent then filters that snapshot for the selected
 * student. A save returns a fresh snapshot that replaces _data, and the _busy flag keeps loads and
 * saves from overlapping.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;

namespace Almanac;

#pragma warning disable CS1591

public sealed partial class StudentPortalPage : Page
{
    /// <summary>
    /// Created only for administrators in OnNavigatedTo; while it is null, loading and awarding
    /// return at once.
    /// </summary>
    private SchoolStructureService? _service;
    /// <summary>
    /// The latest snapshot; both ReadAsync and SaveAsync replace it as a whole.
    /// </summary>
    private Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    private bool _busy;

    public StudentPortalPage() => InitializeComponent();

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // When the parameter is not a navigation object, or the role may not open the portal, the
        // page stays empty because no service is created.
        if (e.Parameter is not SchoolModuleNavigation navigation ||
            !SchoolModuleAccess.CanOpenStudentPortal(navigation.School.Role))
            return;
        if (!SchoolModuleAccess.IsAdministrator(navigation.School.Role))
        {
            // The same navigation record is copied with `with`, changing only Section.
            Frame.Navigate(
                typeof(RestrictedSchoolPortalPage),
                navigation with { Section = "student_portal" });
            return;
        }
        _service = new SchoolStructureService(navigation.User, navigation.School);
        // Runs before the load, so BindStudent inside it returns early because _data is still
        // null.
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        FlowDirection = language == LanguageX.Arapski
            ? FlowDirection.RightToLeft
            : FlowDirection.LeftToRight;
        HeadingText.Text = T("Ученички портал");
        RefreshButton.Content = T("Освежи");
        StudentBox.Header = T("Ученик");
        HomeworkHeading.Text = T("Мои задачи и тестови");
        RecommendationHeading.Text = T("Препорачани следни вештини");
        RewardsHeading.Text = T("Награди, сертификати и пресвртници");
        LeaderboardHeading.Text = T("Рангирање");
        CategoryBox.Header = T("Категорија");
        // The values are fixed keys sent with a saved reward; only the labels are translated. The
        // list is rebuilt on each language change, which resets the selection to the first entry.
        CategoryBox.ItemsSource = new[]
        {
            new ChoiceItem("achievement", T("Награда")),
            new ChoiceItem("certificate", T("Сертификат")),
            new ChoiceItem("milestone", T("Пресвртница"))
        };
        CategoryBox.SelectedIndex = 0;
        RewardTitleBox.Header = T("Наслов");
        RewardPointsBox.Header = T("Поени");
        AwardButton.Content = T("Додели");
        BindStudent();
    }

    private string T(string value)
        => KindergartenService.Translate(value, _language);

    private async void Refresh_Click(object sender, RoutedEventArgs e)
        => await LoadAsync();

    private void StudentBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        => BindStudent();

    private async Task LoadAsync()
    {
        if (_service is null || _busy) return;
        // Keeps the selected student's ID so the same student stays selected after a reload;
        // otherwise the first student by display name is chosen.
        var selectedId = (StudentBox.SelectedItem as ChoiceItem)?.Value is
            Almanac_Student student ? student.ID : 0;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            var students = _data.Students.OrderBy(item => item.Display_Name)
                .Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
            StudentBox.ItemsSource = students;
            StudentBox.SelectedItem = students.FirstOrDefault(item =>
                    ((Almanac_Student)item.Value).ID == selectedId) ??
                students.FirstOrDefault();
            BindStudent();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception ex)
        {
            // On failure, _data and the picker keep their previous contents.
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void BindStudent()
    {
        if (_data is null) return;
        var student = (StudentBox.SelectedItem as ChoiceItem)?.Value as
            Almanac_Student;
        if (student is null)
        {
            HomeworkList.ItemsSource = RecommendationList.ItemsSource =
                RewardsList.ItemsSource = LeaderboardList.ItemsSource = null;
            return;
        }
        // SmartScore is the average truncated to an integer, for example scores 70, 85 and 90 give
        // 81.67 and show 81; with no states it shows 0.
        var states = _data.Practice_States.Where(item => item.Student_ID == student.ID).ToList();
        // Takes tasks given to the student directly plus tasks given to the student's class, but
        // only when the task has a class set.
        var tasks = _data.Homework_Assignments.Where(item => item.Student_ID == student.ID ||
                (item.Class_ID.HasValue && item.Class_ID == student.Class_ID))
            .OrderBy(item => item.Due_Date).ToList();
        var rewards = _data.Student_Rewards.Where(item => item.Student_ID == student.ID)
            .OrderByDescending(item => item.Awarded_At).ToList();
        var grades = _data.Official_Grades.Where(item => item.Student_ID == student.ID).ToList();
        ScoreText.Text = $"SmartScore: {(states.Count == 0 ? 0 : (int)states.Average(item => item.Smart_Score))}";
        TasksText.Text = $"{T("Задачи")}: {tasks.Count}";
        PointsText.Text = $"{T("Освоени поени")}: {rewards.Sum(item => item.Points)}";
        // Shows two decimals in the language's culture, or a dash when there are no grades.
        GradeText.Text = T("Просечна оценка") + ": " + (grades.Count == 0 ? "—" :
            grades.Average(item => item.Grade_Value).ToString("0.00",
                AlmanacValues.Culture(_language)));
        HomeworkList.ItemsSource = tasks.Select(item => new TableRow(
                item.Title ?? "", item.Due_Date ?? "", item.Status ?? "")).ToList();
        // Sorting before grouping makes each group's first item that node's lowest score. GroupBy
        // keeps first-appearance order, so Take(12) keeps the 12 nodes with the lowest scores. The
        // list itself follows Curriculum_Nodes order.
        var weakest = states.OrderBy(item => item.Smart_Score)
            .GroupBy(item => item.Curriculum_Node_ID).Take(12)
            .ToDictionary(group => group.Key, group => group.First());
        RecommendationList.ItemsSource = _data.Curriculum_Nodes
            .Where(item => weakest.ContainsKey(item.ID))
            .Select(item => new TableRow(item.Code ?? "", item.Title ?? "",
                $"{weakest[item.ID].Smart_Score}")).ToList();
        RewardsList.ItemsSource = rewards.Select(item => new TableRow(
                T(item.Category) ?? "", item.Title ?? "", $"{item.Points}")).ToList();
        // Ranks every student by total reward points, highest first, with ties ordered by name.
        // The rank is the position plus one, so students with equal points still get different
        // numbers.
        LeaderboardList.ItemsSource = _data.Students.Select(item => new
            {
                Name = item.Display_Name,
                Points = _data.Student_Rewards.Where(reward => reward.Student_ID == item.ID)
                    .Sum(reward => reward.Points)
            }).OrderByDescending(item => item.Points).ThenBy(item => item.Name)
            .Select((item, index) => new TableRow($"{index + 1}", item.Name, $"{item.Points}")).ToList();
    }

    private async void Award_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy) return;
        var student = (StudentBox.SelectedItem as ChoiceItem)?.Value as Almanac_Student;
        var category = (CategoryBox.SelectedItem as ChoiceItem)?.Value as string;
        // Points must parse as a non-negative integer, and the title must not be blank.
        if (student is null || category is null ||
            string.IsNullOrWhiteSpace(RewardTitleBox.Text) ||
            !int.TryParse(RewardPointsBox.Text, out var points) || points < 0)
        {
            ShowStatus(T("Избери ученик, категорија и внеси наслов и поени."), true);
            return;
        }
        SetBusy(true);
        try
        {
            // The returned snapshot replaces _data, so the new reward appears in the lists and the
            // leaderboard without a separate reload; the student picker is not rebuilt.
            _data = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "save_student_reward",
                Student_ID = student.ID,
                Title = RewardTitleBox.Text.Trim(),
                Description = T("Доделено преку ученичкиот портал."),
                Category = category,
                Points = points
            });
            // The input fields are cleared only after a successful save.
            RewardTitleBox.Text = RewardPointsBox.Text = string.Empty;
            BindStudent();
            ShowStatus(T("Наградата е доделена."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally
        {
            SetBusy(false);
        }
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        // Disabling both buttons stops a second request from starting while one is still running.
        RefreshButton.IsEnabled = AwardButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        // Both fixed texts and exception messages go through translation before they are shown.
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// The combo boxes display Label through ToString, while Value holds either the student or the
    /// category key.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label)
    {
        public override string ToString() => Label;
    }
}
