/*
 * Shows analytics for one school. After navigation it reads the school's structure once through
 * SchoolStructureService and fills the class, student, subject, gender and risk combo boxes from
 * it. It then builds per-student, per-subject and per-year rows and summary figures from the
 * loaded students, practice attempts, practice states, grades, attendance and screener sessions.
 * Filter changes rebuild everything from the data already in memory, and only Refresh reads again.
 * The _bindingFilters flag silences Filter_Changed while lists are replaced, and _busy keeps loads
 * and the connected-schools dialog from overlapping. The student table exports to CSV,
 * SpreadsheetML or PDF, each inside an audit.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using System.Xml.Linq;
using TranslateX;

namespace Almanac
{
    public sealed partial class AnalyticsPage : Page
    {
        /// <summary>
        /// Stays null when navigation is refused, so LoadAsync and Refresh do nothing on such a
        /// page.
        /// </summary>
        private SchoolStructureService? _service;
        /// <summary>
        /// Cleared in OnNavigatedFrom; ConnectedSchools_Click compares it after its await to tell
        /// whether the page is still the active one.
        /// </summary>
        private SchoolModuleNavigation? _navigation;
        /// <summary>
        /// Null until the first successful read; every builder below works only on this in-memory
        /// copy.
        /// </summary>
        private Almanac_Structure_Data_Out? _data;
        /// <summary>
        /// Read by T, the culture lookups and the row records, so it must be set before any binding
        /// or building runs.
        /// </summary>
        private LanguageX _language;
        /// <summary>
        /// Window handle that SavePathAsync gives to the file picker, which a desktop WinUI app
        /// needs before the picker can open.
        /// </summary>
        private nint _ownerHwnd;
        /// <summary>
        /// True while filter lists or selections are being replaced in code, so the
        /// SelectionChanged events this raises don't trigger a rebuild halfway through.
        /// </summary>
        private bool _bindingFilters;
        /// <summary>
        /// Set only through SetBusy; checked by LoadAsync and ConnectedSchools_Click so a second
        /// read can't start while one is running.
        /// </summary>
        private bool _busy;
        /// <summary>
        /// The three row lists keep the last built results; _students holds rows after the gender
        /// and risk filters.
        /// </summary>
        private List<StudentRow> _students = [];
        private List<SubjectRow> _subjects = [];
        private List<YearRow> _years = [];
        public AnalyticsPage()
        {
            InitializeComponent();
        }
        protected override async void OnNavigatedTo(NavigationEventArgs e)
        {
            base.OnNavigatedTo(e);
            // A missing navigation object or a role without structure access leaves the page with
            // no service and no data.
            if (e.Parameter is not SchoolModuleNavigation navigation || !SchoolModuleAccess.CanOpenStructure(navigation.School.Role)) return;
            _service = new SchoolStructureService(navigation.User, navigation.School);
            _navigation = navigation;
            _ownerHwnd = navigation.OwnerHwnd;
            // Runs before LoadAsync; because _data is still null here, it only sets texts and
            // leaves binding to the load.
            ApplyLanguage(navigation.Language);
            await LoadAsync();
        }
        public void ApplyLanguage(LanguageX language)
        {
            PagePresentation.Apply(this, language);
            _language = language;
            // Arabic is the only language that turns the page right to left.
            FlowDirection = language == LanguageX.Arapski
                ? FlowDirection.RightToLeft
                : FlowDirection.LeftToRight;
            HeadingText.Text = T("Аналитика и извештаи");
            RefreshButton.Content = T("Освежи");
            ConnectedSchoolsButton.Content = LocalizationService.Get(language, "ConnectedSchoolsAnalytics");
            ClassFilter.Header = T("Паралелка");
            StudentFilter.Header = T("Ученик");
            SubjectFilter.Header = T("Предмет");
            GenderFilter.Header = T("Пол");
            RiskFilter.Header = T("Ризик");
            ExportCsvButton.Content = T("Извези CSV");
            ExportExcelButton.Content = T("Извези Excel XML");
            ExportPdfButton.Content = T("Извези PDF");
            StudentsTab.Header = T("Ученици");
            SubjectsTab.Header = T("Предмети");
            YearsTab.Header = T("Години");
            // Screen-reader names are copied from the headers, so this must follow the header
            // assignments above.
            foreach (var box in new[] { ClassFilter, StudentFilter, SubjectFilter, GenderFilter, RiskFilter })
                Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(box, (string)box.Header);
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(StudentsList, (string)StudentsTab.Header);
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(SubjectsList, (string)SubjectsTab.Header);
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(YearsList, (string)YearsTab.Header);
            // Filter labels and risk labels are translated strings, and the risk filter compares
            // rows by label, so both are rebuilt in the new language.
            if (_data != null) { BindFilters(); BuildAnalytics(); }
        }
        /// <summary>
        /// Translates a UI text into the current page language.
        /// </summary>
        private string T(string text) => KindergartenService.Translate(text, _language);
        /// <summary>
        /// Returns 0 when nothing is selected, which every filter treats the same as its "all"
        /// entry.
        /// </summary>
        private static int SelectedId(ComboBox box) => (box.SelectedItem as ChoiceItem)?.Id ?? 0;
        private async void Refresh_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
        {
            await LoadAsync();
        }
        private async void ConnectedSchools_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
        {
            // Captured so that a navigation away during the await can be detected by comparing it
            // with the field afterwards.
            var navigation = _navigation;
            if (navigation == null || _busy) return;
            SetBusy(true);
            try
            {
                var summaries = await ConnectedSchoolAnalytics.ReadAsync(navigation.User, navigation.School.Company_ID);
                // Leaves without showing the dialog if the page was left or has no XamlRoot to
                // host it.
                if (_navigation != navigation || XamlRoot == null) return;
                var culture = AlmanacValues.Culture(_language);
                var rows = summaries.Select(item => new TableRow([
                    item.School,
                    item.Students.ToString(culture),
                    item.Classes.ToString(culture),
                    item.Attempts.ToString(culture),
                    item.Attempts == 0 ? "—" : ((double)item.Correct / item.Attempts).ToString("P0", culture)])).ToList();
                // Columns is one pipe-separated string of translated headers, in the same order as
                // the cells of each TableRow.
                var list = new RecordTable { Columns = string.Join("|", T("Училиште"), T("Ученици"), T("Паралелки"), T("Обиди"), T("Точност")), ItemsSource = rows, UiLanguage = _language, MaxHeight = 420 };
                var dialog = new ContentDialog
                {
                    XamlRoot = XamlRoot,
                    Title = LocalizationService.Get(_language, "ConnectedSchoolsAnalytics"),
                    Content = list,
                    CloseButtonText = T("Затвори")
                };
                await dialog.ShowAsync();
            }
            catch (Exception ex) { ShowStatus(PortalErrorLocalization.Message(ex, _language), true); }
            finally
            {
                SetBusy(false);
            }
        }
        protected override void OnNavigatedFrom(NavigationEventArgs e)
        {
            _navigation = null; base.OnNavigatedFrom(e);
        }
        private async Task LoadAsync()
        {
            // Skips when the page has no service or another operation holds the busy flag.
            if (_service == null || _busy) return;
            SetBusy(true);
            try
            {
                _data = await _service.ReadAsync();
                // Filters are bound first because BuildAnalytics reads its criteria from the combo
                // box selections.
                BindFilters();
                BuildAnalytics();
                ShowStatus(T("Податоците се освежени."), false);
            }
            catch (Exception ex)
            {
                // The exception goes to EditConflictPresentation.ClearSelection before its message
                // is shown in the status bar.
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            }
            finally
            {
                SetBusy(false);
            }
        }
        private void BindFilters()
        {
            if (_data == null) return;
            _bindingFilters = true;
            // Current selections are read before ItemsSource is replaced, because a new source
            // drops the old selection; they are restored by Id below.
            var classId = SelectedId(ClassFilter);
            var subjectId = SelectedId(SubjectFilter);
            var genderId = SelectedId(GenderFilter);
            var riskId = SelectedId(RiskFilter);
            var classes = new List<ChoiceItem> { new(0, T("Сите паралелки")) };
            // Classes are listed by grade level, then section, after a leading "all" entry with Id
            // 0.
            classes.AddRange(_data.Classes.OrderBy(item => item.Grade_Level).ThenBy(item => item.Section).Select(item => new ChoiceItem(item.ID, item.Name)));
            var subjects = new List<ChoiceItem> { new(0, T("Сите предмети")) };
            subjects.AddRange(_data.Subjects.OrderBy(item => item.Title).Select(item => new ChoiceItem(item.ID, item.Title)));
            ClassFilter.ItemsSource = classes;
            SubjectFilter.ItemsSource = subjects;
            GenderFilter.ItemsSource = new[] { new ChoiceItem(0, T("Сите")), new ChoiceItem(1, T("Машки")), new ChoiceItem(2, T("Женски")) };
            RiskFilter.ItemsSource = new[] { new ChoiceItem(0, T("Сите")), new ChoiceItem(1, T("Висок")), new ChoiceItem(2, T("Среден")), new ChoiceItem(3, T("Низок")), new ChoiceItem(4, T("Нема податоци")) };
            // A class or subject missing from the new data falls back to the "all" entry.
            ClassFilter.SelectedItem = classes.FirstOrDefault(item => item.Id == classId) ?? classes[0];
            SubjectFilter.SelectedItem = subjects.FirstOrDefault(item => item.Id == subjectId) ?? subjects[0];
            // Gender and risk lists have fixed Ids 0 to 4, so the earlier Id is always found
            // again.
            GenderFilter.SelectedItem = GenderFilter.Items.OfType<ChoiceItem>().FirstOrDefault(item => item.Id == genderId);
            RiskFilter.SelectedItem = RiskFilter.Items.OfType<ChoiceItem>().FirstOrDefault(item => item.Id == riskId);
            // The student list depends on the restored class, so it is rebuilt only after that
            // selection is set.
            BindStudents(SelectedId(ClassFilter));
            _bindingFilters = false;
        }
        /// <summary>
        /// Lists students of the given class, or of all classes for 0, and keeps the current
        /// student selected when they are still in the list; otherwise it falls back to "all".
        /// </summary>
        private void BindStudents(int classId)
        {
            var selected = SelectedId(StudentFilter);
            var students = new List<ChoiceItem> { new(0, T("Сите")) };
            // Names are sorted case-insensitively under the page culture, with ID as a tie-breaker
            // so equal names keep a fixed order.
            students.AddRange((_data?.Students ?? []).Where(item => classId == 0 || item.Class_ID == classId).OrderBy(item => item.Display_Name, StringComparer.Create(AlmanacValues.Culture(_language), true)).ThenBy(item => item.ID).Select(item => new ChoiceItem(item.ID, item.Display_Name)));
            StudentFilter.ItemsSource = students;
            StudentFilter.SelectedItem = students.FirstOrDefault(item => item.Id == selected) ?? students[0];
        }
        private void Filter_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (_bindingFilters || _data == null) return;
            // A class change first rebuilds the student list under the guard, so its own
            // SelectionChanged doesn't cause a second rebuild.
            if (sender == ClassFilter) { _bindingFilters = true; BindStudents(SelectedId(ClassFilter)); _bindingFilters = false; }
            BuildAnalytics();
        }
        private void BuildAnalytics()
        {
            if (_data == null) return;
            var classId = SelectedId(ClassFilter);
            var subjectId = SelectedId(SubjectFilter);
            var genderId = SelectedId(GenderFilter);
            var riskId = SelectedId(RiskFilter);
            var studentId = SelectedId(StudentFilter);
            // This set applies only the class and student filters; the subject and year tables use
            // it, so they ignore gender and risk.
            var students = _data.Students.Where(item => (classId == 0 || item.Class_ID == classId) && (studentId == 0 || item.ID == studentId)).ToList();
            // Curriculum nodes of the chosen subject, or of every subject for 0, which limit the
            // attempts and practice states counted per student.
            var nodeIds = _data.Curriculum_Nodes.Where(item => subjectId == 0 || item.Subject_ID == subjectId).Select(item => item.ID).ToHashSet();
            _students = students.Where(item => genderId == 0 || GenderMatches(item.Gender, genderId)).Select(item => BuildStudentRow(item, subjectId, nodeIds)).ToList();
            if (riskId > 0)
            {
                var risk = riskId switch { 1 => T("Висок"), 2 => T("Среден"), 3 => T("Низок"), _ => T("Нема податоци") };
                // Risk labels are translated strings, so the filter compares against the same T()
                // text BuildStudentRow wrote.
                _students = _students.Where(item => item.Risk == risk).ToList();
            }
            StudentsList.ItemsSource = _students;
            var studentIds = students.Select(item => item.ID).ToHashSet();
            BuildSubjectRows(studentIds, subjectId);
            BuildYearRows(studentIds, subjectId);
            // Attempts and attendance are pooled, not averaged per student: 9 of 10 and 1 of 10
            // give 10 of 20, shown as 50 %.
            var attempts = _students.Sum(item => item.Attempts);
            var presence = _students.Sum(item => item.AttendanceTotal);
            StudentsKpi.Text = $"{T("Ученици")}: {_students.Count}";
            // Only students with attempts enter the SmartScore mean, e.g. 80 and 70 give 75;
            // Convert.ToInt32 rounds halves to even, so 72.5 shows 72.
            ScoreKpi.Text = $"SmartScore: {(_students.Any(item => item.Attempts > 0) ? Convert.ToInt32(_students.Where(item => item.Attempts > 0).Average(item => item.SmartScore)) : 0)}";
            AccuracyKpi.Text = string.Create(AlmanacValues.Culture(_language), $"{T("Точност")}: {(attempts == 0 ? 0 : (double)_students.Sum(item => item.Correct) / attempts):P0}");
            AttendanceKpi.Text = string.Create(AlmanacValues.Culture(_language), $"{T("Присуство")}: {(presence == 0 ? 0 : (double)_students.Sum(item => item.AttendancePresent) / presence):P0}");
            RiskKpi.Text = $"{T("Висок ризик")}: {_students.Count(item => item.Risk == T("Висок"))}";
        }
        /// <summary>
        /// Builds one student's row from the loaded data, limiting practice to the given node set
        /// and grades and screeners to the subject.
        /// </summary>
        private StudentRow BuildStudentRow(Almanac_Student student, int subjectId, HashSet<int> nodeIds)
        {
            var attempts = _data!.Practice_Attempts.Where(item => item.Student_ID == student.ID && nodeIds.Contains(item.Curriculum_Node_ID)).ToList();
            var progress = _data.Practice_States.Where(item => item.Student_ID == student.ID && nodeIds.Contains(item.Curriculum_Node_ID)).ToList();
            var grades = _data.Official_Grades.Where(item => item.Student_ID == student.ID && (subjectId == 0 || item.Subject_ID == subjectId)).ToList();
            // Attendance is not limited by subject, so it stays the same when the subject filter
            // changes.
            var attendance = _data.Attendance_Entries.Where(item => item.Student_ID == student.ID).ToList();
            var correct = attempts.Count(item => item.Correct);
            var accuracy = attempts.Count == 0 ? 0 : (double)correct / attempts.Count;
            var smart = progress.Count == 0 ? 0 : Convert.ToInt32(progress.Average(item => item.Smart_Score));
            // Both "present" and "late" count as attended.
            var attended = attendance.Count(item => item.Status is "present" or "late");
            // Only the most recent screener session by Created_At decides the screener part of the
            // risk.
            var latestScreener = _data.Screener_Sessions.Where(item => item.Student_ID == student.ID && (subjectId == 0 || item.Subject_ID == subjectId)).OrderByDescending(item => item.Created_At).FirstOrDefault()?.Risk_Band;
            // A student with no attempts, no practice states and no screener band gets "no data".
            var risk = attempts.Count == 0 && progress.Count == 0 && string.IsNullOrWhiteSpace(latestScreener)
                ? T("Нема податоци")
                : latestScreener?.Contains("high", StringComparison.OrdinalIgnoreCase) == true || smart < 60 || accuracy < 0.6 ? T("Висок")
                : latestScreener?.Contains("medium", StringComparison.OrdinalIgnoreCase) == true || smart < 75 || accuracy < 0.75 ? T("Среден") : T("Низок");
            return new(student.Display_Name, student.Class_Name, attempts.Count, correct, smart, grades.Count == 0 ? null : grades.Average(item => item.Grade_Value), attendance.Count, attended, risk, _language);
        }
        /// <summary>
        /// Builds one row per subject, or only for the chosen subject, counting activity of the
        /// given students.
        /// </summary>
        private void BuildSubjectRows(HashSet<int> studentIds, int subjectId)
        {
            _subjects = _data!.Subjects.Where(item => subjectId == 0 || item.ID == subjectId).Select(subject =>
            {
                var nodes = _data.Curriculum_Nodes.Where(item => item.Subject_ID == subject.ID).ToList();
                var nodeIds = nodes.Select(item => item.ID).ToHashSet();
                var attempts = _data.Practice_Attempts.Where(item => studentIds.Contains(item.Student_ID) && nodeIds.Contains(item.Curriculum_Node_ID)).ToList();
                var grades = _data.Official_Grades.Where(item => studentIds.Contains(item.Student_ID) && item.Subject_ID == subject.ID).ToList();
                // Standards are counted once even when several nodes map to the same one.
                var mapped = _data.Curriculum_Standard_Map.Where(item => nodeIds.Contains(item.Curriculum_Node_ID)).Select(item => item.Standard_ID).Distinct().Count();
                var skills = nodes.Count(item => item.Node_Type == "skill");
                // Coverage is mapped standards per skill node, capped at 1: 3 standards over 8
                // skills give 0.375, and 12 over 8 give 1. With no skills it is 0.
                return new SubjectRow(subject.Title, skills, mapped, attempts.Count, attempts.Count(item => item.Correct), grades.Count == 0 ? null : grades.Average(item => item.Grade_Value), skills == 0 ? 0 : Math.Min(1, (double)mapped / skills), _language);
            }).ToList();
            SubjectsList.ItemsSource = _subjects;
        }
        private void BuildYearRows(HashSet<int> studentIds, int subjectId)
        {
            // Grades are grouped by academic year and ordered by the year string, so growth
            // compares each year with the one sorted before it.
            var groups = _data!.Official_Grades.Where(item => studentIds.Contains(item.Student_ID) && (subjectId == 0 || item.Subject_ID == subjectId)).GroupBy(item => item.Academic_Year).OrderBy(group => group.Key);
            _years = [];
            decimal? previous = null;
            foreach (var group in groups)
            {
                var average = group.Average(item => item.Grade_Value);
                // The first year has no growth; later years subtract the previous average, e.g.
                // 3.80 then 4.10 gives +0.30.
                _years.Add(new YearRow(group.Key, group.Select(item => item.Student_ID).Distinct().Count(), group.Count(), average, previous.HasValue ? average - previous.Value : null, _language));
                previous = average;
            }
            YearsList.ItemsSource = _years;
        }
        /// <summary>
        /// Matches a free-text gender value: id 1 checks for male forms, and any other id checks
        /// for female forms. A null value becomes empty and matches neither.
        /// </summary>
        private static bool GenderMatches(string value, int id)
        {
            var normalized = (value ?? "").Trim().ToLowerInvariant();
            // For male, "male" counts only when "female" is absent, since "female" contains
            // "male"; values starting with "m" or containing "маш" also count.
            return id == 1 ? normalized.StartsWith('m') || normalized.Contains("маш") || (normalized.Contains("male") && !normalized.Contains("female")) : normalized.StartsWith('f') || normalized.Contains("жен") || normalized.Contains("female");
        }
        private async void ExportCsv_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
        {
            try
            {
                // The audit opens before the picker, so a dismissed picker cancels it and a
                // finished write completes it.
                await using var audit = await _service!.BeginAuditAsync("export");
                // Rows come from StudentsList through VisibleRows, taken before the picker opens.
                var exportRows = StudentsList.VisibleRows<StudentRow>();
                var path = await SavePathAsync("almanac-analytics", "CSV", ".csv");
                if (path == null) { await audit.CancelAsync(); return; }
                // Numbers and percentages are written as the text the rows already hold, under
                // fixed English headers.
                SchoolCsvService.Write(path, ["Student", "Class", "Attempts", "Accuracy", "SmartScore", "Average grade", "Attendance", "Risk"], exportRows.Select(item => new[] { item.Name, item.ClassName, item.Attempts.ToString(), item.Accuracy, item.SmartScore.ToString(), item.GradeText, item.Attendance, item.Risk }));
                await audit.CompleteAsync();
                ShowStatus(T("Извештајот е извезен."), false);
            }
            catch (Exception ex)
            {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            }
        }
        private async void ExportExcel_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
        {
            try
            {
                await using var audit = await _service!.BeginAuditAsync("export");
                var exportRows = StudentsList.VisibleRows<StudentRow>();
                var path = await SavePathAsync("almanac-analytics", "Excel XML", ".xml");
                if (path == null) { await audit.CancelAsync(); return; }
                // Both names hold the SpreadsheetML namespace; ss serves as the attribute prefix
                // for Type and Name.
                XNamespace ns = "urn:schemas-microsoft-com:office:spreadsheet";
                XNamespace ss = "urn:schemas-microsoft-com:office:spreadsheet";
                XElement Cell(string value) => new(ns + "Cell", new XElement(ns + "Data", new XAttribute(ss + "Type", "String"), value));
                // The sheet has a header row and four string columns; accuracy, grades and
                // attendance are left out.
                var rows = new List<XElement> { new(ns + "Row", Cell("Student"), Cell("Class"), Cell("SmartScore"), Cell("Risk")) };
                rows.AddRange(exportRows.Select(item => new XElement(ns + "Row", Cell(item.Name), Cell(item.ClassName), Cell(item.SmartScore.ToString()), Cell(item.Risk))));
                var document = new XDocument(new XElement(ns + "Workbook", new XAttribute(XNamespace.Xmlns + "ss", ss), new XElement(ns + "Worksheet", new XAttribute(ss + "Name", "Students"), new XElement(ns + "Table", rows))));
                // UTF8Encoding(true) writes a byte-order mark ahead of the XML.
                await System.IO.File.WriteAllTextAsync(path, document.ToString(), new System.Text.UTF8Encoding(true));
                await audit.CompleteAsync();
                ShowStatus(T("Извештајот е извезен."), false);
            }
            catch (Exception ex)
            {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            }
        }
        private async void ExportPdf_Click(object sender, Microsoft.UI.Xaml.RoutedEventArgs e)
        {
            try
            {
                await using var audit = await _service!.BeginAuditAsync("export");
                var exportRows = StudentsList.VisibleRows<StudentRow>();
                var path = await SavePathAsync("almanac-analytics", "PDF", ".pdf");
                if (path == null) { await audit.CancelAsync(); return; }
                // The PDF is made by printing to file through the Windows "Microsoft Print to PDF"
                // printer; if it isn't installed, the export fails with a translated message.
                var printerName = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Cast<string>()
                    .FirstOrDefault(item => item.Contains("Microsoft Print to PDF", StringComparison.OrdinalIgnoreCase))
                    ?? throw new InvalidOperationException(T("Microsoft Print to PDF не е достапен."));
                // The page starts with the title, a timestamp in the page culture, the row count
                // and a blank spacer line, followed by one line per student row.
                var lines = new List<string>
                {
                    T("Аналитика и извештаи"),
                    AlmanacValues.BusinessNow.ToString("g", AlmanacValues.Culture(_language)),
                    $"{T("Ученици")}: {exportRows.Count}",
                    string.Empty
                };
                lines.AddRange(exportRows.Select(item => item.ToString()));
                // Kept outside the PrintPage handler so each new page resumes at the first line
                // not yet drawn.
                var index = 0;
                using var document = new System.Drawing.Printing.PrintDocument();
                document.PrinterSettings.PrinterName = printerName;
                document.PrinterSettings.PrintToFile = true;
                document.PrinterSettings.PrintFileName = path;
                // StandardPrintController prints without the progress dialog that the default
                // controller shows.
                document.PrintController = new System.Drawing.Printing.StandardPrintController();
                // Called once per page; fonts and the brush are created and disposed on each call.
                document.PrintPage += (_, args) =>
                {
                    var graphics = args.Graphics ?? throw new InvalidOperationException("Printer graphics surface is unavailable.");
                    // Display units on a printer are hundredths of an inch, matching MarginBounds.
                    graphics.PageUnit = System.Drawing.GraphicsUnit.Display;
                    graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
                    using var font = new System.Drawing.Font("Segoe UI", 10);
                    using var header = new System.Drawing.Font("Segoe UI", 15, System.Drawing.FontStyle.Bold);
                    using var brush = new System.Drawing.SolidBrush(System.Drawing.Color.Black);
                    var y = args.MarginBounds.Top;
                    while (index < lines.Count)
                    {
                        var line = lines[index];
                        // Only the first line, the title, uses the larger bold font.
                        var itemFont = index == 0 ? header : font;
                        // Height is measured at the margin width, so wrapped lines take several
                        // rows; the extra 6 hundredths of an inch is the gap between lines.
                        var height = graphics.MeasureString(line, itemFont, args.MarginBounds.Width).Height + 6;
                        // A line that would pass the bottom margin is not drawn here and starts
                        // the next page.
                        if (y + height > args.MarginBounds.Bottom) break;
                        graphics.DrawString(line, itemFont, brush, new System.Drawing.RectangleF(args.MarginBounds.Left, y, args.MarginBounds.Width, height));
                        // Rounding up keeps y an integer without letting the next line overlap
                        // this one, e.g. a height of 17.2 units advances y by 18.
                        y += (int)Math.Ceiling(height);
                        index++;
                    }
                    // Another page is requested while lines remain, and PrintPage is called again.
                    args.HasMorePages = index < lines.Count;
                };
                // Printing runs on a worker thread; the handler reads only its own lines and
                // fonts, not UI elements.
                await Task.Run(document.Print);
                await audit.CompleteAsync();
                ShowStatus(T("Извештајот е извезен."), false);
            }
            catch (Exception ex)
            {
                EditConflictPresentation.ClearSelection(this, ex);
                ShowStatus(ex.Message, true);
            }
        }
        /// <summary>
        /// Returns the chosen path, or null when the user dismisses the picker.
        /// </summary>
        private async Task<string?> SavePathAsync(string name, string type, string extension)
        {
            var picker = new Windows.Storage.Pickers.FileSavePicker { SuggestedFileName = name };
            picker.FileTypeChoices.Add(type, [extension]);
            // A desktop WinUI picker needs an owner window before it can be shown.
            WinRT.Interop.InitializeWithWindow.Initialize(picker, _ownerHwnd);
            var file = await picker.PickSaveFileAsync();
            return file?.Path;
        }
        private void SetBusy(bool busy)
        {
            _busy = busy;
            // All action buttons are disabled together while busy and re-enabled when it ends.
            RefreshButton.IsEnabled = ConnectedSchoolsButton.IsEnabled = ExportCsvButton.IsEnabled = ExportExcelButton.IsEnabled = ExportPdfButton.IsEnabled = !busy;
            LoadingRing.IsActive = busy;
            LoadingRing.Visibility = busy ? Microsoft.UI.Xaml.Visibility.Visible : Microsoft.UI.Xaml.Visibility.Collapsed;
        }
        private void ShowStatus(string message, bool error)
        {
            // Messages may already be Macedonian source texts or exception messages; both pass
            // through the translator.
            message = KindergartenService.Translate(message, _language);
            Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
            Status.Message = KindergartenService.Translate(message, _language);
            Status.IsOpen = true;
        }
        /// <summary>
        /// ToString returns the label so a combo box shows it without a template.
        /// </summary>
        private sealed record ChoiceItem(int Id, string Label) { public override string ToString() => Label; }
        /// <summary>
        /// One student table row; the string properties format the stored counts in the page
        /// culture and show a dash when nothing was counted.
        /// </summary>
        private sealed record StudentRow(string Name, string ClassName, int Attempts, int Correct, int SmartScore, decimal? Grade, int AttendanceTotal, int AttendancePresent, string Risk, LanguageX Language)
        {
            public string Accuracy => Attempts == 0 ? "—" : ((double)Correct / Attempts).ToString("P0", AlmanacValues.Culture(Language));
            public string Attendance => AttendanceTotal == 0 ? "—" : ((double)AttendancePresent / AttendanceTotal).ToString("P0", AlmanacValues.Culture(Language));
            public string GradeText => Grade?.ToString("0.00", AlmanacValues.Culture(Language)) ?? "—";
            /// <summary>
            /// This text is also the line written for the student in the PDF export.
            /// </summary>
            public override string ToString() => string.Create(AlmanacValues.Culture(Language), $"{Name} · {ClassName} · {SmartScore} · {Accuracy} · {GradeText} · {Attendance} · {Risk}");
        }
        /// <summary>
        /// One subject table row; Coverage is a fraction that the text shows as a whole percent.
        /// </summary>
        private sealed record SubjectRow(string Name, int Skills, int Standards, int Attempts, int Correct, decimal? Grade, double Coverage, LanguageX Language)
        {
            public string Accuracy => Attempts == 0 ? "—" : ((double)Correct / Attempts).ToString("P0", AlmanacValues.Culture(Language));
            public override string ToString() => string.Create(AlmanacValues.Culture(Language), $"{Name} · {Skills} skills · {Standards} standards · {Attempts} attempts · {Accuracy} · {Grade?.ToString("0.00", AlmanacValues.Culture(Language)) ?? "—"} · {Coverage:P0}");
        }
        /// <summary>
        /// One year table row; Growth is null for the earliest year.
        /// </summary>
        private sealed record YearRow(string Year, int Students, int Grades, decimal Average, decimal? Growth, LanguageX Language)
        {
            /// <summary>
            /// The growth format has a positive, a negative and a zero section, so 0.3 shows as
            /// "+0.30" and zero shows without a sign.
            /// </summary>
            public override string ToString() => string.Create(AlmanacValues.Culture(Language), $"{Year} · {Students} students · {Grades} grades · {Average:0.00} · {Growth?.ToString("+0.00;-0.00;0.00", AlmanacValues.Culture(Language)) ?? "—"}");
        }
    }
}
