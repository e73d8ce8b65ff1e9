/*
 * Builds and runs the record editor for one module, either as a blank form (row null) or for an
 * existing row. EditAsync reads the module's field definitions and loads any reference lists the
 * form needs. It then creates one editor control per field in a StackPanel and registers each in
 * the shared _fields map by field key. Later layout helpers, read-only handling and the save
 * callback all find controls through that map. The save callback turns every control back into a
 * JSON value and sends a create or a patch, and a 409 conflict turns the next save click into a
 * reload. Once the try block ends, successful or not, LoadAsync reloads the page.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

public sealed partial class KindergartenPage
{
    /// <summary>
    /// Opens the editor for row, or a blank form when row is null. editModule overrides the page's
    /// current module, and defaults prefills a new row; any field with a non-null default is shown
    /// but disabled. The module key must exist in the chosen definition list, because First throws
    /// otherwise, and it does so before the busy state is set.
    /// </summary>
    private async Task EditAsync(JObject row, string editModule = null, JObject defaults = null)
    {
        // Returns without opening anything while _busy is set.
        if (_busy) return;
        var module = editModule ?? _module;
        // Center pages read CenterDefinitions; the teacher selector later looks up ec_staff in
        // this same list.
        var definitions = _center
            ? KindergartenService.CenterDefinitions
            : KindergartenService.Definitions;
        var editDefinition = definitions.OfType<JObject>().First(definition =>
            (string)definition["key"] == module);
        SetBusy(true, true);
        _status.IsOpen = false;
        try
        {
            var panel = new StackPanel { Spacing = 12 };
            _fields.Clear();
            // Flags such as readOnly and periodIndependent are read from effectiveDefinition,
            // which the profile may adjust, while the field list itself always comes from
            // editDefinition.
            var effectiveDefinition = _profile is null
                ? editDefinition
                : CatalogCompatibility.EffectiveDefinition(_profile, editDefinition);
            // Archived and calculated rows are read-only whatever the definition says; a new row
            // has no state, so only the definition's readOnly flag applies to it.
            var readOnly = (string)row?["state"] is "archived" or "calculated"
                || effectiveDefinition.Value<bool>("readOnly");
            // A center form requests all of its reference lists at once;
            // other forms load each list on the route the module requires.
            var referenceCache = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<JObject>>();
            // Duplicates are dropped, so two fields that both refer to ec_staff produce one entry
            // and each list is requested and cached only once.
            var requestedReferences = editDefinition["fields"].OfType<JObject>()
                .Where(field => (string)field["type"] == "reference")
                .Select(field => (string)field["ref"]).Distinct().ToArray();
            if (_center && requestedReferences.Length != 0)
            {
                // The response must hold references[module] for every requested module; each list
                // is cached for the reference combos, the teacher selector and BindReferences.
                var response = await _service.PortalAsync("references",
                    new JObject { ["modules"] = new JArray(requestedReferences) });
                foreach (var requested in requestedReferences)
                    referenceCache[requested] = response["references"][requested]
                        .OfType<JObject>().ToList();
            }
            // A guardian's relationship is semantic, not local text. Keep one
            // typed editor through both creation and every later correction.
            GuardianRelationshipEditor guardianRelationship = null;
            // A new program gets a generated title, so its title field is skipped; when defaults
            // also supply group_id and year, those two fields are still created and submitted but
            // collapsed.
            var generateSubjectTitle = module == "ec_programs" && row is null;
            var subjectFromGroup = generateSubjectTitle
                && defaults?["group_id"] is not null
                && defaults["year"] is not null;
            // Group configuration is enforced while the field is edited, before
            // the server ever receives the assignment.
            var centerGroup = module is "ec_groups" or "ec_group_catalog";
            var groupRangeMessage = T(
                "Возраста на групата мора да биде од 3 до 14 години, а капацитетот најмалку 1.");
            foreach (var field in editDefinition["fields"].OfType<JObject>())
            {
                var key = (string)field["key"];
                if (generateSubjectTitle && key == "title") continue;
                // A period-independent definition shows no year field.
                if (_center && key == "year" && effectiveDefinition.Value<bool>("periodIndependent")) continue;
                // The trailing 'or' belongs to the key pattern, so both year and title are skipped
                // for children and guardians.
                if ((module is "ec_children" or "ec_guardians") && key is "year" or "title") continue;
                // The relationship gets its own typed editor, which is added to the panel but not
                // to _fields, so its read-only state is handled separately below.
                if (module == "ec_guardians" && key == "relationship")
                {
                    // Creation may arrive with a default; an existing row keeps
                    // its stored relationship.
                    var initialRelationship = row?["fields"]?[key]?.ToString()
                        ?? defaults?[key]?.ToString() ?? "";
                    guardianRelationship = new GuardianRelationshipEditor(
                        initialRelationship, T);
                    panel.Children.Add(guardianRelationship);
                    continue;
                }
                if (_center && module == "ec_lessons" && key == "document_json") continue;
                // A new row takes the caller's default, falling back to the page's year text for
                // the year field and to '' otherwise; an existing row takes its stored value, and
                // a missing value becomes ''.
                var value = row is null
                    ? (defaults?[key]?.ToString() ?? (key == "year" ? _year.Text : ""))
                    : row["fields"]?[key]?.ToString() ?? "";
                // A trailing asterisk marks required fields.
                var label = T((string)field["mk"])
                    + (field.Value<bool>("required") ? " *" : "");
                FrameworkElement editor;
                if (_center && key == "year")
                {
                    // A blank year on a new center row defaults to the name of the first period
                    // flagged current, or stays '' when no period is.
                    if (row is null && value == "") value = (string)_periods.OfType<JObject>()
                        .FirstOrDefault(period => period.Value<bool>("current"))?["name"] ?? "";
                    editor = CenterPeriodDialogs.Selector(_periods, value, label, false,
                        !field.Value<bool>("required"), row is not null, _service.SelectionScope);
                }
                else if (!_center && key == "year"
                    && AlmanacContract.Supports(_profile ?? new JObject(),
                        "yearLifecycleVersion"))
                {
                    // Almanac years are reshaped into the id, name, start and end objects the
                    // period selector expects, so both page kinds share one year picker.
                    editor = CenterPeriodDialogs.Selector(
                        new JArray(_years.OfType<JObject>().Select(year => new JObject
                        {
                            ["id"] = year["id"],
                            ["name"] = year["fields"]?["name"],
                            ["start"] = year["fields"]?["start_date"],
                            ["end"] = year["fields"]?["end_date"]
                        })), value, label, false, false, row is not null,
                        _service.SelectionScope);
                }
                else if (field["options"] is JArray options)
                {
                    var combo = new ComboBox { Header = label, HorizontalAlignment = HorizontalAlignment.Stretch };
                    foreach (var option in options.OfType<JObject>())
                    {
                        // English pages show the option's en text; other languages translate its
                        // mk text. The stored value goes in Tag.
                        var item = new ComboBoxItem
                        {
                            Content = _language == LanguageX.Angliski ? (string)option["en"] : T((string)option["mk"]),
                            Tag = (string)option["value"]
                        };
                        combo.Items.Add(item);
                        // Only an option whose value equals the current value is preselected; an
                        // unknown stored value leaves nothing selected, and the save switch then
                        // sends null.
                        if (item.Tag?.ToString() == value) combo.SelectedItem = item;
                    }
                    editor = combo;
                }
                else if ((string)field["type"] == "reference")
                {
                    // A subject belongs to the calendar year through its
                    // assigned group, so its row shows the group's year. Other
                    // referenced records still show their own stored year.
                    if (_center && key == "teacher_id")
                    {
                        // Teachers come from the cached ec_staff list, or an empty list when none
                        // was fetched, together with the ec_staff definition from the same
                        // definition list.
                        editor = TeacherSelector.Create(_service, referenceCache.GetValueOrDefault("ec_staff")
                            ?? new System.Collections.Generic.List<JObject>(),
                            definitions.OfType<JObject>().First(definition =>
                                (string)definition["key"] == "ec_staff"), _periods,
                            value, _year.Text, _language);
                    }
                    else
                    {
                        var combo = new ComboBox { Header = label, HorizontalAlignment = HorizontalAlignment.Stretch };
                        if (!field.Value<bool>("required"))
                        {
                            // Optional references get a leading '—' item with an empty Tag, which
                            // the save switch turns into null.
                            var empty = new ComboBoxItem { Content = "—", Tag = "" };
                            combo.Items.Add(empty);
                            if (value == "") combo.SelectedItem = empty;
                        }
                        var refModule = (string)field["ref"];
                        // A list that was not prefetched is loaded once and cached, so a later
                        // field that refers to the same module reuses it.
                        if (!referenceCache.TryGetValue(refModule, out var refs))
                            referenceCache[refModule] = refs = await ReferenceRowsAsync(refModule);
                        foreach (var reference in refs)
                        {
                            // For id 7 titled A this shows '#7 · A' for subjects and group catalog
                            // entries; other modules append ' · ' and the referenced row's stored
                            // year.
                            var itemContent = $"#{reference["id"]} · {reference["fields"]?["title"]}"
                                + (refModule is not ("ec_subjects" or "ec_group_catalog")
                                    ? $" · {reference["fields"]?["year"]}" : "");
                            var item = IdentitySelection.Entity(combo, _service.SelectionScope,
                                refModule, reference, itemContent);
                            combo.Items.Add(item);
                            if (IdentitySelection.Matches(combo, item, value)) combo.SelectedItem = item;
                        }
                        editor = combo;
                    }
                }
                else if ((string)field["type"] == "date")
                {
                    editor = ValueControls.Date(value, _language, label);
                }
                else if ((string)field["type"] is "number" or "decimal")
                {
                    // The flag is true only for 'number', which separates whole numbers from
                    // 'decimal'.
                    editor = ValueControls.Number(value, (string)field["type"] == "number",
                        _language, label);
                }
                else if ((string)field["type"] == "time"
                    || key is "arrival_time" or "departure_time")
                {
                    editor = ValueControls.Time(value, _language, label);
                }
                else editor = new TextBox
                {
                    Header = label,
                    Text = value,
                    AcceptsReturn = (string)field["type"] == "multiline",
                    TextWrapping = TextWrapping.Wrap,
                    MaxLength = key == "year" ? 30 : 12000,
                    PlaceholderText = (string)field["type"] == "date" ? "YYYY-MM-DD" : "",
                    IsReadOnly = (string)row?["state"] is "archived" or "calculated"
                };
                // Locked states disable the whole control, which also covers pickers and combos
                // that have no IsReadOnly.
                if ((string)row?["state"] is "archived" or "calculated" && editor is Control lockedControl)
                    lockedControl.IsEnabled = false;
                // Hidden or collapsed fields are still registered in _fields below, so their
                // values are still submitted.
                if (field.Value<bool>("hidden")
                    || (subjectFromGroup && key is "year" or "group_id"))
                    editor.Visibility = Visibility.Collapsed;
                // A default given by the caller fixes that field: the control is disabled, but its
                // value is still sent.
                if (defaults?[key] is not null && editor is Control defaultControl)
                    defaultControl.IsEnabled = false;
                AutomationProperties.SetAutomationId(editor,
                    $"RecordField-{module}-{key}");
                // The digit filter applies only when the age or capacity editor is a TextBox.
                if (centerGroup && key is "minimum_age" or "maximum_age" or "capacity")
                {
                    if (editor is TextBox ageBox)
                    {
                        // A non-ASCII digit would parse locally yet the Almanac
                        // API correctly rejects it. Filter the requested text
                        // while it is typed instead of relying on disabled paste.
                        ageBox.InputScope = new InputScope();
                        ageBox.InputScope.Names.Add(
                            new InputScopeName { NameValue = InputScopeNameValue.Digits });
                        // The whole proposed text is checked, so pasting '1a' is rejected as a
                        // unit, while clearing the box is allowed because Any is false on empty
                        // text.
                        ageBox.BeforeTextChanging += (_, args) =>
                            args.Cancel = args.NewText.Any(character => character is < '0' or > '9');
                    }
                }
                panel.Children.Add(editor);
                // A later field with the same key overwrites the earlier entry; this map is the
                // save callback's only route to the controls.
                _fields[key] = editor;
                // A full-name text box, found by its key or by its English label, is handed to
                // PersonNameFields together with the panel.
                if (editor is TextBox nameText
                    && (key == "full_name" || (string)field["en"] == "Full name"))
                    PersonNameFields.Split(panel, nameText, T,
                        field.Value<bool>("required"));
            }
            if (centerGroup && _fields.TryGetValue("minimum_age", out var minimumField)
                && _fields.TryGetValue("maximum_age", out var maximumField))
            {
                // Both age limits sit side by side with the group's range rule
                // beneath them.
                var minimumAt = panel.Children.IndexOf(minimumField);
                panel.Children.Remove(minimumField);
                panel.Children.Remove(maximumField);
                var rangeGrid = new Grid { ColumnSpacing = 10 };
                rangeGrid.ColumnDefinitions.Add(new ColumnDefinition());
                rangeGrid.ColumnDefinitions.Add(new ColumnDefinition());
                rangeGrid.Children.Add(minimumField);
                Grid.SetColumn(maximumField, 1);
                rangeGrid.Children.Add(maximumField);
                panel.Children.Insert(minimumAt, rangeGrid);
                panel.Children.Insert(minimumAt + 1, new TextBlock
                {
                    Text = groupRangeMessage,
                    TextWrapping = TextWrapping.Wrap
                });
            }
            // Center forms pass the reference cache on, so BindReferences works from the lists
            // already loaded above.
            if (_center)
                CenterLessonControls.BindReferences(module, _fields, referenceCache,
                    _service.SelectionScope);
            Action<JObject> normalizeGroup = null;
            Action refreshGroup = null;
            JObject groupConfiguration = null;
            // Attach returns a normalizer that is applied to the collected fields before saving,
            // and hands back a refresh action through the callback, stored in refreshGroup for use
            // after the settings dialog.
            if (!_center && module == "groups"
                && AlmanacContract.Supports(_profile ?? new JObject(), "groupConfigurationVersion"))
            {
                // Group rules follow the portal's own group options.
                groupConfiguration = await _service.PortalAsync(
                    "group_options", null);
                normalizeGroup = NativeGroupRules.Attach(panel, _fields,
                    editDefinition, groupConfiguration, row, T,
                    update => refreshGroup = update, _service.SelectionScope);
            }
            // A complete child row shows its stored identity above the
            // editable name; the name preview follows the typed names.
            if (module == "children" || (module == "ec_children" && row is not null))
            {
                // Both inserts go to index 0, so the name preview ends up above the stored
                // identity block, which sits above all fields; a new row gets only the preview.
                if (row is not null) panel.Children.Insert(0, NativeChildIdentity.Create(row,
                    _childGroupsReady
                        ? _childGroups.GetValueOrDefault(row["id"].ToString(), "")
                        : T("Групата не е вчитана"), T));
                var identity = new TextBlock { FontSize = 21, TextWrapping = TextWrapping.Wrap };
                panel.Children.Insert(0, identity);

                // With first name Ana and an empty last name the trimmed name is 'Ana'.
                // ec_children shows '#UO-', the id and the name, other modules a translated 'new'
                // prefix, and blank names clear the text.
                void updateIdentity()
                {
                    var first = _fields.GetValueOrDefault("first_name") as TextBox;
                    var last = _fields.GetValueOrDefault("last_name") as TextBox;
                    identity.Text = ((first?.Text + " " + last?.Text).Trim()) is { Length: > 0 } name
                        ? (module == "ec_children" ? $"#UO-{row?["id"]} · {name}" : T("Нов") + ": " + name)
                        : "";
                }

                foreach (var key in new[] { "first_name", "last_name" })
                    if (_fields.GetValueOrDefault(key) is TextBox nameBox)
                        nameBox.TextChanged += (_, _) => updateIdentity();
                updateIdentity();

                // The previous institution's fields move into one expander.
                var previousGroup = new StackPanel { Spacing = 10 };
                // Only fields that sit directly in the panel are moved, so one already placed
                // elsewhere stays put; the expander is appended last, and only when at least one
                // field moved.
                foreach (var key in new[] { "previous_institution", "previous_register",
                    "transfer_date", "previous_place", "previous_municipality", "previous_year" })
                    if (_fields.TryGetValue(key, out var previousField) &&
                        panel.Children.Contains(previousField))
                    {
                        panel.Children.Remove(previousField);
                        previousGroup.Children.Add(previousField);
                    }
                if (previousGroup.Children.Count > 0)
                    panel.Children.Add(new Expander
                    {
                        Header = T("Претходна градинка"),
                        Content = previousGroup,
                        HorizontalAlignment = HorizontalAlignment.Stretch
                    });
            }
            // By default nothing is uploading; for center materials AddAttachment supplies a check
            // that reports an unfinished upload, and the save callback waits on it.
            Func<bool> lessonUploading = () => false;
            if (_center && module == "ec_materials")
                lessonUploading = CenterLessonControls.AddAttachment(panel, _fields,
                    _service, _owner, T, (string)row?["state"] is "archived" or "calculated");
            // Each call builds a fresh context from the module, definition and row; it runs once
            // now to match the initial annex selection and again on every change.
            void updateAnnex() => new RecordEditContext { Module = module, Page = this, EditDefinition = editDefinition, Row = row }.UpdateAnnexFields();
            if (_fields.GetValueOrDefault("annex") is ComboBox annexBox)
            {
                annexBox.SelectionChanged += (_, _) => { updateAnnex(); };
                updateAnnex();
            }
            // These boxes always exist and their text is sent with every patch, but they are shown
            // only for final rows.
            var decision = new TextBox { Header = T("Број на решение за исправка") };
            var reason = new TextBox { Header = T("Причина за исправка"), AcceptsReturn = true };
            var original = new TextBox { Header = T("Потпишан оригинал / директорска заверка") };
            // Existing final data may be corrected only with a decision number,
            // reason and signed original. New rows never show this group.
            if ((string)row?["state"] == "final")
            {
                panel.Children.Add(decision);
                panel.Children.Add(reason);
                panel.Children.Add(original);
            }
            // This disables only controls in _fields; the relationship editor is outside that map,
            // so it is disabled through its own method.
            if (readOnly)
                foreach (var disabled in _fields.Values.OfType<Control>())
                    disabled.IsEnabled = false;
            if (readOnly)
                guardianRelationship?.Disable();

            // A 409 asks the user to reload the record before saving again.
            var conflicted = false;
            // saving and openGroupSettings are captured by the callbacks below; openGroupSettings
            // tells the reopen loop why the dialog closed.
            var saving = false;
            var openGroupSettings = false;
            // A read-only editor passes an empty primary button text; the title tells viewing an
            // existing row apart from creating a child or another record.
            var dialog = new RecordEditorFlyout(XamlRoot, ActualTheme,
                T(row is not null ? "Преглед / промена" : module == "ec_children"
                    ? "Ново дете" : "Нов запис"), panel,
                readOnly ? "" : T("Зачувај"), T("Откажи"),
                async current =>
            {
                // Every accepted write is serialized, including a duplicate
                // click or Enter.
                if (saving)
                    return;
                saving = true;
                try
                {
                // After a conflict the primary action only closes the dialog and reloads the page,
                // without sending the edited fields again.
                if (conflicted)
                {
                    current.Hide();
                    await LoadAsync();
                    return;
                }
                // An unfinished upload keeps the dialog open without sending anything; native
                // group rules normalize the collected fields before they are sent.
                if (readOnly || lessonUploading())
                    return;
                var fields = new JObject();
                // Each control type maps to a wire value: an empty picker becomes null, and dates
                // and times use the wire formats. The empty-Tag case must come before the
                // string-Tag case, or the '—' item would be sent as '' instead of null.
                foreach (var pair in _fields)
                {
                    JToken value = pair.Value switch
                    {
                        CalendarDatePicker date => date.Date == null ? JValue.CreateNull()
                            : new JValue(AlmanacValues.WireDate(date.Date)),
                        TimePicker time => time.SelectedTime == null ? JValue.CreateNull()
                            : new JValue(AlmanacValues.WireTime(time.SelectedTime)),
                        // An empty optional reference is sent as null.
                        ComboBox combo when combo.SelectedItem is ComboBoxItem selected
                            && (selected.Tag ?? "").ToString() == "" => JValue.CreateNull(),
                        ComboBox { SelectedItem: ComboBoxItem { Tag: string choice } } => new JValue(choice),
                        ComboBox { SelectedItem: null } => JValue.CreateNull(),
                        _ => ValueControls.Value(pair.Value, _language)
                    };
                    fields[pair.Key] = value;
                }
                // Native group rules may rewrite the collected fields before they are sent.
                normalizeGroup?.Invoke(fields);
                try
                {
                    // A new row is created from the fields alone; a patch also carries the id, the
                    // loaded revision as version, and the three correction values.
                    if (row is null)
                        await _service.MutateAsync("create", module,
                            new JObject { ["fields"] = fields });
                    else
                        await _service.MutateAsync("patch", module,
                            new JObject {
                                ["id"] = (long)row["id"],
                                ["version"] = (long)row["revision"],
                                ["fields"] = fields,
                                ["decision_number"] = ValueControls.NullableText(decision),
                                ["decision_reason"] = ValueControls.NullableText(reason),
                                ["document_reference"] = ValueControls.NullableText(original)
                            });
                    _status.Message = T("Податокот е зачуван.");
                    _status.IsOpen = true;
                    // Saving a year copies its trimmed name into the page's year box.
                    if (module == "years")
                        _year.Text = _fields["name"] is TextBox nameBox ? nameBox.Text.Trim() : _year.Text;
                    current.Hide();
                }
                catch (KindergartenServiceException service) when
                    (service.StatusCode == System.Net.HttpStatusCode.Conflict)
                {
                    // The dialog stays open with conflicted set, so the next click takes the
                    // reload path at the top of the callback.
                    conflicted = true;
                    _status.Message = T("Проверете ја промената и обидете се повторно.");
                    _status.IsOpen = true;
                }
                catch (KindergartenServiceException service) when
                    (service.StatusCode == System.Net.HttpStatusCode.BadRequest)
                {
                    _status.Message = T("Внесете валиден датум и соодветни нормативи.");
                    _status.IsOpen = true;
                }
                catch (KindergartenServiceException)
                {
                    // Other service errors also leave the dialog open for another try; exceptions
                    // of other types are not caught here.
                    _status.Message = T("Зачувувањето е одбиено.");
                    _status.IsOpen = true;
                }
                }
                finally
                {
                    // The flag is cleared after every outcome, including the early returns, so the
                    // next click is accepted.
                    saving = false;
                }
            }, () => conflicted, false, 360);

            // The settings button appears only when native group options were loaded and the row
            // is not archived or calculated.
            if (groupConfiguration is not null && (string)row?["state"] is not "archived" and not "calculated")
            {
                var groupsButton = new Button { Content = T("Поставки на установата / јазици") };
                groupsButton.Click += (_, _) =>
                {
                    // The flag is set before Hide, so the loop below can tell this close apart
                    // from a save or a cancel.
                    openGroupSettings = true;
                    dialog.Hide();
                };
                panel.Children.Add(groupsButton);
            }

            // The page is revealed before the dialog opens.
            _loading.IsLoading = false;
            _records.Visibility = Visibility.Visible;
            // The same dialog and panel are shown again after the group settings are edited.
            do
            {
                openGroupSettings = false;
                await dialog.ShowAsync();
                if (openGroupSettings)
                {
                    await NativeGroupSettings.ShowAsync(_service, XamlRoot,
                        ActualTheme, T);
                    var updatedConfiguration = await _service.PortalAsync(
                        "group_options", null);
                    // The configuration is refilled in place, keeping the JObject instance that
                    // was passed to Attach, and refreshGroup then reapplies the new options.
                    groupConfiguration.RemoveAll();
                    groupConfiguration.Merge(updatedConfiguration);
                    refreshGroup?.Invoke();
                }
            }
            while (openGroupSettings);
        }
        catch (Exception error)
        {
            // Any failure while building or running the editor is shown as a translated status
            // message.
            _status.Message = T(error.Message);
            _status.IsOpen = true;
        }
        finally
        {
            SetBusy(false, false);
        }
        // Runs after the editor closes or fails, so the page reflects any saved change.
        await LoadAsync();
    }
}
