/*
 * Runs the page's loading cycle. RunAsync lets one operation run at a time: it disables the tool,
 * filter, record and paging panels through SetBusy and shows any exception on the status bar.
 * LoadAsync clears cached rows and lookup tables and fetches the profile when none is held. It
 * then calls ReadAllAsync for the current module with the chosen year and archive state, and fills
 * side tables such as lesson counts, period enrollments and child group names before rebinding.
 * BindProfile rebuilds the institution type editor, and UpdatePaging refreshes the page label and
 * navigation buttons after each busy change.
 */
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Almanac;

sealed partial class KindergartenPage
{
  internal event Action<string, long>? ChildDossierRequested;
  internal event Action<long>? SubjectLessonsRequested;
  internal event Action<long>? SubjectCurriculumRequested;
  internal event Action<long>? GroupCurriculumRequested;
  void UpdatePaging()
  {
    // _page is zero-based, so _page 0 with 40 rows shown, 240 matches and 500 total reads as page
    // 1, 40 / 240, 500.
    var summary = $"{T("Страница")} {_page + 1} · {_rows.Count} / {_matchCount} {T("записи")} · {_allRows.Count} {T("Вкупно")}";
    // Compact mode shows only a page count, using ceiling division at 100 per page: 240 matches
    // gives (240 + 99) / 100 = 3, so "1 / 3". Math.Max keeps the count at 1 when nothing matches.
    _pageSummary.Text = CompactChildren
      ? $"{_page + 1} / {Math.Max(1, (_matchCount + 100 - 1) / 100)}"
      : summary;
    if (CompactChildren) ToolTipService.SetToolTip(_pageSummary, summary);
    _paging.Visibility = _rows.Count > 0 ? Visibility.Visible : Visibility.Collapsed;
    // Both buttons stay disabled while busy, so a page change cannot start while a load is
    // running.
    if (_previous != null) _previous.IsEnabled = !_busy && _page > 0;
    if (_next != null) _next.IsEnabled = !_busy && _hasMore;
  }
  void SetBusy(bool busy, bool loading = false)
  {
    _busy = busy;
    foreach (var panel in new Panel?[] { _tools, _filters, _records, _paging })
    {
      panel!.IsHitTestVisible = !busy;
      // Every descendant Control is disabled, not just hit testing, so keyboard input cannot start
      // another action while busy.
      foreach (var control in panel.Descendants().OfType<Control>()) control.IsEnabled = !busy;
    }
    _loading.IsLoading = loading;
    // Records are hidden only while loading. UpdatePaging runs last so the buttons reflect the new
    // _busy value.
    _records.Visibility = loading ? Visibility.Collapsed : Visibility.Visible; UpdatePaging();
  }
  async Task RunAsync(Func<Task> work, bool loading = true)
  {
    // A call made while busy returns at once without running work. Closing the status bar clears
    // any message left from an earlier run.
    if (_busy) return; SetBusy(true, loading); _status.IsOpen = false;
    // A failure becomes an error message instead of propagating, and the finally block clears busy
    // state even then.
    try { await work(); }
    catch (Exception exception) { _status.Message = T(exception.Message); _status.Severity = InfoBarSeverity.Error; _status.IsOpen = true; }
    finally { SetBusy(false); }
  }
  async Task ProfileAsync() => await RunAsync(async () =>
  {
    _profile = await _service!.SendAsync("profile");
    _records.Children.Clear(); BindProfile();
  });
  void BindProfile()
  {
    // Keeps the user's unsaved choice across a rebind. The index is read from the ComboBox in the
    // first card, and it is null when that shape is absent, so the profile decides.
    var selectedType = (_records.Children.FirstOrDefault() as Border)?.Child is StackPanel old
      && old.Children.FirstOrDefault() is ComboBox previousType ? previousType.SelectedIndex : (int?)null;
    _records.Children.Clear();
    var type = new ComboBox { Header = T("Тип на установа"), HorizontalAlignment = HorizontalAlignment.Stretch };
    type.Items.Add(T("Училиште")); type.Items.Add(T("Детска градинка")); type.Items.Add(T("Образовен центар"));
    // "education_center" maps to 2, "kindergarten" to 1, and any other value to 0.
    type.SelectedIndex = selectedType ?? (_profile!.Value<string>("institutionType") == "education_center" ? 2
      : _profile!.Value<string>("institutionType") == "kindergarten" ? 1 : 0);
    var panel = new StackPanel { Spacing = 16, MaxWidth = 680, HorizontalAlignment = HorizontalAlignment.Left };
    panel.Children.Add(type);
    if (_center) panel.Children.Add(Button("Периоди", () => ManagePeriodsAsync(), false));
    panel.Children.Add(new TextBlock { Text = T("Типот е зачуван. Повторно отворете ја установата за новите модули."), TextWrapping = TextWrapping.Wrap });
    panel.Children.Add(Button("Зачувај", () => RunAsync(async () =>
    {
      // Reverses the index mapping and sends the current profile revision. The reply replaces
      // _profile.
      _profile = await _service!.SendAsync("set_type", institutionType: type.SelectedIndex == 2 ? "education_center"
        : type.SelectedIndex == 1 ? "kindergarten" : "school", revision: _profile!.Value<int>("revision"));
      InstitutionTypeChanged?.Invoke(this, EventArgs.Empty); _status.Message = T("Зачувано."); _status.Severity = InfoBarSeverity.Success; _status.IsOpen = true;
    }), true));
    _records.Children.Add(Card(panel));
  }
  async Task LoadAsync() => await RunAsync(async () =>
  {
    // The lists are cleared before the first BindRecords so stale rows are not shown during the
    // load.
    _complete = false; _allRows.Clear();
    _rows.Clear(); _hasMore = false;
    _periodChildren.Clear();
    _periodChildrenReady = false;
    _subjectLessonCounts = null;
    _serverSubjectProgramCounts = null;
    BindRecords();
    if (!_center && _profile == null)
    {
      _profile = await _service!.SendAsync("profile");
      if (AlmanacContract.Supports(_profile ?? [], "yearLifecycleVersion"))
      {
        var years = await _service!.PortalAsync("years");
        _years = (JArray)years["items"]!;
      }
      ApplyLanguage(_language!);
    }
    if (_center && _profile == null)
    {
      _profile = await _service!.SendAsync("profile");
      _periods = _profile["periods"] as JArray ?? [];
      // Throwing here ends the load, and RunAsync shows the message.
      if (!AlmanacContract.Supports(_profile ?? [], "periodListVersion"))
        throw new InvalidOperationException(T("Периодите бараат ажуриран Listener."));
      ApplyLanguage(_language!);
    }
    if (_profile != null && _definition != null)
    {
      _definition = CatalogCompatibility.EffectiveDefinition(_profile, _definition);
      ApplyLanguage(_language!);
    }
    // The guardians module and period-independent definitions always load with an empty year.
    _loadedYear = _module == "ec_guardians" || _definition?.Value<bool>("periodIndependent") == true
      ? "" : _year.Text.Trim();
    _loadedState = _archived.IsChecked == true ? "archived" : "";
    var rows = await _service!.ReadAllAsync(_module, _loadedYear, _loadedState); _allRows.AddRange(rows); _complete = true;
    if (_module == "ec_subjects" && rows.Count > 0)
    {
      if (_childPhotoNavigation is not null)
      {
        if (_profile?.Value<bool>("canManage") == true
          && AlmanacContract.Supports(_profile, "centerCurriculumVersion"))
        {
          var (_, documents) = await CenterCurriculumPreview.ReadServerAsync(
            _childPhotoNavigation, _service);
          // Counts distinct series per subject, so three plans with series A, A and B give 2.
          _serverSubjectProgramCounts = documents.Subjects.GroupBy(plan => plan.SubjectId)
            .ToDictionary(group => group.Key, group => group.Select(plan => plan.Series).Distinct().Count());
        }
      }
      // If the lesson read fails, the message is shown but the rows already read are still bound.
      try
      {
        var lessons = await _service.ReadAllAsync("ec_lessons", "", "");
        // Archived lessons are excluded, and lessons without a subject_id are grouped under the
        // empty key.
        _subjectLessonCounts = lessons
          .Where(lesson => lesson.Value<string>("state") != "archived")
          .GroupBy(lesson => lesson["fields"]?["subject_id"]?.ToString() ?? "")
          .ToDictionary(group => group.Key, group => group.Count());
      }
      catch (Exception exception)
      {
        _status.Message = T(exception.Message);
        _status.IsOpen = true;
      }
    }
    // _loadedYear was set above. Only children enrolled in that year are collected.
    if (CompactChildren && _loadedYear!.Length > 0)
    {
      foreach (var enrollment in await _service!.ReadAllAsync(
        "ec_enrollments", _loadedYear, ""))
      {
        var childID = enrollment["fields"]?["child_id"]?.ToString();
        if (!string.IsNullOrEmpty(childID)) _periodChildren.Add(childID);
      }
      _periodChildrenReady = true;
    }
    if (_module == "children")
    {
      _childGroupsReady = false; _childGroups.Clear();
      // Any failure is swallowed and leaves _childGroupsReady false.
      try
      {
        var prefix = _center ? "ec_" : "";
        var groups = await ReferenceRowsAsync(prefix + "groups");
        // Only active, unarchived enrollments count. Unknown group ids and blank titles are
        // dropped, and the remaining titles are de-duplicated and joined with commas.
        foreach (var group in (await ReferenceRowsAsync(prefix + "enrollments"))
          .Where(r => r.Value<string>("state") != "archived" && r["fields"]?.Value<string>("status") == "active")
          .GroupBy(r => r["fields"]?.Value<string>("child_id") ?? ""))
          _childGroups[group.Key] = string.Join(", ", group.Select(e =>
            groups.FirstOrDefault(g => g["id"]?.ToString() == e["fields"]?.Value<string>("group_id"))?["fields"]?.Value<string>("title"))
            .Where(n => !string.IsNullOrWhiteSpace(n)).Distinct());
        _childGroupsReady = true;
      }
      catch { }
    }
    // The second bind shows the rows and the side tables filled above.
    BindRecords();
  });
}
