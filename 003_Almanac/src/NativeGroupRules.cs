/*
 * Turns a generic group form into a rule-driven editor. Staff and language fields, legal rule and
 * programme hours become combo boxes whose choices come from the configuration. The group type
 * narrows the legal rules, and the stay type sets the hours range. A checkbox shows or hides the
 * four founder-exception fields. Attach hooks up these dependencies once and returns a callback
 * that later writes the derived and resolved values into a save payload.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

internal static class NativeGroupRules
{
    internal static Action<JObject> Attach(StackPanel panel, Dictionary<string, FrameworkElement> controls, JObject definition, JObject configuration, JObject row, Func<string, string> t, Action<Action>? bindRefresh = null, IdentityScope? scope = null)
    {
        // The age band and ownership are computed when the payload is built, so their own inputs
        // are hidden rather than edited.
        foreach (var key in new[] { "age_band", "ownership" })
        {
            if (controls.TryGetValue(key, out var manual))
                manual.Visibility = Visibility.Collapsed;
        }

        // Reads any control as a string: text as typed, dates in wire format, and combos by their
        // selected item's Tag. A missing key or unknown control type yields "".
        string ComboValue(string key) => controls.GetValueOrDefault(key) switch
        {
            TextBox text => text.Text,
            CalendarDatePicker date => AlmanacValues.WireDate(date.Date),
            ComboBox combo => (combo.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "",
            _ => ""
        };

        // Swaps the control at the same panel position for a fresh combo and updates the controls
        // map, so later ComboValue calls read the new combo. It returns null when the key is
        // unknown or the control is not in this panel. First throws if the definition has no field
        // with this key.
        ComboBox? SetCombo(string key, IEnumerable<(string, string)> choices, string selected)
        {
            if (!controls.TryGetValue(key, out var existing)) return null;
            var index = panel.Children.IndexOf(existing);
            if (index < 0) return null;
            var label = definition["fields"]!.OfType<JObject>().First(f => f.Value<string>("key") == key).Value<string>("mk");
            var combo = new ComboBox { Header = t(label!) };
            combo.HorizontalAlignment = HorizontalAlignment.Stretch;
            // The leading dash item carries Tag "", so "no selection" reads back as "". It is also
            // the fallback when the selected value is absent.
            combo.Items.Add(new ComboBoxItem { Content = "—", Tag = "" });
            foreach (var (value, text) in choices)
                combo.Items.Add(new ComboBoxItem { Content = text, Tag = value });
            combo.SelectedItem = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(c => c.Tag?.ToString() == selected) ?? combo.Items[0];
            panel.Children.RemoveAt(index);
            panel.Children.Insert(index, combo);
            controls[key] = combo;
            return combo;
        }

        void UpdateStaff(bool initial)
        {
            foreach (var key in new[] { "educator", "caregiver", "language" })
            {
                var rows = configuration[key == "language" ? "languages" : "staff"] as JArray ?? new();
                var eligible = rows.OfType<JObject>().Where(r => key == "language" || r.Value<string>("role") == key).ToList();
                // current is the shown name. It is the selected item's Content when a real choice
                // is picked; otherwise it is the control's value, which on the first pass is the
                // stored name text.
                var current = controls.GetValueOrDefault(key) is ComboBox combo && combo.SelectedItem is ComboBoxItem item && (item.Tag as string) != ""
                    ? item.Content?.ToString() ?? "" : ComboValue(key);
                var selected = initial ? row?["fields"]?.Value<string>($"{key}_id") : ComboValue(key);
                // A stored name with no id becomes the "__legacy__" choice, so the name stays
                // visible and is kept on save.
                if (string.IsNullOrEmpty(selected)) selected = current == "" ? "" : "__legacy__";
                var choices = eligible.Select(o => (o["id"]!.ToString(), o.Value<string>("name") ?? "")).ToList();
                // An id no longer eligible is appended with the current name, so refreshing never
                // silently drops an existing assignment.
                if (selected != "" && choices.All(c => c.Item1 != selected))
                    choices.Add((selected, current));
                SetCombo(key, choices, selected);
            }
        }
        UpdateStaff(true);
        if (bindRefresh != null) bindRefresh(() => UpdateStaff(false));

        // Changing the group type or stay type rebuilds the dependent combo with reset set, which
        // clears its selection. The initial calls keep the saved values.
        if (controls.GetValueOrDefault("group_type") is ComboBox groupType) groupType.SelectionChanged += (_, _) => UpdateRules(true);
        if (controls.GetValueOrDefault("stay_type") is ComboBox stayType) stayType.SelectionChanged += (_, _) => UpdateHours(true);
        UpdateRules(false);
        UpdateHours(false);

        void UpdateRules(bool reset)
        {
            var type = ComboValue("group_type");
            var current = reset ? "" : ComboValue("legal_rule");
            var field = definition["fields"]!.OfType<JObject>().First(f => f.Value<string>("key") == "legal_rule");
            // An option matches when its value starts with the group type; "school_age" matches
            // the prefix "school_". An empty type shows every option. The handler is attached only
            // after the selection is set, so the month limits fill only on a later change.
            if (SetCombo("legal_rule", (field["options"] as JArray ?? new()).OfType<JObject>().Where(c => type == "" || c.Value<string>("value")!.StartsWith(type == "school_age" ? "school_" : type)).Select(c => (c.Value<string>("value")!, t(c.Value<string>("mk")!))), current) is { } combo) combo.SelectionChanged += (_, _) =>
            {
                // The chosen rule is looked up in groupNorms by key. A rule without a norm leaves
                // the month boxes untouched.
                var norm = (configuration["groupNorms"] as JArray ?? new()).OfType<JObject>().FirstOrDefault(n => n.Value<string>("key") == ComboValue("legal_rule"));
                if (norm == null) return;
                if (controls.GetValueOrDefault("minimum_months") is TextBox minimum)
                    minimum.Text = norm["minMonths"]?.ToString() ?? "";
                if (controls.GetValueOrDefault("maximum_months") is TextBox maximum)
                    maximum.Text = norm["maxMonths"]?.ToString() ?? "";
            };
        }

        void UpdateHours(bool reset)
        {
            var stay = ComboValue("stay_type");
            // For example, "half_day" gives 4 to 6 hours in one-minute steps: minutes 240 to 360.
            // Minute 270 becomes value "4.5" with text "4:30". "shortened" instead lists whole
            // numbers from 260 to 600.
            var (start, end) = stay switch { "full_day" => (9, 11), "half_day" => (4, 6), "shortened" => (260, 600), "outside" => (3, 3), _ => (1, 24) };
            var choices = new List<(string Value, string Text)>();
            if (stay == "shortened")
                for (var hours = start; hours <= end; hours++) choices.Add((hours.ToString(), hours.ToString()));
            else
                for (var minutes = start * 60; minutes <= end * 60; minutes++) choices.Add(((minutes / 60m).ToString(CultureInfo.InvariantCulture), $"{minutes / 60}:{minutes % 60:00}"));
            var selected = reset ? "" : ComboValue("programme_hours");
            // A saved value outside the new range is appended as its own choice rather than lost.
            if (selected != "" && choices.All(c => c.Value != selected)) choices.Add((selected, selected));
            if (SetCombo("programme_hours", choices, selected) is { } combo) { combo.IsEnabled = stay != ""; combo.Header = t(stay == "shortened" ? "Траење (часови годишно)" : "Траење (часови дневно)"); }
        }

        var exceptions = new[] { "founder_approval_number", "founder_approval_date", "founder_approval_original", "approved_capacity" };
        // The box starts checked whenever any exception field already holds a value.
        var exception = new CheckBox { Content = t("Согласност од основач за исклучок"), IsChecked = exceptions.Any(k => ComboValue(k) != "") };
        panel.Children.Add(exception);
        exception.Checked += (_, _) => UpdateExceptions();
        exception.Unchecked += (_, _) => UpdateExceptions();
        void UpdateExceptions()
        {
            foreach (var key in exceptions)
            {
                if (controls.TryGetValue(key, out var manual))
                    manual.Visibility = exception.IsChecked == true ? Visibility.Visible : Visibility.Collapsed;
            }
        }
        UpdateExceptions();
        var ownership = configuration["settings"]?.Value<string>("ownership");
        if (string.IsNullOrEmpty(ownership))
            panel.Children.Add(new TextBlock { Text = t("Задајте јавна/приватна во поставките на установата."), TextWrapping = TextWrapping.Wrap });

        return payload =>
        {
            // The minimum and maximum are joined with an en dash, so "12" and "24" give "12–24".
            payload["age_band"] = ComboValue("minimum_months") + "–" + ComboValue("maximum_months");
            payload["ownership"] = configuration["settings"]?.Value<string>("ownership") ?? "";
            foreach (var key in new[] { "educator", "caregiver", "language" })
            {
                var id = ComboValue(key);
                var collection = key == "language" ? "languages" : "staff";
                var legacyName = row?["fields"]?.Value<string>(key) ?? "";
                // The legacy choice saves an empty id and keeps a name. That name comes from
                // LegacyEntityReference when a scope is given, or otherwise from the row's stored
                // name.
                if (id == "__legacy__")
                {
                    var legacy = scope == null ? null : new LegacyEntityReference(scope, collection, legacyName);
                    payload[$"{key}_id"] = "";
                    payload[key] = legacy?.DisplayText ?? legacyName;
                    continue;
                }
                if (id == "")
                {
                    payload[$"{key}_id"] = "";
                    payload[key] = "";
                    continue;
                }
                if (scope != null) EntityId.Read(scope, collection, id);
                var value = (configuration[key == "language" ? "languages" : "staff"] as JArray ?? new()).OfType<JObject>()
                    .FirstOrDefault(r => (key == "language" || r.Value<string>("role") == key) && IdentifierNumber.Same(r["id"], id));
                // An id not found among eligible rows is accepted only if it equals the row's
                // stored id. Any other id throws AlmanacIdentityException.
                if (value == null && !IdentifierNumber.Same(row?["fields"]?[$"{key}_id"], id))
                    throw new AlmanacIdentityException(false);
                payload[$"{key}_id"] = id;
                payload[key] = value?.Value<string>("name") ?? legacyName;
            }
            // With the checkbox cleared, every exception field is blanked even if the hidden
            // inputs still hold text.
            if (exception.IsChecked != true)
                foreach (var key in exceptions) payload[key] = "";
        };
    }
}
