/*
 * Lets a user pick a class and a subject, fetches per-skill results for that pair, lists the
 * skills weakest first, and creates an intervention group from a chosen skill. Navigation supplies
 * the access data, and OnNavigatedTo builds the workspace service only when the school role may
 * open trouble_spots. It then applies the language and loads. LoadAsync fills both combo boxes,
 * selects their first entries and chains into AnalyzeAsync. The _busy flag set by SetBusy gates
 * reloads and group creation. Failures in every request path go to EditConflictPresentation and
 * the status bar.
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

/// <summary>
/// Наставна страница: критични вештини и интервентни групи.
/// </summary>
public sealed partial class TroubleSpotsPage : Page
{
    /// <summary>
    /// Stays null until navigation passes an allowed access object, and each action returns early
    /// while it is null.
    /// </summary>
    private SchoolWorkspaceService? _service;
    private Almanac_Structure_Data_Out? _data;
    private LanguageX _language;
    /// <summary>
    /// Changed only through SetBusy, so LoadAsync and CreateGroup_Click cannot start while another
    /// of them is running.
    /// </summary>
    private bool _busy;

    public TroubleSpotsPage()
    {
        InitializeComponent();
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // A wrong parameter type or a role without trouble_spots access leaves _service null, so
        // the page stays empty and inert.
        if (e.Parameter is not SchoolModuleNavigation access || !SchoolWorkspaceService.CanOpen(access.School.Role, "trouble_spots")) return;
        _service = new SchoolWorkspaceService(access.User, access.School, "trouble_spots");
        // The language is set before loading so the first analysis lines and status texts use it.
        ApplyLanguage(access.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // Only the Arapski value switches the page to right-to-left layout.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Критични вештини");
        ClassBox.Header = T("Паралелка");
        SubjectBox.Header = T("Предмет");
        AnalyzeButton.Content = RefreshButton.Content = T("Анализирај");
        GroupNameBox.Header = T("Назив на интервентна група");
        CreateGroupButton.Content = T("Формирај група");
    }

    /// <summary>
    /// Reads _language, so text translated before ApplyLanguage runs uses the enum's default value.
    /// </summary>
    private string T(string text) => KindergartenService.Translate(text, _language);

    private async Task LoadAsync()
    {
        if (_service is null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            // Each entity is wrapped with its display label, and Choice<T> later unwraps it from
            // the selection.
            ClassBox.ItemsSource = _data.Classes.OrderBy(item => item.Name).Select(item => new ChoiceItem(item, item.Name)).ToList();
            SubjectBox.ItemsSource = _data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item, item.Title)).ToList();
            // Selecting the first entries gives AnalyzeAsync a class and subject; if either list
            // is empty it returns without a request.
            if (ClassBox.Items.Count > 0) ClassBox.SelectedIndex = 0;
            if (SubjectBox.Items.Count > 0) SubjectBox.SelectedIndex = 0;
            // This runs inside the busy window, so the buttons stay disabled until the analysis
            // also finishes.
            await AnalyzeAsync();
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally { SetBusy(false); }
    }

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();
    private async void Analyze_Click(object sender, RoutedEventArgs e) => await AnalyzeAsync();

    private async Task AnalyzeAsync()
    {
        if (_service is null) return;
        var schoolClass = Choice<Almanac_Class>(ClassBox);
        var subject = Choice<Almanac_Subject>(SubjectBox);
        if (schoolClass is null || subject is null) return;
        try
        {
            // The read goes through SaveAsync with a read action, and its result replaces _data,
            // which supplies Trouble_Spots below.
            _data = await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "read_trouble_spots",
                Class_ID = schoolClass.ID,
                Subject_ID = subject.ID
            });
            // Ascending order puts the weakest skill first: averages 72.5 and 48.04 list as 48.0%
            // then 72.5%, with F1 formatting taken from the language's culture.
            TroubleList.ItemsSource = _data.Trouble_Spots
                .OrderBy(item => item.Average_Score)
                .Select(item => new TroubleItem(
                    item,
                    string.Create(AlmanacValues.Culture(_language), $"{item.Skill_Code} · {item.Skill_Title} · {item.Average_Score:F1}% · {item.Student_Count} {T("ученици")} · {item.Risk_Student_Count} {T("во ризик")}")))
                .ToList();
            // An empty result shows a success-severity note, not an error.
            ShowStatus(_data.Trouble_Spots.Count > 0 ? T("Анализата е подготвена.") : T("Нема доволно обиди за анализа."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
    }

    private void TroubleList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (TroubleList.SelectedItem is TroubleItem item)
        {
            RecordEditor.IsExpanded = true;
            // Prefills the group name with a prefix plus the skill code, and clearing the
            // selection leaves the name unchanged.
            GroupNameBox.Text = T("Интервенција") + " · " + item.Value.Skill_Code;
        }
    }

    private async void CreateGroup_Click(object sender, RoutedEventArgs e)
    {
        if (_service is null || _busy) return;
        var schoolClass = Choice<Almanac_Class>(ClassBox);
        // The subject is not sent; the skill's Curriculum_Node_ID identifies what the group
        // targets.
        if (TroubleList.SelectedItem is not TroubleItem item || schoolClass is null)
        {
            ShowStatus(T("Избери критична вештина."), true);
            return;
        }

        SetBusy(true);
        try
        {
            // The returned data is discarded, so the list and _data are not refreshed after
            // creation.
            await _service.SaveAsync(new Almanac_Structure_Data_In
            {
                Action = "create_trouble_group",
                Class_ID = schoolClass.ID,
                Curriculum_Node_ID = item.Value.Curriculum_Node_ID,
                Name = GroupNameBox.Text.Trim()
            });
            ShowStatus(T("Интервентната група е формирана."), false);
        }
        catch (Exception ex)
        {
            EditConflictPresentation.ClearSelection(this, ex);
            ShowStatus(ex.Message, true);
        }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Returns null when nothing is selected or the wrapped value is of another type.
    /// </summary>
    private static T? Choice<T>(ComboBox box) where T : class
        => (box.SelectedItem as ChoiceItem)?.Value as T;

    private void SetBusy(bool busy)
    {
        _busy = busy;
        AnalyzeButton.IsEnabled = CreateGroupButton.IsEnabled = RefreshButton.IsEnabled = !busy;
        // Blocks input to the editor panel while a request runs.
        EditorPanel.IsHitTestVisible = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }

    /// <summary>
    /// Overriding ToString makes the ComboBox show Label instead of the record's generated text.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label)
    {
        public override string ToString() => Label;
    }

    /// <summary>
    /// TroubleList shows Label through this override, and the selection handler reads the skill
    /// from Value.
    /// </summary>
    private sealed record TroubleItem(Almanac_Trouble_Spot Value, string Label)
    {
        public override string ToString() => Label;
    }
}
