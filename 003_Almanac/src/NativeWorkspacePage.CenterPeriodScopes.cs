/*
 * Drives the centre-periods screen of the workspace page. A CenterPeriodsScope holds the period
 * JSON, the show-archived flag and the selected id, rebuilds the ListView from them and fills a
 * detail pane for the selected period. The detail load runs one load per permitted module in
 * parallel, then adds an expander section per module, plus a children section built from
 * enrollment child ids when the role allows it. Period changes go through PeriodChangeScope, whose
 * action, period and owner feed an awaited ChangeAsync run by page.Run. RunPageAction runs a
 * button's action or back navigation, keeping the button and its NativeForm disabled until it
 * finishes and showing failures in the form's InfoBar or through page.Error.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Windows.ApplicationModel.DataTransfer;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Input;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Input;
using Microsoft.Windows.AppNotifications;

namespace Almanac;

public sealed partial class NativeWorkspacePage :
  Page,
  IComponentConnector
{
  private sealed partial class PeriodChangeScope
  {
    /// <summary>
    /// Action name and optional period passed in by CenterPeriodsScope.ChangeAsync; period stays
    /// null when a new period is being created.
    /// </summary>
    public string action;
    public Newtonsoft.Json.Linq.JObject period;

    /// <summary>
    /// The scope that created this change; it is set before RunAsync starts.
    /// </summary>
    public CenterPeriodsScope owner;

    [AsyncStateMachine(typeof(ChangeStateMachine))]
    internal Task RunAsync()
    {
      // Starts the machine with state -1, so the first MoveNext calls ChangeAsync. The builder's
      // task completes or faults only when MoveNext sets a result or an exception.
      ChangeStateMachine stateMachine = default;
      stateMachine.builder = AsyncTaskMethodBuilder.Create();
      stateMachine.scope = this;
      stateMachine.state = -1;
      stateMachine.builder.Start(ref stateMachine);
      return stateMachine.builder.Task;
    }

    [StructLayout(LayoutKind.Auto)]
    internal partial struct ChangeStateMachine : IAsyncStateMachine
    {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public PeriodChangeScope scope;
      private TaskAwaiter<Newtonsoft.Json.Linq.JArray> listAwaiter;

      /// <summary>
      /// Holds the pending ChangeAsync awaiter while state is 0, so the resumed MoveNext can read
      /// its outcome.
      /// </summary>
      private TaskAwaiter changeAwaiter;

      /// <summary>
      /// Drives ChangeAsync: state -1 starts it, 0 resumes after it, -2 is finished.
      /// </summary>
      void IAsyncStateMachine.MoveNext()
      {
        // An exception thrown by ChangeAsync, whether it happens at once or surfaces through
        // GetResult, is caught below and faults the returned task instead of escaping MoveNext.
        try
        {
          TaskAwaiter awaiter;
          if (state == 0)
          {
            awaiter = changeAwaiter;
            // Clears the stored awaiter and resets state before GetResult, so a later call cannot
            // resume the same await twice.
            changeAwaiter = default;
            state = -1;
          }
          else
          {
            awaiter = scope.ChangeAsync().GetAwaiter();
            // A task that has already finished falls straight through to GetResult in this call.
            // Otherwise the awaiter is stored, and MoveNext runs again with state 0 when the task
            // completes.
            if (!awaiter.IsCompleted)
            {
              state = 0;
              changeAwaiter = awaiter;
              builder.AwaitUnsafeOnCompleted(ref awaiter, ref this);
              return;
            }
          }
          awaiter.GetResult();
        }
        catch (Exception exception)
        {
          state = -2;
          builder.SetException(exception);
          return;
        }
        state = -2;
        builder.SetResult();
      }

      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine) => builder.SetStateMachine(stateMachine);
    }
  }

  /// <summary>
  /// Per-screen state for the periods view. The list, empty text, detail panel and archived
  /// checkbox must be assigned before any handler runs.
  /// </summary>
  private sealed class CenterPeriodsScope
  {
    public NativeWorkspacePage page;
    /// <summary>
    /// Id of the period to keep selected across rebuilds and reloads. When it is null, or matches
    /// no visible period, BindList selects the first item instead.
    /// </summary>
    public long? selectedId;
    public bool showArchived;
    public bool binding;
    public ListView list;
    public Newtonsoft.Json.Linq.JArray periods;
    public TextBlock empty;
    public StackPanel detail;
    public CheckBox archived;

    internal Task GoHomeAsync()
    {
      return page.Run(page.HomeAsync, showLoading: true);
    }

    internal Task RefreshAsync()
    {
      // RefreshAsync wraps ReloadAsync in page.Run with the loading indicator. ReloadAsync passes
      // the current selection and archived flag, so the same view comes back.
      return page.Run(ReloadAsync, showLoading: true);
    }

    internal Task ReloadAsync()
    {
      return page.CenterPeriodsAsync(selectedId, showArchived);
    }

    internal Task NewPeriodAsync()
    {
      // Passes no period, so the change scope receives null.
      return ChangeAsync("period_save");
    }

    /// <summary>
    /// The binding flag stays true while the list is rebuilt, so selection changes raised by Clear
    /// and by setting SelectedItem do not reload the detail pane through ListSelectionChanged.
    /// </summary>
    internal void BindList()
    {
      binding = true;
      list.Items.Clear();
      foreach (var period in
        periods.OfType<Newtonsoft.Json.Linq.JObject>().Where(IsVisible))
        list.Items.Add(new ListViewItem
        {
          HorizontalContentAlignment = HorizontalAlignment.Stretch,
          Tag = period,
          Content = page.PeriodRow(
            period.Value<string>("name") ?? "",
          page.DisplayDate(period, "start"),
          page.DisplayDate(period, "end"))
        });

      // If no item matches selectedId, for example because that period is archived and now hidden,
      // the first visible item is selected. When the list is empty nothing is selected.
      list.SelectedItem = list.Items.OfType<ListViewItem>().FirstOrDefault(
      IsSelected) ?? list.Items.FirstOrDefault();
      empty.Visibility = list.Items.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
      binding = false;
    }

    internal bool IsVisible(Newtonsoft.Json.Linq.JObject period)
    {
      // Example: with showArchived false, a period whose archived value is true is hidden; with
      // showArchived true, every period is shown.
      return showArchived || !period.Value<bool>("archived");
    }

    internal bool IsSelected(ListViewItem item)
    {
      // Both checks are needed because GetValueOrDefault yields 0 when selectedId is null. The
      // HasValue test keeps a period with id 0 from matching when nothing is selected.
      return ((Newtonsoft.Json.Linq.JObject)item.Tag).Value<
      long>("id") == selectedId.GetValueOrDefault()
&&
selectedId.HasValue;
    }

    internal Task ChangeAsync(string action, Newtonsoft.Json.Linq.JObject period = null)
    {
      PeriodChangeScope change = new PeriodChangeScope();
      change.owner = this;
      change.action = action;
      change.period = period;
      // Runs without the loading indicator. The returned task ends when the change scope's own
      // ChangeAsync ends.
      return page.Run(change.RunAsync, showLoading: false);
    }

    internal bool IsNew(Newtonsoft.Json.Linq.JObject item)
    {
      // Ids are compared as text, so the numeric 5 and the string "5" match. Example: an item with
      // id 5 against loaded ids 3 and 4 returns true.
      return !periods.OfType<Newtonsoft.Json.Linq.JObject>().Any(old =>
      old["id"]?.ToString() ==
        item["id"]?.ToString());
    }

    internal async Task ShowDetailAsync()
    {
      var state = new PeriodScope();
      state.owner = this;
      // The pane is cleared, and selectedId, the remembered view and the refresh callback are
      // updated even when nothing is selected. A later refresh then reloads with selectedId null.
      detail.Children.Clear();
      state.period = (list.SelectedItem as ListViewItem)?.Tag as Newtonsoft.Json.Linq.JObject;
      selectedId = state.period?.Value<long>("id");
      // Both lambdas read selectedId and showArchived when they run, not now, so later selection
      // or toggle changes are picked up.
      page.RememberView(() => page.CenterPeriodsAsync(selectedId, showArchived));
      page._refresh = () => page.CenterPeriodsAsync(selectedId, showArchived);
      if (state.period == null) return;

      state.name = state.period.Value<string>("name") ?? "";
      detail.Children.Add(page.Text(state.name, 22));
      detail.Children.Add(page.Text(
        page.DisplayDate(state.period, "start") + " – " + page.DisplayDate(state.period, "end") +
        (state.period.Value<bool>("current")
          ? " · " + page.T("Тековен")
          : state.period.Value<bool>("archived") ? " · " + page.T("Архивиран") : ""),
        15));
      var actions = new FlowPanel
      {
        Spacing = 8
      };
      detail.Children.Add(actions);
      // Archived periods get no dates button. Current periods get neither the make-current nor the
      // archive button. A non-current archived period gets only the archive toggle, labelled as a
      // restore.
      if (!state.period.Value<bool>("archived"))
        page.ActionButton(actions, "Датуми", state.SaveAsync);
      if (!state.period.Value<bool>("current"))
      {
        if (!state.period.Value<bool>("archived"))
          page.ActionButton(actions, "Постави како тековен", state.MakeCurrentAsync);
        page.ActionButton(actions,
          state.period.Value<bool>("archived") ? "Врати" : "Архивирај",
          state.ArchiveAsync);
      }

      // Only modules the school role may open are kept, so sections for modules outside the role
      // are never loaded or shown.
      var modules = new (string Module, string Title)[]
      {
        ("ec_groups", "Групи по период"),
        ("ec_programs", "Програми по група и предмет"),
        ("ec_enrollments", "Запишувања"),
        ("ec_terms", "Термини / часови"),
        ("ec_bookings", "Избрани термини за деца"),
        ("ec_attendance", "Присуство по термин"),
        ("ec_progress", "Напредок по предмет")
      }.Where(CanOpen).ToArray();

      var ring = new ProgressRing
      {
        Width = 32,
        Height = 32,
        IsActive = true
      };
      detail.Children.Add(ring);
      // The list and checkbox stay disabled during the load so the selection cannot change midway.
      // The finally block removes the ring and re-enables them even on an exception or an early
      // return.
      list.IsEnabled = archived.IsEnabled = false;
      try
      {
        // A blank name returns here, leaving only the header, dates and actions once finally has
        // run.
        if (string.IsNullOrWhiteSpace(state.name)) return;
        // All module loads run at once. Each result tuple carries the module, its title and its
        // rows, in the same order as modules.
        var results = await Task.WhenAll(modules.Select(state.LoadAsync));
        // If ec_enrollments was filtered out, FirstOrDefault gives a default tuple whose Item3 is
        // null, so the children section is skipped.
        var enrollments = results.FirstOrDefault(result => result.Item1 == "ec_enrollments").Item3;
        if (enrollments != null &&
            SensitiveDataAccess.CanOpenModule(page._navigation.School.Role, "ec_children"))
        {
          var children = new IdFilter();
          children.ids = enrollments.Select(ChildId).Where(id => id.Length > 0).ToHashSet();
          // With no child ids, the ec_children fetch is skipped and an empty children section is
          // added.
          var rows = children.ids.Count == 0
            ? new List<Newtonsoft.Json.Linq.JObject>()
            : (await page.AllAsync("ec_children", "")).Where(children.Contains).ToList();
          AddSection("Деца", rows.Select<Newtonsoft.Json.Linq.JObject, string>(NativeChildIdentity.Name));
        }

        // Every permitted module gets a section after the children section, even when it has no
        // rows.
        foreach (var result in results)
          AddSection(result.Item2, result.Item3.Select(Summary));
      }
      finally
      {
        detail.Children.Remove(ring);
        list.IsEnabled = archived.IsEnabled = true;
      }
    }

    internal bool CanOpen(
    (string Module, string) item)
    {
      return SensitiveDataAccess.CanOpenModule(
              page._navigation.School.Role,
              item.Module);
    }

    internal string ChildId(Newtonsoft.Json.Linq.JObject row)
    {
      return page.F(row, "child_id");
    }

    internal string Summary(Newtonsoft.Json.Linq.JObject row)
    {
      var title = page.F(row, "title");
      // Example: a row with a blank title and id 7, a blank date, and start and end of 09:00 and
      // 10:00 gives "#7 · 09:00–10:00". Times appear only when both are non-empty.
      if (string.IsNullOrWhiteSpace(title)) title = $"#{row["id"]}";
      var date = page.F(row, "date");
      var start = page.F(row, "start_time");
      var end = page.F(row, "end_time");
      return string.Join(" · ", new[]
      {
      title,
      date,
      start.Length > 0 && end.Length > 0 ? $"{start}–{end}" : "",
    }.Where(value => value.Length > 0));
    }

    internal void AddSection(string label, IEnumerable<string> values)
    {
      // Reads the values once, so the count in the header matches the rows added.
      var items = values.ToArray();
      var children = new StackPanel
      {
        Spacing = 6
      };
      foreach (var value in items) children.Children.Add(page.Text(value, 15));
      // Only the children and programs sections start expanded, and only when they have rows.
      // Empty sections are disabled.
      detail.Children.Add(new Expander
      {
        Header = $"{page.T(label)} · {items.Length}",
        Content = children,
        IsExpanded = items.Length > 0 &&
            (label == "Деца" || label == "Програми по група и предмет"),
        HorizontalAlignment = HorizontalAlignment.Stretch,
        IsEnabled = items.Length > 0
      });
    }
    internal async void ListSelectionChanged(
    object sender,
    SelectionChangedEventArgs args)
    {
      // Ignores selection changes raised while BindList runs. Any other change reloads the detail
      // pane.
      if (!binding) await page.Run(ShowDetailAsync, showLoading: false);
    }

    internal async void ArchivedClick(
    object sender,
    RoutedEventArgs args)
    {
      await page.Run(ToggleArchivedAsync, showLoading: false);
    }

    internal async Task ToggleArchivedAsync()
    {
      // An indeterminate checkbox counts as unchecked.
      showArchived = archived.IsChecked.GetValueOrDefault();
      // The list is rebuilt first, so the detail pane shows whatever BindList selected. That may
      // differ from the previous period if it has just become hidden.
      BindList();
      await ShowDetailAsync();
    }
  }

  private sealed partial class RunPageAction
  {
    [AsyncStateMachine(typeof(RunStateMachine))]
    internal Task RunAsync()
    {
      // Starts the machine with state -1. The returned task completes after the action or back
      // navigation, and after the cleanup.
      RunStateMachine stateMachine = default;
      stateMachine.builder = AsyncTaskMethodBuilder.Create();
      stateMachine.owner = this;
      stateMachine.state = -1;
      stateMachine.builder.Start(ref stateMachine);
      return stateMachine.builder.Task;
    }

    [StructLayout(LayoutKind.Auto)]
    internal partial struct RunStateMachine : IAsyncStateMachine
    {
      public int state;
      public AsyncTaskMethodBuilder builder;
      public RunPageAction owner;
      private NativeForm form;
      private TaskAwaiter<bool> backAwaiter;
      private TaskAwaiter actionAwaiter;

      void IAsyncStateMachine.MoveNext()
      {
        // step mirrors state. Cast to unsigned, -1 is above 1 and means a fresh start; 0 resumes
        // after back navigation and 1 resumes after the action.
        int step = state;
        RunPageAction pageAction = owner;
        try
        {
          if ((uint)step > 1U)
          {
            // Any action other than the back and refresh titles clears the forward history, unless
            // history is being restored.
            if (pageAction.title != "Назад" &&
              pageAction.title != "Освежи" &&
            !pageAction.page._restoringHistory) pageAction.page._forwardHistory.Clear();
            form = pageAction.parent as NativeForm;
            // When the parent form is already working, the call completes at once without running
            // anything, so a second click cannot start a second run.
            if (form?.IsWorking == true)
            {
              state = -2;
              form = null;
              builder.SetResult();
              return;
            }
            pageAction.button.IsEnabled = false;
            if (form != null) form.IsWorking = true;
          }

          try
          {
            try
            {
              // The back title runs TryGoBackAsync in place of the action. Step 0 or 1 sends a
              // resume back to the branch that suspended.
              if (step == 0 || (step != 1 && pageAction.title == "Назад"))
              {
                TaskAwaiter<bool> awaiter;
                if (step == 0)
                {
                  awaiter = backAwaiter;
                  backAwaiter = default;
                  step = state = -1;
                }
                else
                {
                  awaiter = pageAction.page.TryGoBackAsync().GetAwaiter();
                  if (!awaiter.IsCompleted)
                  {
                    step = state = 0;
                    backAwaiter = awaiter;
                    builder.AwaitUnsafeOnCompleted(ref awaiter, ref this);
                    return;
                  }
                }

                awaiter.GetResult();
              }
              else
              {
                TaskAwaiter runAwaiter;
                if (step == 1)
                {
                  runAwaiter = actionAwaiter;
                  actionAwaiter = default;
                  step = state = -1;
                }
                else
                {
                  runAwaiter = pageAction.action().GetAwaiter();
                  if (!runAwaiter.IsCompleted)
                  {
                    step = state = 1;
                    actionAwaiter = runAwaiter;
                    builder.AwaitUnsafeOnCompleted(ref runAwaiter, ref this);
                    return;
                  }
                }

                runAwaiter.GetResult();
              }
            }
            catch (Exception ex)
            {
              // Errors go to the form's first InfoBar when one exists, and otherwise to
              // page.Error. Either way the returned task does not fault for them.
              InfoBar infoBar = form?.Children.OfType<InfoBar>().FirstOrDefault();
              if (infoBar != null)
              {
                infoBar.Message = pageAction.page.T(ex.Message);
                infoBar.IsOpen = true;
                infoBar.Severity = InfoBarSeverity.Error;
              }
              else pageAction.page.Error(ex);
            }
          }
          finally
          {
            // While suspended, step is 0 or 1, so this finally block leaves the button and form
            // disabled. They are re-enabled only after the awaited work has finished.
            if (step < 0)
            {
              if (form != null) form.IsWorking = false;
              pageAction.button.IsEnabled = true;
            }
          }
        }
        catch (Exception exception)
        {
          state = -2;
          form = null;
          builder.SetException(exception);
          return;
        }

        state = -2;
        form = null;
        builder.SetResult();
      }

      [DebuggerHidden]
      void IAsyncStateMachine.SetStateMachine(IAsyncStateMachine stateMachine)
      {
        builder.SetStateMachine(stateMachine);
      }
    }
  }
}
