/*
 * Lets the user choose between a group's full working plan and a custom subset of its weekly
 * sessions, and stores the custom choice as one semicolon-separated string. The constructor sets
 * the mode from the saved schedule. Connect wires the combo box and button to a dialog that reads
 * the group's plan through a caller-supplied delegate, and SetGroup discards a custom choice when
 * the group changes. _selection is the shared state, with empty meaning nothing custom is chosen,
 * and Render keeps the summary and button visibility in step with it and the mode.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using System;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using root;

namespace Almanac;

/// <summary>The applicant dates and times when only some group sessions are attended.</summary>
internal sealed class AdmissionSchedulePicker : StackPanel
{
    /// <summary>
    /// This is stored untranslated as the full-plan value, and only the text shown on screen passes
    /// through _translate.
    /// </summary>
    private const string FullPlan = "Според работниот план на групата";
    private readonly Func<string, string> _translate;
    private readonly ComboBox _mode = new() { HorizontalAlignment = HorizontalAlignment.Stretch };
    private readonly Button _choose = new();
    private readonly TextBlock _summary = new() { TextWrapping = TextWrapping.Wrap };
    /// <summary>
    /// Holds the custom selection in the form ShowPicker writes, and is empty whenever no custom
    /// days are chosen.
    /// </summary>
    private string _selection;
    private (string Year, string Group)? _group;

    internal AdmissionSchedulePicker(string schedule, Func<string, string> translate)
    {
        _translate = translate;
        // A saved full-plan value maps to an empty selection, so index 0 is selected below, while
        // any other saved text is kept as a custom selection.
        _selection = schedule == FullPlan ? "" : schedule;
        Spacing = 8;
        _mode.Header = translate("Денови и часови");
        _mode.Items.Add(translate(FullPlan));
        _mode.Items.Add(translate("Само во избрани денови"));
        _mode.SelectedIndex = _selection.Length is 0 ? 0 : 1;
        _choose.Content = translate("Избери работни денови");
        Children.Add(_mode); Children.Add(_summary); Children.Add(_choose);
        Render();
    }

    internal void Connect(NativeForm form, XamlRoot root, ElementTheme theme,
        Func<Task<(DayOfWeek Day, TimeOnly Start, TimeOnly End)[]>> readPlan)
    {
        _mode.SelectionChanged += async (_, _) =>
        {
            Render();
            // The dialog opens straight away only when switching to custom mode with nothing
            // chosen yet.
            if (_mode.SelectedIndex is 1 && _selection.Length is 0)
            { await form.SuspendAsync(async () => { await ShowPicker(form, root, theme, readPlan); }); }
        };
        _choose.Click += async (_, _) => await form.SuspendAsync(async () =>
            await ShowPicker(form, root, theme, readPlan));
    }

    internal void SetGroup(string year, string group)
    {
        // The first call only records the group and keeps the schedule given to the constructor,
        // while a later change of year or group clears the custom days because they belong to the
        // old group's plan.
        if (_group is { } previous && (previous.Year != year || previous.Group != group))
            _selection = "";
        _group = (year, group);
        Render();
    }

    /// <summary>
    /// In custom mode with no days chosen this throws instead of returning an empty schedule.
    /// </summary>
    internal string Value() => _mode.SelectedIndex is 0 ? FullPlan
        : _selection.Length is 0
            ? throw new InvalidOperationException(_translate("Избери работни денови"))
            : _selection;

    private async Task ShowPicker(NativeForm form, XamlRoot root, ElementTheme theme,
        Func<Task<(DayOfWeek Day, TimeOnly Start, TimeOnly End)[]>> readPlan)
    {
        var plan = await readPlan();
        if (plan.Length is 0) throw new InvalidOperationException(_translate("Групата нема работни термини во избраниот период."));
        var previous = _selection.Split(';', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
        var options = new StackPanel { Spacing = 8 };
        // Adds one checkbox per weekday present in the plan, pre-checked when any previous entry
        // starts with that day's untranslated name followed by a space.
        var days = plan.GroupBy(slot => slot.Day).Select(day =>
        {
            var name = DayName(day.Key);
            var intervals = day.Select(slot => $"{slot.Start.ToString("HH:mm", CultureInfo.InvariantCulture)}–{slot.End.ToString("HH:mm", CultureInfo.InvariantCulture)}").ToArray();
            var check = new CheckBox
            {
                Content = $"{_translate(name)} · {string.Join(", ", intervals)}",
                IsChecked = previous.Any(entry => entry.StartsWith(name + " ", StringComparison.Ordinal))
            };
            options.Children.Add(check);
            // Each slot of a day becomes one entry, so Monday slots 08:00–12:00 and 13:00–16:00
            // give two entries, each prefixed with Monday's untranslated name.
            return (Check: check, Values: intervals.Select(interval => $"{name} {interval}").ToArray());
        }).ToArray();
        var dialog = new ContentDialog
        {
            XamlRoot = root, RequestedTheme = theme, Title = _translate("Избери работни денови"),
            Content = new ScrollViewer { Content = options, MaxHeight = 400 },
            PrimaryButtonText = _translate("Примени"), CloseButtonText = _translate("Откажи")
        };
        // Apply stays disabled until at least one day is checked, and the direct call below sets
        // the state for days that start pre-checked.
        RoutedEventHandler validate = (_, _) => dialog.IsPrimaryButtonEnabled = days.Any(day => day.Check.IsChecked == true);
        foreach (var day in days) { day.Check.Checked += validate; day.Check.Unchecked += validate; }
        validate(null, null);
        // Cancelling leaves the previous selection untouched.
        if (await dialog.ShowAsync() is not ContentDialogResult.Primary) return;
        // Entries are joined with "; " so that the trimmed split on ';' in the next ShowPicker
        // call recovers the same entries.
        _selection = string.Join("; ", days.Where(day => day.Check.IsChecked == true).SelectMany(day => day.Values));
        Render();
    }

    private void Render()
    {
        var custom = _mode.SelectedIndex is 1;
        _summary.Text = _selection; _summary.Visibility = custom && _selection.Length > 0 ? Visibility.Visible : Visibility.Collapsed;
        _choose.Visibility = custom ? Visibility.Visible : Visibility.Collapsed;
    }

    /// <summary>
    /// These names stay untranslated because they form part of the stored value, and any value not
    /// listed, Sunday included, takes the last arm.
    /// </summary>
    private static string DayName(DayOfWeek day) => day switch
    {
        DayOfWeek.Monday => "Понеделник", DayOfWeek.Tuesday => "Вторник",
        DayOfWeek.Wednesday => "Среда", DayOfWeek.Thursday => "Четврток",
        DayOfWeek.Friday => "Петок", DayOfWeek.Saturday => "Сабота", _ => "Недела"
    };
}
