/*
 * Lets a user build a teacher quiz or a shared admin test from curriculum questions for a chosen
 * subject and student, save that definition, and record how one student answered it. The
 * navigation parameter supplies the module, which switches every server action name, label and
 * question cap between the admin-test and teacher-quiz variants. OnNavigatedTo creates the service
 * and loads subjects and students, and the user then loads questions or picks a saved definition.
 * Both of those replace the shared _questions list, which the checkbox handlers edit in place and
 * UpdateScore and the save handlers read. The _busy flag, set by SetBusy around each server call,
 * makes the load and save handlers return early while a request is in progress.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using root;
using TranslateX;

namespace Almanac {
    public sealed partial class QuizTestPage : global::Microsoft.UI.Xaml.Controls.Page, global::Microsoft.UI.Xaml.Markup.IComponentConnector {
        /// <summary>
        /// Stays null until OnNavigatedTo passes its access check, and the loader and save handlers
        /// do nothing while it is null, so a denied navigation leaves the page inert.
        /// </summary>
        private SchoolWorkspaceService _service;
        private LanguageX _language;
        /// <summary>
        /// True from SetBusy(true) until the matching SetBusy(false) in a finally block; the load
        /// and save entry points return early when it is set.
        /// </summary>
        private bool _busy;
        /// <summary>
        /// Each branch compares this against "admin_tests" to pick the admin variant, so any other
        /// value, including this default, takes the teacher-quiz path.
        /// </summary>
        private string _module = "teacher_quizzes";
        /// <summary>
        /// Replaced as a whole rather than merged. QuestionsList is bound to the same list, so
        /// checkbox edits change the very items the list shows.
        /// </summary>
        private System.Collections.Generic.List<QuestionItem> _questions = new();

        /// <summary>
        /// Included and Correct are the only mutable fields and are toggled by the row checkboxes.
        /// Label joins difficulty and text, so difficulty 2 with "3+4?" shows as "2 · 3+4?".
        /// </summary>
        public sealed class QuestionItem {
            public int ID { get; init; }
            public int Curriculum_Node_ID { get; init; }
            public int Difficulty { get; init; }
            public string Question_Text { get; init; } = string.Empty;
            public string Answer_Key { get; init; } = string.Empty;
            public bool Included { get; set; } = true;
            public bool Correct { get; set; }
            public string Label => $"{Difficulty} · {Question_Text}";
        }

        /// <summary>
        /// Wraps a server object together with its display text. ToString returns the label for the
        /// ComboBox, and Selected&lt;T&gt; unwraps Value.
        /// </summary>
        private sealed record ChoiceItem(object Value, string Label) {
            public override string ToString() => Label;
        }

        public QuizTestPage() {
            InitializeComponent();
        }

        protected override async void OnNavigatedTo(global::Microsoft.UI.Xaml.Navigation.NavigationEventArgs e) {
            base.OnNavigatedTo(e);
            // Admin tests require the administrator role, while other modules ask CanOpen for the
            // role and module. A missing or wrong parameter type also returns before anything is
            // set up.
            if (e.Parameter is not QuizTestNavigation nav
                || (nav.Module == "admin_tests"
                    ? !SchoolModuleAccess.IsAdministrator(nav.School.Role)
                    : !SchoolWorkspaceService.CanOpen(nav.School.Role, nav.Module))) {
                return;
            }
            _module = nav.Module;
            _service = new(nav.User, nav.School, nav.Module);
            // Must run before LoadDataAsync because T reads _language, which is first set in
            // ApplyLanguage.
            ApplyLanguage(nav.Language);
            await LoadDataAsync();
        }

        public void ApplyLanguage(LanguageX language) {
            PagePresentation.Apply(this, language);
            _language = language;
            // Only Arapski switches the page to right-to-left; every other language uses
            // left-to-right.
            FlowDirection = language == LanguageX.Arapski
                ? FlowDirection.RightToLeft
                : FlowDirection.LeftToRight;
            HeadingText.Text = T(_module == "admin_tests" ? "Заеднички тестови" : "Наставнички квизови");
            RefreshButton.Content = T("Освежи");
            SubjectBox.Header = T("Предмет");
            StudentBox.Header = T("Ученик");
            SavedBox.Header = T(_module == "admin_tests" ? "Тест" : "Квиз");
            LoadQuestionsButton.Content = T("Вчитај прашања");
            TitleBox.Header = T("Наслов");
            DescriptionBox.Header = T("Опис");
            GradeBox.Header = T("Одделение / година");
            GradeBox.Visibility = _module == "admin_tests" ? Visibility.Visible : Visibility.Collapsed;
            SaveDefinitionButton.Content = T(_module == "admin_tests" ? "Објави тест" : "Зачувај квиз");
            SaveResultButton.Content = T("Зачувај резултат");
            QuestionsHeading.Text = T("Прашања");
            SessionsHeading.Text = T("Резултати");
            UpdateScore();
        }

        private string T(string value) => KindergartenService.Translate(value, _language);

        /// <summary>
        /// Returns null when nothing is selected, when the item is not a ChoiceItem, or when its
        /// Value is not a T.
        /// </summary>
        private static T? Selected<T>(global::Microsoft.UI.Xaml.Controls.ComboBox box) where T : class =>
            (box.SelectedItem as ChoiceItem)?.Value as T;

        private async void Refresh_Click(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e) {
            await LoadDataAsync();
        }

        private async Task LoadDataAsync() {
            if (_service == null || _busy) return;
            SetBusy(true);
            try {
                var data = await _service.ReadAsync();
                var subjects = data.Subjects.OrderBy(item => item.Title)
                    .Select(item => new ChoiceItem(item, item.Title)).ToList();
                var students = data.Students.OrderBy(item => item.Display_Name)
                    .Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
                SubjectBox.ItemsSource = subjects;
                StudentBox.ItemsSource = students;
                // Preselects the alphabetically first entry, or null when the list is empty.
                SubjectBox.SelectedItem = subjects.FirstOrDefault();
                StudentBox.SelectedItem = students.FirstOrDefault();
                // Saved definitions, sessions and questions belong to the previous subject and
                // student, so they are cleared and the score falls back to 0%.
                SavedBox.ItemsSource = null;
                SessionsList.ItemsSource = null;
                _questions = [];
                QuestionsList.ItemsSource = null;
                UpdateScore();
                ShowStatus(T("Податоците се освежени."), false);
            } catch (Exception ex) {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            } finally {
                SetBusy(false);
            }
        }

        private async void LoadQuestions_Click(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e) {
            var subject = Selected<Almanac_Subject>(SubjectBox);
            var student = Selected<Almanac_Student>(StudentBox);
            if (_service == null || _busy) return;
            if (subject == null || student == null) {
                ShowStatus(T("Избери ученик и предмет."), true);
                return;
            }
            SetBusy(true);
            try {
                var result = await _service.SaveAsync(new Almanac_Structure_Data_In {
                    Action = _module == "admin_tests" ? "read_admin_tests" : "read_teacher_quizzes",
                    Subject_ID = subject.ID,
                    Student_ID = student.ID
                });
                // Orders easiest first with ties broken by ID, then keeps at most 40 for admin
                // tests or 30 for quizzes. For example, 50 returned questions yield the 30
                // lowest-difficulty ones.
                _questions = result.Curriculum_Questions
                    .OrderBy(item => item.Difficulty).ThenBy(item => item.ID)
                    .Take(_module == "admin_tests" ? 40 : 30)
                    .Select(item => new QuestionItem {
                        ID = item.ID,
                        Curriculum_Node_ID = item.Curriculum_Node_ID,
                        Difficulty = item.Difficulty,
                        Question_Text = item.Question_Text,
                        Answer_Key = item.Answer_Key
                    }).ToList();
                QuestionsList.ItemsSource = _questions;
                BindSaved(result);
                // A title the user already typed is kept; the default is filled in only when the
                // box is blank.
                if (string.IsNullOrWhiteSpace(TitleBox.Text))
                    TitleBox.Text = subject.Title + " - " + T(_module == "admin_tests" ? "Нов заеднички тест" : "Нов квиз");
                UpdateScore();
                // An empty result is reported with error severity so that it stands out.
                ShowStatus(_questions.Count == 0 ? T("Нема прашања за избраниот предмет.") : T("Прашањата се подготвени."),
                    _questions.Count == 0);
            } catch (Exception ex) {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            } finally {
                SetBusy(false);
            }
        }

        /// <summary>
        /// Both branches list definitions newest ID first and sessions by Created_At descending.
        /// Each session row holds the date text, with null shown as empty, the percent formatted in
        /// the page language's culture, and correct over total. For example, 87.5 gives "87.5%"
        /// with that culture's separator, 80 gives "80%", and 7 of 8 gives "7/8".
        /// </summary>
        private void BindSaved(Almanac_Structure_Data_Out result) {
            if (_module == "admin_tests") {
                SavedBox.ItemsSource = result.Admin_Tests.OrderByDescending(item => item.ID)
                    .Select(item => new ChoiceItem(item, item.Title)).ToList();
                SessionsList.ItemsSource = result.Admin_Test_Sessions
                    .OrderByDescending(item => item.Created_At)
                    .Select(item => new TableRow(item.Created_At ?? "",
                        string.Create(AlmanacValues.Culture(_language), $"{item.Score_Percent:0.##}%"),
                        $"{item.Correct_Count}/{item.Question_Count}"))
                    .ToList();
                return;
            }
            SavedBox.ItemsSource = result.Teacher_Quizzes.OrderByDescending(item => item.ID)
                .Select(item => new ChoiceItem(item, item.Title)).ToList();
            SessionsList.ItemsSource = result.Quiz_Sessions.OrderByDescending(item => item.Created_At)
                .Select(item => new TableRow(item.Created_At ?? "",
                    string.Create(AlmanacValues.Culture(_language), $"{item.Score_Percent:0.##}%"),
                    $"{item.Correct_Count}/{item.Question_Count}"))
                .ToList();
        }

        /// <summary>
        /// Loads a saved definition's question set. When the saved list is rebound and no item is
        /// selected, the value is null, so json is null and the method returns without touching
        /// anything.
        /// </summary>
        private void SavedBox_SelectionChanged(object sender, global::Microsoft.UI.Xaml.Controls.SelectionChangedEventArgs e) {
            var value = (SavedBox.SelectedItem as ChoiceItem)?.Value;
            var json = value is Almanac_Admin_Test test ? test.Questions_JSON
                : value is Almanac_Teacher_Quiz quiz ? quiz.Questions_JSON : null;
            if (string.IsNullOrWhiteSpace(json)) return;
            try {
                using var document = System.Text.Json.JsonDocument.Parse(json);
                // A payload that is not a JSON array is ignored and the current questions stay as
                // they are.
                if (document.RootElement.ValueKind != System.Text.Json.JsonValueKind.Array) return;
                // Rebuilt items start with Included true and Correct false, so earlier answer
                // marks are discarded. Missing keys become 0 or empty text through Int and String.
                _questions = document.RootElement.EnumerateArray().Select(item => new QuestionItem {
                    ID = Int(item, "question_id"),
                    Curriculum_Node_ID = Int(item, "curriculum_node_id"),
                    Difficulty = Int(item, "difficulty"),
                    Question_Text = String(item, "question_text"),
                    Answer_Key = String(item, "answer_key")
                }).ToList();
                QuestionsList.ItemsSource = _questions;
                TitleBox.Text = value is Almanac_Admin_Test savedTest ? savedTest.Title
                    : value is Almanac_Teacher_Quiz savedQuiz ? savedQuiz.Title : string.Empty;
                DescriptionBox.Text = value is Almanac_Admin_Test description ? description.Description
                    : value is Almanac_Teacher_Quiz quizDescription ? quizDescription.Description : string.Empty;
                // Only admin tests that have a grade fill this box; quizzes and tests without one
                // clear it.
                GradeBox.Text = value is Almanac_Admin_Test grade && grade.Grade_Level.HasValue
                    ? grade.Grade_Level.Value.ToString(System.Globalization.CultureInfo.InvariantCulture) : "";
                UpdateScore();
            } catch (Exception ex) {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            }
        }

        /// <summary>
        /// Yields 0 when the property is absent or is not a 32-bit integer, for example 2.5 or the
        /// string "5".
        /// </summary>
        private static int Int(System.Text.Json.JsonElement element, string property) =>
            element.TryGetProperty(property, out var value) && value.TryGetInt32(out var number) ? number : 0;

        /// <summary>
        /// JSON null gives empty text, but a number or other non-string value makes GetString
        /// throw, which the selection handler's catch shows as an error.
        /// </summary>
        private static string String(System.Text.Json.JsonElement element, string property) =>
            element.TryGetProperty(property, out var value) ? value.GetString() ?? string.Empty : string.Empty;

        private void Included_Changed(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e) {
            // The checkbox Tag must carry the QuestionItem; otherwise nothing changes and the
            // score is only recomputed.
            if (sender is global::Microsoft.UI.Xaml.Controls.CheckBox box && box.Tag is QuestionItem item)
                item.Included = box.IsChecked == true;
            UpdateScore();
        }

        private void Correct_Changed(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e) {
            if (sender is global::Microsoft.UI.Xaml.Controls.CheckBox box && box.Tag is QuestionItem item)
                item.Correct = box.IsChecked == true;
            UpdateScore();
        }

        private void UpdateScore() {
            // Returns early while the score control isn't connected yet, because ApplyLanguage
            // calls this method too.
            if (ScoreText == null) return;
            // Excluded questions count neither as asked nor as correct. With 8 included and 5
            // correct the value is 62.5, which Math.Round's default to-even rounding turns into
            // 62%.
            var selected = _questions.Where(item => item.Included).ToList();
            ScoreText.Text = $"{(selected.Count == 0 ? 0 : (int)Math.Round(selected.Count(item => item.Correct) * 100.0 / selected.Count))}%";
        }

        private async void SaveDefinition_Click(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e) {
            var subject = Selected<Almanac_Subject>(SubjectBox);
            var student = Selected<Almanac_Student>(StudentBox);
            // Only ticked questions go into the definition.
            var selected = _questions.Where(item => item.Included).ToList();
            if (_service == null || _busy) return;
            if (subject == null || student == null) {
                ShowStatus(T("Избери ученик и предмет."), true);
                return;
            }
            if (selected.Count == 0) {
                ShowStatus(T("Избери предмет и барем едно прашање."), true);
                return;
            }
            // These property names become the JSON keys, and they match the ones
            // SavedBox_SelectionChanged reads back, so a saved definition reloads with the same
            // fields.
            var details = selected.Select(item => new {
                question_id = item.ID,
                curriculum_node_id = item.Curriculum_Node_ID,
                difficulty = item.Difficulty,
                question_text = item.Question_Text,
                answer_key = item.Answer_Key
            });
            SetBusy(true);
            try {
                var result = await _service.SaveAsync(new Almanac_Structure_Data_In {
                    Action = _module == "admin_tests" ? "save_admin_test" : "save_teacher_quiz",
                    Subject_ID = subject.ID,
                    Student_ID = student.ID,
                    Grade_Level = _module == "admin_tests" && int.TryParse(GradeBox.Text, out var grade) && grade > 0
                        ? grade : null,
                    Title = string.IsNullOrWhiteSpace(TitleBox.Text) ? T("Нов тест") : TitleBox.Text.Trim(),
                    Description = DescriptionBox.Text,
                    Details_JSON = System.Text.Json.JsonSerializer.Serialize(details)
                });
                // Rebinds the saved list and sessions from the server response so that the new
                // definition appears.
                BindSaved(result);
                ShowStatus(T(_module == "admin_tests" ? "Заедничкиот тест е објавен." : "Квизот е зачуван."), false);
            } catch (Exception ex) {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            } finally {
                SetBusy(false);
            }
        }

        private async void SaveResult_Click(object sender, global::Microsoft.UI.Xaml.RoutedEventArgs e) {
            var student = Selected<Almanac_Student>(StudentBox);
            var subject = Selected<Almanac_Subject>(SubjectBox);
            var saved = (SavedBox.SelectedItem as ChoiceItem)?.Value;
            // An ID of 0 stands for no saved definition selected, and the check below blocks that
            // case.
            var savedId = saved is Almanac_Admin_Test savedTest ? savedTest.ID
                : saved is Almanac_Teacher_Quiz savedQuiz ? savedQuiz.ID : 0;
            var selected = _questions.Where(item => item.Included).ToList();
            if (_service == null || _busy) return;
            // Unlike saving a definition, a subject isn't required here; Subject_ID is sent as
            // null when none is selected.
            if (student == null || savedId == 0 || selected.Count == 0) {
                ShowStatus(T("Избери ученик и зачуван тест или квиз."), true);
                return;
            }
            // Session details carry each question's correct flag and its answer key, sent under
            // the key "answer".
            var details = selected.Select(item => new {
                question_id = item.ID,
                correct = item.Correct,
                question_text = item.Question_Text,
                answer = item.Answer_Key
            });
            SetBusy(true);
            try {
                var result = await _service.SaveAsync(new Almanac_Structure_Data_In {
                    Action = _module == "admin_tests" ? "save_admin_test_session" : "save_quiz_session",
                    ID = savedId,
                    Subject_ID = subject?.ID,
                    Student_ID = student.ID,
                    Question_Count = selected.Count,
                    Correct_Count = selected.Count(item => item.Correct),
                    Details_JSON = System.Text.Json.JsonSerializer.Serialize(details)
                });
                BindSaved(result);
                UpdateScore();
                ShowStatus(T("Резултатот е зачуван."), false);
            } catch (Exception ex) {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            } finally {
                SetBusy(false);
            }
        }

        private void SetBusy(bool busy) {
            _busy = busy;
            // All four action buttons are disabled together while busy and enabled together
            // afterwards.
            RefreshButton.IsEnabled = LoadQuestionsButton.IsEnabled
                = SaveDefinitionButton.IsEnabled = SaveResultButton.IsEnabled = !busy;
            LoadingRing.IsActive = busy;
            LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Error true shows Error severity and false shows Success; the InfoBar is reopened on
        /// every call, so the latest message replaces the previous one.
        /// </summary>
        private void ShowStatus(string message, bool error) {
            message = KindergartenService.Translate(message, _language);
            Status.Severity = error
                ? global::Microsoft.UI.Xaml.Controls.InfoBarSeverity.Error
                : global::Microsoft.UI.Xaml.Controls.InfoBarSeverity.Success;
            Status.Message = KindergartenService.Translate(message, _language);
            Status.IsOpen = true;
        }
    }
}
