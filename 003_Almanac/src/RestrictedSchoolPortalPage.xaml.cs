/*
 * Shows a school portal for the signed-in user's role as a set of sections read from one JSON
 * object, with role-specific edit dialogs and a practice-answer dialog. Navigation supplies the
 * user, school, language and starting section. OnNavigatedTo builds the fixed header, then Load
 * fetches the data through SchoolPortalService and fills the section picker, and Render rebuilds
 * the cards for the selected section. Each user action runs through Run, which allows one
 * operation at a time and shows failures in the status bar. Edit reloads after its dialog closes,
 * while Answer renders the object the service returns, and a load counter discards reads that
 * finish after a newer load or after the page is left.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using TranslateX;

namespace Almanac
{
    public sealed partial class RestrictedSchoolPortalPage : Page
    {
        /// <summary>
        /// Per-key labels in Macedonian, English and Romanian. The keys are section names, record
        /// field names, edit action suffixes and attendance status values. T picks one entry, and
        /// Label falls back to translating the key itself when it is absent here.
        /// </summary>
        private static readonly Dictionary<string, (string Mk, string En, string Ro)> Names = new()
        {
            ["practice_goals"] = ("Цели по вештини", "Skill goals", "Obiective de competențe"),
            ["recommendations"] = ("Препораки", "Recommendations", "Recomandări"),
            ["assigned_tests"] = ("Објавени тестови", "Published tests", "Teste publicate"),
            ["person"] = ("Профил", "Profile", "Profil"),
            ["classes"] = ("Паралелки", "Classes", "Clase"),
            ["subjects"] = ("Предмети", "Subjects", "Materii"),
            ["students"] = ("Ученици", "Students", "Elevi"),
            ["homework_assignments"] = ("Домашни задачи", "Homework", "Teme"),
            ["attendance_entries"] = ("Присуство", "Attendance", "Prezență"),
            ["official_grades"] = ("Оценки", "Grades", "Note"),
            ["schedule_entries"] = ("Распоред", "Schedule", "Orar"),
            ["notices"] = ("Известувања", "Notices", "Anunțuri"),
            ["events"] = ("Настани", "Events", "Evenimente"),
            ["parent_messages"] = ("Родителски пораки", "Parent messages", "Mesaje pentru părinți"),
            ["absence_excuses"] = ("Оправдувања", "Excuses", "Motivări"),
            ["student_rewards"] = ("Награди", "Rewards", "Recompense"),
            ["practice_states"] = ("Напредок", "Progress", "Progres"),
            ["practice_questions"] = ("Практика", "Practice", "Exerciții"),
            ["title"] = ("Назив", "Title", "Titlu"), ["first_name"] = ("Име", "First name", "Prenume"),
            ["last_name"] = ("Презиме", "Last name", "Nume"), ["date"] = ("Датум", "Date", "Dată"),
            ["dueDate"] = ("Рок", "Due date", "Termen"), ["message"] = ("Порака", "Message", "Mesaj"),
            ["reason"] = ("Причина", "Reason", "Motiv"), ["note"] = ("Белешка", "Note", "Notă"),
            ["instructions"] = ("Упатства", "Instructions", "Instrucțiuni"), ["status"] = ("Статус", "Status", "Stare"),
            ["grade"] = ("Оценка", "Grade", "Notă"), ["period"] = ("Период", "Period", "Perioadă"),
            ["homework"] = ("Домашна задача", "Homework", "Temă"), ["attendance"] = ("Присуство", "Attendance", "Prezență"),
            ["excuse"] = ("Оправдување", "Excuse", "Motivare"), ["present"] = ("Присутен", "Present", "Prezent"),
            ["late"] = ("Доцнење", "Late", "Întârziere"), ["absent"] = ("Отсутен", "Absent", "Absent"),
            ["excused"] = ("Оправдано", "Excused", "Motivat")
        };

        /// <summary>
        /// Root of the page, wrapped in a ScrollViewer by the constructor; header controls are
        /// added to it once in OnNavigatedTo.
        /// </summary>
        private readonly StackPanel _body = new() { Spacing = 16, Padding = new Thickness(28) };
        /// <summary>
        /// Holds the cards of the selected section; it is emptied and refilled by every Render.
        /// </summary>
        private readonly StackPanel _rows = new() { Spacing = 12 };
        /// <summary>
        /// Section picker whose items carry the JSON property name in Tag, while the visible
        /// Content is relabeled on a language change.
        /// </summary>
        private readonly ComboBox _section = new() { HorizontalAlignment = HorizontalAlignment.Stretch };
        private readonly InfoBar _status = new();
        private readonly ProgressRing _loading = new();
        private SchoolPortalService _service = default!;
        /// <summary>
        /// Last object read from the service. It is null while loading, after leaving the page, or
        /// after a lost-scope or conflict error, and in that case Render shows no rows.
        /// </summary>
        private JObject? _data;
        private LanguageX _language;
        /// <summary>
        /// Role stored as its integer value and compared against casts of root.User_Role.
        /// </summary>
        private int _role;
        /// <summary>
        /// Set by Run for the length of one operation; a second call made meanwhile returns without
        /// running.
        /// </summary>
        private bool _busy;
        /// <summary>
        /// Text blocks paired with a function that recomputes their text, so ApplyLanguage can
        /// retranslate them in place.
        /// </summary>
        private readonly List<(TextBlock Control, Func<string> Value)> _translated = new();
        /// <summary>
        /// Count of _translated entries that belong to the fixed header. Render drops every entry
        /// after this index, because row buttons are recreated on each render.
        /// </summary>
        private int _permanentLabels;
        /// <summary>
        /// Kept for the teacher pickup check, which needs the user and school it carries.
        /// </summary>
        private SchoolModuleNavigation? _pickupNavigation;
        /// <summary>
        /// The action row, kept for parents only; Render enables its buttons only when some student
        /// allows communication.
        /// </summary>
        private StackPanel? _parentActions;
        /// <summary>
        /// Incremented on each load and on navigation away; a read whose stamp no longer matches is
        /// dropped.
        /// </summary>
        private int _loadEpoch;
        /// <summary>
        /// Section to select on the first load, when the picker has no selection yet.
        /// </summary>
        private string? _initialSection;

        /// <summary>
        /// Reapplies the current language to every registered label and section item, then rebuilds
        /// the cards so their field labels and values are retranslated too.
        /// </summary>
        public void ApplyLanguage(LanguageX language)
        {
            _language = language;
            foreach (var item in _translated) item.Control.Text = item.Value();
            foreach (var item in _section.Items.OfType<ComboBoxItem>())
                item.Content = Label((string)item.Tag!);
            Render();
        }

        public RestrictedSchoolPortalPage()
        {
            InitializeComponent();
            // Replaces the content set by InitializeComponent with a scrollable view of _body, so
            // the whole UI is built in code.
            Content = new ScrollViewer { Content = _body };
        }

        /// <summary>
        /// Macedonian and Romanian return the given strings, English returns en, and any other
        /// language translates the Macedonian text. For example, with Angliski, T("Освежи",
        /// "Refresh", "Reîncarcă") returns "Refresh".
        /// </summary>
        private string T(string mk, string en, string ro) => _language switch
        {
            LanguageX.Makedonski => mk,
            LanguageX.Romanski => ro,
            _ when _language != LanguageX.Angliski => KindergartenService.Translate(mk, _language),
            _ => en
        };

        /// <summary>
        /// The two permission keys translate fixed Macedonian phrases. Other keys use Names, and an
        /// unknown key is translated with its underscores turned into spaces, so "school_year" is
        /// passed on as "school year".
        /// </summary>
        private string Label(string key) => key is "canView" or "canCommunicate"
            ? KindergartenService.Translate(key == "canView" ? "Право на гледање" : "Право на комуникација", _language)
            : Names.TryGetValue(key, out var value) ? T(value.Mk, value.En, value.Ro) : KindergartenService.Translate(key.Replace('_', ' '), _language);

        /// <summary>
        /// Builds an icon-and-text button. Its label is registered for retranslation, and its click
        /// runs the work through Run, so it shares the busy guard and the error display.
        /// </summary>
        private Button Action(string mk, string en, string ro, Func<Task> work, string glyph = "\uE8A5")
        {
            var content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 };
            content.Children.Add(new FontIcon { Glyph = glyph, FontFamily = new FontFamily("Segoe Fluent Icons") });
            var text = new TextBlock { Text = T(mk, en, ro) };
            _translated.Add((text, () => T(mk, en, ro)));
            content.Children.Add(text);
            var button = new Button { Content = content };
            button.Click += async (_, _) => await Run(work);
            return button;
        }

        protected override async void OnNavigatedTo(NavigationEventArgs e)
        {
            // If there is no navigation object, or the contract does not allow the requested
            // section for this role, the page is left empty and nothing is loaded.
            if (e.Parameter is not SchoolModuleNavigation navigation
                || SchoolPortalContract.InitialSection(navigation.School.Role, navigation.Section) is not { } initialSection)
                return;
            _pickupNavigation = navigation;
            _initialSection = initialSection;
            _service = new SchoolPortalService(navigation.User, navigation.School);
            _language = navigation.Language;
            _role = (int)navigation.School.Role;
            _body.Children.Add(new TextBlock { Text = navigation.School.Short_Name, FontSize = 28 });
            _body.Children.Add(_status);
            _body.Children.Add(_loading);
            _body.Children.Add(Action("Освежи", "Refresh", "Reîncarcă", Load, "\uE72C"));
            var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 };
            // Only parents keep a reference to the action row, so Render gates only their buttons.
            if (_role == (int)root.User_Role.Parent) _parentActions = actions;
            if (_role == (int)root.User_Role.Teacher)
            {
                actions.Children.Add(Action("Домашни задачи", "Homework", "Teme", () => Edit("teacher.homework")));
                actions.Children.Add(Action("Присуство", "Attendance", "Prezență", () => Edit("teacher.attendance")));
                actions.Children.Add(Action("Оценки", "Grades", "Note", () => Edit("teacher.grade")));
            }
            if (_role == (int)root.User_Role.Parent)
            {
                actions.Children.Add(Action("Нова порака", "New message", "Mesaj nou", () => Edit("parent.message")));
                actions.Children.Add(Action("Оправдување", "Excuse", "Motivare", () => Edit("parent.excuse")));
            }
            _body.Children.Add(actions);
            _body.Children.Add(_section);
            _body.Children.Add(_rows);
            // Everything registered so far belongs to the header and survives Render's trimming.
            _permanentLabels = _translated.Count;
            // Hooked after the header is built, so picking a section redraws only the rows. Load's
            // own changes to the selection fire this handler too.
            _section.SelectionChanged += (_, _) => Render();
            // Initial read; its errors go to the status bar instead of escaping the async void
            // handler.
            await Run(Load);
        }

        /// <summary>
        /// Errors meaning the user can no longer see or act on this school's records: any
        /// DesktopAccessException, or an API error carrying one of these codes.
        /// </summary>
        private static bool ScopeLost(Exception e)
            => e is DesktopAccessException
               || e is AlmanacApiException { Code: "institution-access"
                   or "school-identity-not-linked" or "school-identity-inactive"
                   or "school-record-not-authorized" or "portal-role-not-supported"
                   or "portal-action-not-allowed" or "practice-question-not-authorized" };

        private async Task Run(Func<Task> work)
        {
            // Clicks that arrive while an operation runs are dropped, not queued.
            if (_busy) return;
            _busy = true;
            _loading.IsActive = true;
            // Blocks input to the whole page while the work runs; the finally block restores it
            // even on failure.
            _body.IsHitTestVisible = false;
            _status.IsOpen = false;
            try { await work(); }
            catch (Exception e)
            {
                // After a lost scope or an edit conflict the shown data can no longer be relied
                // on, so it stays cleared until the next successful load.
                if (ScopeLost(e) || EditConflicts.IsConflict(e))
                {
                    _data = null;
                    _rows.Children.Clear();
                    _section.Items.Clear();
                    Render();
                }
                EditConflictPresentation.ClearSelection(this, e);
                _status.IsOpen = true;
                _status.Severity = InfoBarSeverity.Error;
                _status.Message = PortalErrorLocalization.Message(e, _language);
            }
            finally { _busy = false; _loading.IsActive = false; _body.IsHitTestVisible = true; }
        }

        private async Task Load()
        {
            // Stamp before the GET await so a late completion from an old visit cannot commit stale content.
            var epoch = Interlocked.Increment(ref _loadEpoch);
            // Remembers the current section before clearing. On the first load there is none, so
            // the navigation's initial section is used.
            var selected = (_section.SelectedItem as ComboBoxItem)?.Tag as string ?? _initialSection;
            // Clears the view first, so nothing from the previous read is shown while the request
            // is pending.
            _data = null;
            _rows.Children.Clear();
            _section.Items.Clear();
            var data = await _service.ReadAsync();
            // A newer Load or OnNavigatedFrom has bumped the counter, so this result is older than
            // the current state and is dropped.
            if (epoch != Volatile.Read(ref _loadEpoch)) return;
            _data = data;
            // Cleared again so the picker is rebuilt from scratch for this result.
            _section.Items.Clear();
            // Only array-valued properties become sections; scalar or object properties of the
            // response are not listed.
            foreach (var property in _data.Properties().Where(p => p.Value is JArray))
                _section.Items.Add(new ComboBoxItem { Content = Label(property.Name), Tag = property.Name });
            // Restores the remembered section if it still exists, otherwise selects the first one.
            // With no sections the selection is null and Render draws nothing.
            _section.SelectedItem = _section.Items.OfType<ComboBoxItem>().FirstOrDefault(x => x.Tag as string == selected)
                                    ?? _section.Items.OfType<ComboBoxItem>().FirstOrDefault();
            Render();
        }

        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            // The epoch blocks any late completion of a pending load.
            Interlocked.Increment(ref _loadEpoch);
            // Drops the data so a return visit starts blank until its own load finishes.
            _data = null;
            _rows.Children.Clear();
            _section.Items.Clear();
            base.OnNavigatedFrom(e);
        }

        private void Render()
        {
            // Drops the labels of the previous render's row buttons, so the list does not grow
            // with each redraw.
            if (_translated.Count > _permanentLabels)
                _translated.RemoveRange(_permanentLabels, _translated.Count - _permanentLabels);
            // Parent actions are enabled only when at least one row of the "students" array has
            // canCommunicate set to true. With no data they are disabled.
            if (_parentActions is not null)
                foreach (var button in _parentActions.Children.OfType<Button>())
                    button.IsEnabled = (_data?["students"] as JArray ?? new JArray()).OfType<JObject>()
                        .Any(r => r.Value<bool?>("canCommunicate") == true);
            _rows.Children.Clear();
            var tag = (_section.SelectedItem as ComboBoxItem)?.Tag as string;
            // With no selection, or with a selected key that is not an array in the current data,
            // the area stays empty.
            if (tag is null || _data?[tag] is not JArray rows) return;
            if (rows.Count == 0) _rows.Children.Add(new TextBlock { Text = T("Нема записи.", "No records.", "Nu există înregistrări.") });
            // Array entries that are not objects are skipped without a card.
            foreach (var row in rows.OfType<JObject>())
            {
                var box = new StackPanel { Spacing = 8 };
                // Teachers get a pickup check on each student card, which passes the row's id.
                if (_role == (int)root.User_Role.Teacher && tag == "students" && _pickupNavigation is { } pickup)
                    box.Children.Add(Action("Проверка при преземање", "Pickup check", "Verificare preluare",
                        () => GuardianPickupDialog.ShowAsync(
                            XamlRoot, pickup.User, pickup.School, _language, row.Value<long>("id"))));
                // One line per property. Booleans become a translated yes or no, and other values
                // are formatted by AlmanacValueContract from the field name and the value's text.
                foreach (var property in row.Properties())
                    box.Children.Add(new TextBlock
                    {
                        Text = $"{Label(property.Name)}: {(property.Value.Type == JTokenType.Boolean
                            ? KindergartenService.Translate(property.Value.Value<bool>() ? "Да" : "Не", _language)
                            : AlmanacValueContract.DisplayField(property.Name, property.Value.ToString(), _language))}",
                        TextWrapping = TextWrapping.Wrap
                    });
                // Students can answer each practice question from its card.
                if (tag == "practice_questions" && _role == (int)root.User_Role.Student)
                    box.Children.Add(Action("Одговори", "Answer", "Răspunde", () => Answer(row), "\uE70F"));
                _rows.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Child = box, Padding = new Thickness(18) });
            }
        }

        /// <summary>
        /// Builds a picker from the records of one array in the current data, with each record's id
        /// as Tag. The shown text is the title, else the name, else the non-empty parts of the
        /// first and last name joined by a space, so a record with first name "Ana" and no last
        /// name shows "Ana".
        /// </summary>
        private ComboBox Pick(string key, string table)
        {
            var box = new ComboBox { Header = Label(key), HorizontalAlignment = HorizontalAlignment.Stretch };
            foreach (var record in (_data?[table] as JArray ?? new JArray()).OfType<JObject>())
            {
                var text = record.Value<string>("title") ?? record.Value<string>("name")
                           ?? string.Join(" ", new[] { record.Value<string>("first_name"), record.Value<string>("last_name") }.Where(x => (x?.Length ?? 0) > 0));
                box.Items.Add(new ComboBoxItem { Content = text, Tag = record.Value<long>("id") });
            }
            return box;
        }

        private async Task Edit(string action)
        {
            // Nothing can be picked before the first successful load.
            if (_data is null) return;
            var body = new StackPanel { Spacing = 12, MinWidth = 340 };
            var error = new InfoBar();
            body.Children.Add(error);
            // Field keys are the payload's property names; on save each control's value is read
            // into the payload under its key.
            var fields = new Dictionary<string, Control>();

            if (action == "teacher.homework")
            {
                fields["classId"] = Pick("classes", "classes");
                fields["subjectId"] = Pick("subjects", "subjects");
                fields["title"] = new TextBox { Header = Label("title"), MaxLength = 255, TextWrapping = TextWrapping.Wrap };
                fields["instructions"] = new TextBox { Header = Label("instructions"), MaxLength = 10000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
                fields["dueDate"] = ValueControls.Date(AlmanacValues.WireDate(AlmanacValues.Today), _language, Label("dueDate"), false);
            }
            else if (action == "teacher.grade")
            {
                fields["studentId"] = Pick("students", "students");
                fields["subjectId"] = Pick("subjects", "subjects");
                var grade = new ComboBox { Header = Label("grade") };
                // Grades are offered only as the integers 1 to 5.
                foreach (var value in Enumerable.Range(1, 5))
                    grade.Items.Add(new ComboBoxItem { Content = value.ToString(), Tag = value });
                fields["grade"] = grade;
                fields["period"] = new TextBox { Header = Label("period"), MaxLength = 100, TextWrapping = TextWrapping.Wrap };
                fields["note"] = new TextBox { Header = Label("note"), MaxLength = 4000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
            }
            else if (action == "teacher.attendance")
            {
                fields["studentId"] = Pick("students", "students");
                fields["date"] = ValueControls.Date(AlmanacValues.WireDate(AlmanacValues.Today), _language, Label("date"), false);
                var status = new ComboBox { Header = Label("status") };
                foreach (var value in new[] { "present", "late", "absent", "excused" })
                    status.Items.Add(new ComboBoxItem { Content = Label(value), Tag = value });
                fields["status"] = status;
                fields["note"] = new TextBox { Header = Label("note"), MaxLength = 4000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
            }
            else if (action == "parent.message")
            {
                var students = Pick("students", "students");
                // Removes every student whose record, matched by id, does not have canCommunicate
                // set to true, so parents can write only about students they may contact.
                foreach (var item in students.Items.OfType<ComboBoxItem>().ToArray())
                    if (!(_data["students"] as JArray ?? new JArray()).OfType<JObject>().Any(
                            r => r.Value<long>("id") == Convert.ToInt64(item.Tag) && r.Value<bool?>("canCommunicate") == true))
                        students.Items.Remove(item);
                fields["studentId"] = students;
                fields["title"] = new TextBox { Header = Label("title"), MaxLength = 255, TextWrapping = TextWrapping.Wrap };
                fields["message"] = new TextBox { Header = Label("message"), MaxLength = 10000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
            }
            else if (action == "parent.excuse")
            {
                var students = Pick("students", "students");
                // Same communication filter as for messages.
                foreach (var item in students.Items.OfType<ComboBoxItem>().ToArray())
                    if (!(_data["students"] as JArray ?? new JArray()).OfType<JObject>().Any(
                            r => r.Value<long>("id") == Convert.ToInt64(item.Tag) && r.Value<bool?>("canCommunicate") == true))
                        students.Items.Remove(item);
                fields["studentId"] = students;
                fields["date"] = ValueControls.Date(AlmanacValues.WireDate(AlmanacValues.Today), _language, Label("date"), false);
                fields["reason"] = new TextBox { Header = Label("reason"), MaxLength = 10000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
            }
            foreach (var field in fields.Values) body.Children.Add(field);
            var dialog = new ContentDialog
            {
                XamlRoot = XamlRoot, Title = Label(action.Split('.')[1]),
                Content = new ScrollViewer { Content = body, MaxHeight = 550 },
                PrimaryButtonText = T("Зачувај", "Save", "Salvează"), CloseButtonText = T("Назад", "Back", "Înapoi")
            };
            // Set once a save fails with a conflict or a lost scope; from then on the dialog only
            // allows closing.
            var conflicted = false;
            var saving = false;
            dialog.Closing += (_, e) =>
            {
                // Keeps the dialog open while a save is in progress, whichever button tried to
                // close it.
                if (saving) e.Cancel = true;
            };
            dialog.PrimaryButtonClick += async (_, e) =>
            {
                // Repeated Save clicks during a save or after a conflict keep the dialog open and
                // do nothing.
                if (conflicted || saving)
                {
                    e.Cancel = true;
                    return;
                }
                saving = true;
                // The deferral holds the dialog until the save finishes; if Cancel is still false
                // at that point, the dialog closes.
                var deferral = e.GetDeferral();
                dialog.IsPrimaryButtonEnabled = false;
                try
                {
                    var payload = new JObject();
                    // Text boxes send their text, date pickers send yyyy-MM-dd or null, and a
                    // combo box sends the Tag of its selected item. A combo box with no selection
                    // throws with the field's label, and that message appears in the dialog's
                    // error bar while the dialog stays open.
                    foreach (var (key, control) in fields)
                        payload[key] = control switch
                        {
                            TextBox text => text.Text,
                            CalendarDatePicker date => date.Date is { } value
                                ? value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                                : null,
                            ComboBox box => JToken.FromObject(
                                (box.SelectedItem as ComboBoxItem)?.Tag ?? throw new InvalidOperationException(Label(key))),
                            _ => null
                        };
                    await _service.SaveAsync(action, payload);
                }
                catch (Exception ex)
                {
                    if (EditConflicts.IsConflict(ex) || ScopeLost(ex))
                    {
                        // Locks every field, making text boxes read-only and disabling the other
                        // controls, and relabels the close button so the user leaves and reloads.
                        conflicted = true;
                        foreach (var control in fields.Values)
                            switch (control)
                            {
                                case TextBox text: text.IsReadOnly = true; break;
                                default: control.IsEnabled = false; break;
                            }
                        dialog.CloseButtonText = KindergartenService.Translate("Назад и освежи", _language);
                    }
                    EditConflictPresentation.ClearSelection(this, ex);
                    // Any failure keeps the dialog open with the error shown.
                    e.Cancel = true;
                    error.IsOpen = true;
                    error.Severity = InfoBarSeverity.Error;
                    error.Message = PortalErrorLocalization.Message(ex, _language);
                }
                finally
                {
                    saving = false;
                    // Save is enabled again after an ordinary error, but not after a conflict.
                    dialog.IsPrimaryButtonEnabled = !conflicted;
                    deferral.Complete();
                }
            };
            await dialog.ShowAsync();
            // Reloads after the dialog closes, whether or not anything was saved. This runs inside
            // the Run call that started Edit, so its errors also reach the status bar.
            await Load();
        }

        /// <summary>
        /// Shows the question's text with an answer box and, if the user confirms, posts the
        /// answer. The service's response replaces the whole data object and is rendered directly,
        /// without a reload.
        /// </summary>
        private async Task Answer(JObject question)
        {
            var answer = new TextBox { Header = T("Твојот одговор", "Your answer", "Răspunsul tău"), MaxLength = 2000 };
            var dialog = new ContentDialog
            {
                XamlRoot = XamlRoot, Title = question.Value<string>("question_text"), Content = answer,
                PrimaryButtonText = T("Провери одговор", "Check answer", "Verifică răspunsul"), CloseButtonText = T("Назад", "Back", "Înapoi")
            };
            // Closing with Back sends nothing.
            if (await dialog.ShowAsync() != ContentDialogResult.Primary) return;
            var result = await _service.SaveAsync("student.practice.answer", new JObject
            {
                ["questionId"] = question.Value<long>("id"), ["answer"] = answer.Text
            });
            // The section picker keeps its selection, so Render looks up the same tag in the
            // returned object.
            _data = result;
            Render();
            _status.IsOpen = true;
            _status.Severity = InfoBarSeverity.Informational;
            // Missing feedback or a missing correct flag counts as incorrect; the explanation, if
            // present, is appended after a space.
            _status.Message = (result["practice_feedback"]?.Value<bool>("correct") ?? false
                ? T("Точно", "Correct", "Corect")
                : T("Неточно", "Incorrect", "Incorect")) + " " + result["practice_feedback"]?["explanation"];
        }
    }
}
