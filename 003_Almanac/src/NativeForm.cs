/*
 * Builds a vertical form whose inputs are each registered under a key and read back as a JObject.
 * Callers add fields with the typed helpers, or through Specs from spec arrays, before using
 * Value, Set, Values or Apply, because those look controls up by key. Values checks the visible
 * required fields and then returns the visible ones. Apply overlays that result on a stored row's
 * fields to form a save request.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac
{
    internal sealed class NativeForm : StackPanel
    {
        /// <summary>
        /// Read and parsed once, when the type is first used; a missing or malformed file fails
        /// that first use. Specs reads its "choices" section, where each list is keyed by field
        /// type.
        /// </summary>
        internal static JObject Catalog { get; } = JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Catalogs", "native-workflows.json")));
        internal bool IsWorking { get; set; }
        /// <summary>
        /// Invoked at the start of Values, before anything is read, so a caller can bring control
        /// contents up to date.
        /// </summary>
        internal Action? BeforeRead { get; set; }
        internal Func<Func<Task>, Task>? SuspendAsync { get; set; }
        private readonly LanguageX _language;
        private readonly IdentityScope? _identityScope;
        /// <summary>
        /// Keyed by field key; adding the same key twice throws from Dictionary.Add.
        /// </summary>
        internal Dictionary<string, Control> Inputs { get; } = new();
        /// <summary>
        /// Only enforced while the field's control is visible.
        /// </summary>
        private readonly HashSet<string> _required = new();
        /// <summary>
        /// Without an identity scope, Specs shows period, group and program fields as plain choices
        /// rather than identity-aware pickers.
        /// </summary>
        internal NativeForm(LanguageX language, IdentityScope? identityScope = null) { _language = language; _identityScope = identityScope; Spacing = 12; MinWidth = 380; }
        internal string T(string value) => KindergartenService.Translate(value, _language);
        internal void Text(string key, string label, string value = "", bool required = false, bool multiline = false, bool readOnly = false)
        {
            // The header gets " *" when required; multiline boxes get a taller minimum height.
            var input = new TextBox() { Header = T(label) + (required ? " *" : ""), Text = value, AcceptsReturn = multiline, TextWrapping = TextWrapping.Wrap, MaxLength = 12000, IsReadOnly = readOnly, MinHeight = multiline ? 90 : 0 };
            Add(key, input, required);
        }
        internal void Date(string key, string label, string value = "", bool required = false, bool readOnly = false)
        {
            var input = ValueControls.Date(value, _language, T(label) + (required ? " *" : ""), readOnly);
            Add(key, input, required);
        }
        internal void Number(string key, string label, string value = "", bool required = false, bool integer = false, bool readOnly = false, string? currency = null)
        { var input = ValueControls.Number(value, integer, _language, T(label) + (required ? " *" : ""), readOnly, currency); Add(key, input, required); }
        internal void Time(string key, string label, string value = "", bool required = false)
        { var input = ValueControls.Time(value, _language, T(label) + (required ? " *" : "")); Add(key, input, required); }
        internal void Check(string key, string label, bool value) { Add(key, new CheckBox() { Content = T(label), IsChecked = value }, false); }
        internal ComboBox Choice(string key, string label, IEnumerable<(string Value, string Label)> choices, string value = "",
            bool required = false)
        {
            var combo = new ComboBox { Header = T(label) + (required ? " *" : ""), HorizontalAlignment = HorizontalAlignment.Stretch };
            Add(key, combo, required);
            SetChoices(key, choices, value);
            return combo;
        }
        /// <summary>
        /// Throws if the key is missing or its control is not a ComboBox. The items are rebuilt
        /// only when their (tag, content) pairs differ from the placeholder followed by the
        /// options, so repeated calls with the same list keep the items and only reselect.
        /// </summary>
        internal void SetChoices(string key, IEnumerable<(string Value, string Label)> choices, string value = "")
        {
            var combo = (ComboBox)Inputs[key];
            var options = choices.ToArray();
            if (!combo.Items.OfType<ComboBoxItem>().Select(i => (i.Tag?.ToString() ?? "", i.Content?.ToString() ?? ""))
                .SequenceEqual(new[] { ("", "—") }.Concat(options)))
            {
                combo.Items.Clear();
                combo.Items.Add(new ComboBoxItem { Content = "—", Tag = "" });
                foreach (var (Value, Label) in options)
                    combo.Items.Add(IdentitySelection.Option(combo, Value, Label));
            }
            // Falls back to the placeholder at index 0 when no item matches the value.
            combo.SelectedItem = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(i => IdentitySelection.Matches(
                combo, i, value))
                ?? combo.Items[0];
        }
        /// <summary>
        /// Each row becomes an item labelled "#id · name-or-title · year". A row {id:5,
        /// name:"Blue"} with no year gives "#5 · Blue · ", because the null year joins as an empty
        /// string.
        /// </summary>
        internal ComboBox Reference(string key, string label, IdentityScope scope, string module,
            IEnumerable<JObject> rows, string value = "", bool required = false, bool preserveMissing = false)
        {
            var combo = new ComboBox { Header = T(label) + (required ? " *" : ""), HorizontalAlignment = HorizontalAlignment.Stretch };
            IdentitySelection.ExpectEntity(combo, scope, module);
            Add(key, combo, required);
            combo.Items.Add(new ComboBoxItem { Content = "—", Tag = "" });
            foreach (var row in rows)
                combo.Items.Add(IdentitySelection.Entity(combo, scope, module, row, "#" + row["id"] + " · " +
                    (row.Value<string>("name") ?? row["fields"]?.Value<string>("title") ?? "") + " · " +
                    (row.Value<string>("year") ?? row["fields"]?.Value<string>("year"))));
            var selected = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(i => IdentitySelection.Matches(
                combo, i, value));
            // Handles a value that names an identifier absent from the rows.
            var identifier = IdentifierNumber.Read(value);
            if (selected == null && identifier is { } id)
            {
                // Without preserveMissing, an unknown reference aborts building the form.
                if (!preserveMissing) throw new AlmanacIdentityException(false);
                // The placeholder item keeps an existing record's reference. It is disabled, so it
                // cannot be picked again.
                selected = IdentitySelection.Entity(combo, scope, module, new JObject { ["id"] = id }, "#" + id);
                selected.IsEnabled = false;
                combo.Items.Add(selected);
            }
            combo.SelectedItem = selected ?? combo.Items[0];
            return combo;
        }
        /// <summary>
        /// Unlike Reference, the selection here matches an item's tag to the value directly.
        /// </summary>
        internal ComboBox PeriodChoice(string key, string label, IdentityScope scope,
            IEnumerable<JObject> rows, string value = "", bool required = false, bool existing = false)
        {
            var combo = new ComboBox { Header = T(label) + (required ? " *" : ""), HorizontalAlignment = HorizontalAlignment.Stretch };
            var records = rows.ToArray();
            // Called with the materialized array, so the rows are enumerated only once.
            PeriodReference.List(scope, records);
            IdentitySelection.ExpectPeriod(combo, scope);
            Add(key, combo, required);
            combo.Items.Add(new ComboBoxItem { Content = "—", Tag = "" });
            foreach (var row in records)
                combo.Items.Add(IdentitySelection.Period(combo, scope, row, row["name"]?.ToString() ?? row["fields"]?["name"]?.ToString() ?? ""));
            var selected = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(i => (i.Tag?.ToString() ?? "") == value);
            // Only when editing existing values does an unlisted period get a historical item;
            // otherwise the placeholder is selected.
            if (selected == null && value != "" && existing)
            {
                selected = IdentitySelection.HistoricalPeriod(combo, scope, value);
                combo.Items.Add(selected);
            }
            combo.SelectedItem = selected ?? combo.Items[0];
            return combo;
        }
        /// <summary>
        /// Selects a choice by its position; 0 is the "—" placeholder that SetChoices puts first.
        /// </summary>
        internal void Select(string key, int index) => ((ComboBox)Inputs[key]).SelectedIndex = index;
        /// <summary>
        /// ComboBox reports -1 when nothing is selected.
        /// </summary>
        internal int SelectedIndex(string key) => ((ComboBox)Inputs[key]).SelectedIndex;
        /// <summary>
        /// Gives each control the automation id "NativeField-" plus its key. A duplicate key throws
        /// at Inputs.Add, before the control is shown.
        /// </summary>
        private void Add(string key, Control control, bool required)
        { AutomationProperties.SetAutomationId(control, "NativeField-" + key); Inputs.Add(key, control); Children.Add(control); if (required) _required.Add(key); }
        /// <summary>
        /// An unknown key yields "", the same value the required check treats as empty.
        /// </summary>
        internal string Value(string key) => Inputs.GetValueOrDefault(key) is Control c ? ValueControls.Value(c, _language) : "";
        /// <summary>
        /// An unknown key or a CheckBox is ignored. For a combo, an unmatched value sets
        /// SelectedItem to null, clearing the selection instead of choosing the placeholder as
        /// SetChoices does.
        /// </summary>
        internal void Set(string key, string value)
        {
            if (Inputs.GetValueOrDefault(key) is TextBox text) ValueControls.Set(text, value, _language);
            else if (Inputs.GetValueOrDefault(key) is CalendarDatePicker picker) picker.Date = AlmanacValues.PickerDate(value);
            else if (Inputs.GetValueOrDefault(key) is ComboBox combo)
                combo.SelectedItem = combo.Items.OfType<ComboBoxItem>().FirstOrDefault(i => IdentitySelection.Matches(
                    combo, i, value));
        }
        /// <summary>
        /// Throws InvalidOperationException for the first visible required field that is empty,
        /// adding that control's header to the translated message. Hidden inputs are left out of
        /// both the check and the result.
        /// </summary>
        internal JObject Values() { BeforeRead?.Invoke(); foreach (var key in _required.Where(k => Inputs[k].Visibility == Visibility.Visible && Value(k) == "")) throw new InvalidOperationException(T("Пополнете ги задолжителните полиња.") + " " + (Inputs[key] is TextBox t ? t.Header : Inputs[key] is ComboBox c ? c.Header : Inputs[key] is CalendarDatePicker d ? d.Header : "")); return new JObject(Inputs.Where(p => p.Value.Visibility == Visibility.Visible).Select(p => new JProperty(p.Key, Value(p.Key)))); }
        /// <summary>
        /// True when every visible required field is filled; otherwise the localized message of
        /// Values is thrown, so the action that asked shows it.
        /// </summary>
        internal bool Validate() { Values(); return true; }
        /// <summary>
        /// A save request for the row: its id, revision and module with its stored fields updated
        /// by the form's values. Without a row it describes a new record.
        /// </summary>
        internal JObject Apply(JObject? row)
        {
            // A deep clone, so the caller's row is not changed by the merge.
            var fields = (JObject)(row?["fields"]?.DeepClone() ?? new JObject());
            // Form values overwrite stored fields with the same key; others stay. Fields {a:"1",
            // b:"2"} merged with form {b:"3"} give {a:"1", b:"3"}.
            fields.Merge(Values());
            // Without a row, id and revision are 0 and module is null. requestId is copied from
            // the merged "_requestId" field, if any.
            return new JObject { ["id"] = row?["id"] ?? 0, ["revision"] = row?["revision"] ?? 0, ["module"] = row?["module"], ["requestId"] = fields["_requestId"], ["fields"] = fields };
        }
        /// <summary>
        /// Adds three text fields, the second multiline, all sharing one required flag.
        /// </summary>
        internal void Evidence(bool required = true) { Text("decision", "Број на решение", "", required); Text("reason", "Причина", "", required, true); Text("signedOriginal", "Потпишан оригинал / директорска заверка", "", required); }
        internal void Specs(IEnumerable<JArray> specs, JObject values, JArray? references = null)
        {
            foreach (var spec in specs)
            {
                // Spec layout: index 0 is the key, 1 the label, 5 the optional type (default
                // "text") and 6 the optional required flag.
                var key = spec[0]!.ToString();
                var label = spec[1]!.ToString();
                var type = (spec.Count > 5 ? spec[5]?.ToString() : null) ?? "text";
                // Required only when index 6 exists and is a JSON boolean true.
                var required = spec.Count > 6 && spec[6]?.Type == JTokenType.Boolean && spec[6]!.Value<bool>();
                var current = values.Value<string>(key) ?? "";
                // Catalog rows hold the value at 0 and the labels at 1–4. Index 1 goes through T
                // for the default language; 2, 3 and 4 are used as they stand for the other three
                // languages.
                if (Catalog["choices"]?[type] is JArray choiceList)
                    Choice(key, label, choiceList.OfType<JArray>().Select(c => (c[0]!.ToString(), _language is LanguageX.Angliski ? c[2]!.ToString() : _language is LanguageX.Turski ? c[3]!.ToString() : _language is LanguageX.Albanski ? c[4]!.ToString() : T(c[1]!.ToString()))), current, required);
                else if (_identityScope is not null && type == "period")
                    PeriodChoice(key, label, _identityScope, (references ?? new JArray()).OfType<JObject>()
                        .Where(r => r.Value<string>("module") == "period"), current, required,
                        values.Count > 0);
                else if (_identityScope is not null && (type == "group" || type == "program"))
                    Reference(key, label, _identityScope, type == "group"
                        ? "ec_groups" : "ec_programs", (references ?? new JArray()).OfType<JObject>()
                        .Where(r => r.Value<string>("module") == (type == "group" ? "ec_groups" : "ec_programs")), current, required,
                        values.Count > 0);
                else if (type is "period" or "group" or "program")
                    Choice(key, label, (references ?? new JArray()).OfType<JObject>()
                        .Where(r => type == "period" ? r.Value<string>("module") == "period"
                        : r.Value<string>("module") == (type == "group" ? "ec_groups" : "ec_programs")).Select(r => (
                        type == "period" ? r.Value<string>("name") ?? "" : r["id"]!.ToString(), r.Value<string>("name") ?? "")), current, required);
                else if (type == "date") Date(key, label, current, required);
                else if (type == "decimal" || (type == "number" && !key.EndsWith("_id", StringComparison.Ordinal)))
                    Number(key, label, current, required, type == "number",
                        currency: key is "amount" or "settlement" or "refund" ? "MKD" : null);
                else Text(key, label, current, required, type == "textarea");
            }
        }
    }
}
