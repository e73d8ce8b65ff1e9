/*
 * Builds the curriculum screens of the workspace page and edits curriculum programs, subject plans
 * and admission templates. Programs (GroupCurriculum) hold ordered subject ids and plan ids.
 * Subject plans (SubjectCurriculum) carry versioned lesson lists grouped by series. Each
 * curriculum edit passes a delegate to CenterCurriculumPreview.UpdateAsync; the delegate first
 * compares the program with the snapshot the form was opened with and throws if they differ. A
 * program that is published or assigned to a group is not changed in place: a new unpublished
 * version in its series is appended instead, and _curriculumProgramId follows whichever record was
 * written.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using System.Net.Http;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Newtonsoft.Json.Linq;
using TranslateX;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Data;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Shapes;
using Microsoft.Win32;
using Windows.Storage.Pickers;
using WinRT.Interop;
using Windows.Services.Store;
using Windows.UI;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.UI.Dispatching;
using Windows.ApplicationModel.Core;
using Windows.ApplicationModel.Email;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage : Page
    {
        (StackPanel Content, StackPanel Actions) AddCurriculumPanel(Grid columns, string label)
        {
            // The index is read before the definition is added, so it is the new column's index.
            // Repeated calls lay cards side by side in equal star widths.
            var column = columns.ColumnDefinitions.Count;
            columns.ColumnDefinitions.Add(new() { Width = new(1, GridUnitType.Star) });
            var panel = new Grid { RowSpacing = 8 };
            panel.RowDefinitions.Add(new() { Height = GridLength.Auto });
            // Row 0 holds the header and row 1 takes the remaining height, so long content scrolls
            // instead of stretching the card.
            panel.RowDefinitions.Add(new() { Height = new(1, GridUnitType.Star) });
            var header = new Grid { ColumnSpacing = 6, MinHeight = 34 };
            header.ColumnDefinitions.Add(new() { Width = new(1, GridUnitType.Star) });
            header.ColumnDefinitions.Add(new() { Width = GridLength.Auto });
            var title = Text(T(label), 19); title.VerticalAlignment = VerticalAlignment.Center;
            header.Children.Add(title);
            var actions = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 4 };
            Grid.SetColumn(actions, 1); header.Children.Add(actions);
            panel.Children.Add(header);
            var content = new StackPanel { Spacing = 8 };
            var scrollViewer = new ScrollViewer { Content = content, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            Grid.SetRow(scrollViewer, 1); panel.Children.Add(scrollViewer);
            var card = new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new(12), Child = panel };
            Grid.SetColumn(card, column); columns.Children.Add(card);
            // Callers fill Content with entries and Actions with header buttons, such as those
            // from CurriculumIconButton.
            return (content, actions);
        }

        void RemoveCurriculumSurface()
        {
            // The early return makes repeated calls harmless when no surface is shown.
            var surface = _curriculumSurface; if (surface is null) return;
            // _status is detached from the surface before being reinserted, because a XAML element
            // can have only one parent at a time.
            surface.Children.Remove(_status); _body.Children.Insert(2, _status);
            _workspaceRoot.Children.Remove(surface); _curriculumSurface = null;
            _workspaceScroll.Visibility = Visibility.Visible;
        }

        Button CurriculumIconButton(Panel host, string label, string glyph, Func<Task>? action = null)
        {
            // Without an action, a plain button is created and added to host on the next line.
            // With an action, ActionButton builds it from host, label and action.
            var button = action is null ? new Button() : ActionButton(host, label, action);
            if (action is null) host.Children.Add(button);
            button.Content = new FontIcon { Glyph = glyph, FontSize = 16 };
            button.Width = button.Height = 34; button.Padding = new Thickness(0);
            AutomationProperties.SetName(button, T(label)); ToolTipService.SetToolTip(button, T(label));
            // When ServerCurriculum is false, every button except the one labelled Назад is
            // collapsed, leaving only navigation.
            if (label != "Назад" && !ServerCurriculum) button.Visibility = Visibility.Collapsed;
            return button;
        }

        async Task CreateCurriculumAsync()
        {
            var form = new NativeForm(_language);
            form.Text("title", "Назив", "", true);
            // If EditAsync returns false the method ends without refreshing. The new program uses
            // one Guid for both Id and Series, starts at version 1 with empty lists, and is
            // unpublished.
            if (!await EditAsync("Нова наставна програма", form, async fields =>
            {
                var id = Guid.NewGuid();
                await CenterCurriculumPreview.UpdateAsync(_navigation, _service, data =>
                    data.Programs.Add(new(id, id, 1, fields.Value<string>("title")!, [], [], false)));
                _curriculumProgramId = id;
                // The subject selection is reset to 0 so the preview starts from the new program.
                _curriculumSubjectId = 0;
            }, "Зачувај")) return;
            await Run(CurriculumPreviewAsync, false);
        }

        async Task AddCurriculumSubjectAsync(CenterCurriculumPreview data, GroupCurriculum program, JObject[] subjects)
        {
            var existing = CurriculumSubjects(data, program);
            var form = new NativeForm(_language);
            // Only subjects missing from CurriculumSubjects are offered. When the program has
            // explicit SubjectIds, those are excluded even if they have no plan yet.
            form.Choice("subject", "Предмет", subjects.Where(row => !existing.Contains(row.Value<long>("id")))
                .Select(row => (row.Value<long>("id").ToString(), F(row, "title"))));
            if (!await EditAsync("Додај предмет", form, async fields =>
            {
                var subjectId = fields.Value<long>("subject");
                var lessons = CurriculumLessons(await _service.PortalAsync("get_subject_outline",
                    new JObject { ["id"] = subjectId })); // Parse before writing. Network or JSON failures must not publish a partial program.
                await CenterCurriculumPreview.UpdateAsync(_navigation, _service, version =>
                {
                    // Single throws if the program is gone or its id occurs twice.
                    var fresh = version.Programs.Single(p => p.Id == program.Id);
                    // The plan ids and subject ids must both still match the snapshot the form was
                    // built from. Otherwise the write is refused and the user must reopen the
                    // form.
                    if (!fresh.Subjects.SequenceEqual(program.Subjects) ||
                        !CurriculumSubjects(version, fresh).SequenceEqual(CurriculumSubjects(data, program)))
                        throw new InvalidOperationException(T("Програмата е сменета. Отвори ја формата повторно."));
                    // The newest earlier plan for this subject inside the program supplies the
                    // series. For example, a previous plan at version 3 gives a new plan at
                    // version 4 in the same series; with no previous plan, the new one is version
                    // 1 of a fresh series.
                    var previous = version.Subjects.Where(plan => fresh.Subjects.Contains(plan.Id)
                        && plan.SubjectId == subjectId).OrderByDescending(plan => plan.Version).FirstOrDefault();
                    // The subject's title fills both the plan title and the subject name.
                    var title = F(subjects.Single(row => row.Value<long>("id") == subjectId), "title");
                    var plan = new SubjectCurriculum(Guid.NewGuid(), previous?.Series ?? Guid.NewGuid(),
                        (previous?.Version ?? 0) + 1, title,
                        subjectId, title, lessons);
                    version.Subjects.Add(plan); _curriculumSubjectId = plan.SubjectId;
                    // The subject id and plan id are appended at the end, so the existing order is
                    // kept.
                    var updated = fresh with { SubjectIds = [.. CurriculumSubjects(version, fresh), subjectId], Subjects = [.. fresh.Subjects, plan.Id] };
                    if (fresh.Published || version.Assignments.Any(a => a.ProgramId == fresh.Id))
                    {
                        // The next version is the series maximum plus one; for example, if v1 and
                        // v2 exist, the copy becomes v3 with a new Id. The old record stays, so
                        // existing assignments still point at it.
                        updated = updated with { Id = Guid.NewGuid(), Version = version.Programs.Where(p => p.Series == fresh.Series).Max(p => p.Version) + 1, Published = false };
                        version.Programs.Add(updated);
                    }
                    else version.Programs[version.Programs.FindIndex(p => p.Id == fresh.Id)] = updated;
                    // This is set after either branch, so the view follows the copy when one was
                    // made.
                    _curriculumProgramId = updated.Id;
                });
            }, "Зачувај")) return;
            await Run(CurriculumPreviewAsync, false);
        }

        Task SaveCurriculumPlansAsync(CenterCurriculumPreview data, GroupCurriculum program,
            long subjectId, IEnumerable<SubjectCurriculum> selected)
        {
            // This keeps the plans of every other subject in their order and puts the selected
            // plans after them, replacing all plans of subjectId. The subject id list is passed
            // through unchanged.
            var others = program.Subjects.Where(id => data.Subjects.Single(p => p.Id == id).SubjectId != subjectId);
            return SaveCurriculumStructureAsync(program, CurriculumSubjects(data, program),
                [.. others, .. selected.Select(p => p.Id)]);
        }

        /// <summary>
        /// prior is the snapshot the caller edited. subjects and plans are the complete replacement
        /// lists.
        /// </summary>
        async Task SaveCurriculumStructureAsync(GroupCurriculum prior, long[] subjects, Guid[] plans)
        {
            await CenterCurriculumPreview.UpdateAsync(_navigation, _service, data =>
            {
                var at = data.Programs.FindIndex(p => p.Id == prior.Id);
                var current = data.Programs[at];
                if (!current.Subjects.SequenceEqual(prior.Subjects) ||
                    !CurriculumSubjects(data, current).SequenceEqual(CurriculumSubjects(data, prior)))
                    throw new InvalidOperationException(T("Програмата е сменета. Отвори ја формата повторно."));
                // If nothing changed, nothing is written, so saving without edits does not create
                // a new version of a published or assigned program.
                if (current.Subjects.SequenceEqual(plans) &&
                    CurriculumSubjects(data, current).SequenceEqual(subjects)) return;
                var updated = current with { SubjectIds = subjects, Subjects = plans };
                if (current.Published || data.Assignments.Any(a => a.ProgramId == current.Id))
                {
                    // This uses the same rule as when adding a subject: the highest version in the
                    // series plus one.
                    var version = data.Programs.Where(p => p.Series == current.Series).Max(p => p.Version) + 1;
                    updated = updated with { Id = Guid.NewGuid(), Version = version, Published = false };
                    data.Programs.Add(updated);
                }
                else data.Programs[at] = updated;
                _curriculumProgramId = updated.Id;
            });
        }

        /// <summary>
        /// Explicit SubjectIds take precedence. Otherwise the ids come from the plans,
        /// de-duplicated in first-seen order; for example, plans for subjects 5, 7 and 5 give [5,
        /// 7].
        /// </summary>
        static long[] CurriculumSubjects(CenterCurriculumPreview data, GroupCurriculum program) =>
            program.SubjectIds ?? [.. program.Subjects.Select(id =>
                data.Subjects.Single(p => p.Id == id).SubjectId).Distinct()];

        /// <summary>
        /// A program is ready when it has at least one subject, every subject has a plan in the
        /// program, and every plan has at least one lesson. An empty program is never ready.
        /// </summary>
        static bool ReadyToAssign(CenterCurriculumPreview data, GroupCurriculum program)
        {
            var subjects = CurriculumSubjects(data, program);
            return subjects.Length != 0 && subjects.All(id => data.Subjects.Any(p =>
                p.SubjectId == id && program.Subjects.Contains(p.Id)))
                && program.Subjects.All(id => data.Subjects.Any(p => p.Id == id && p.Lessons.Length != 0));
        }

        /// <summary>
        /// Archived lessons are dropped, while lessons with any other state, or no state, are kept.
        /// The order follows the outline.
        /// </summary>
        CurriculumLesson[] CurriculumLessons(JObject outline) => [.. Items(outline, "lessons").OfType<JObject>()
            .Where(ActiveCurriculumRecord).Select(lesson =>
                new CurriculumLesson(lesson.Value<long>("id"), F(lesson, "title")))];

        async Task<SubjectCurriculum> WriteSubjectCurriculumAsync(
            long subjectId, string subject, string title, CurriculumLesson[] lessons,
            SubjectCurriculum? prior, bool requireLatest = false)
        {
            SubjectCurriculum? saved = null;
            await CenterCurriculumPreview.UpdateAsync(_navigation, _service, data =>
            {
                // Without a prior, a fresh series starts; latest is then null and the plan becomes
                // version 1.
                var series = prior?.Series ?? Guid.NewGuid();
                var latest = data.Subjects.Where(p => p.Series == series).MaxBy(p => p.Version);
                // With requireLatest, the prior must be the newest plan in its series and its
                // lessons must be unchanged. A null prior always fails this check.
                if (requireLatest && (latest?.Id != prior?.Id || latest is null || prior is null
                    || !latest.Lessons.SequenceEqual(prior.Lessons)))
                    throw new InvalidOperationException(T("Програмата е сменета. Отвори ја формата повторно."));
                // A prior without lessons is filled in place only while a record with its id is
                // still empty. Otherwise a new version is appended below.
                if (prior is { Lessons.Length: 0 })
                {
                    var at = data.Subjects.FindIndex(plan => plan.Id == prior.Id && plan.Lessons.Length == 0);
                    if (at >= 0) // Only the blank subject shell is initialized in place.
                    {
                        saved = prior with { Lessons = lessons };
                        data.Subjects[at] = saved;
                        return;
                    }
                }
                // The version is the series maximum plus one, so a latest v2 gives v3 under a new
                // Id.
                saved = new(Guid.NewGuid(), series, (latest?.Version ?? 0) + 1, title, subjectId, subject, lessons);
                data.Subjects.Add(saved);
            });
            // The delegate assigns saved on every path that does not throw.
            return saved!;
        }

        async Task GroupCurriculumPreviewAsync()
        {
            // Nothing is drawn unless both Center and Admin hold.
            if (!Center || !Admin) return;
            RememberView(GroupCurriculumPreviewAsync);
            _tools.Children.Clear(); _records.Children.Clear();
            // The back handler is awaited if one is subscribed; otherwise a completed task is
            // returned.
            ActionButton(_tools, "Назад", () => ChildDossierBackRequested?.Invoke() ?? Task.CompletedTask);
            var groups = await AllAsync("ec_groups");
            // The group must match the navigation id and not be archived. Otherwise only the
            // unavailable message is shown.
            var group = groups.FirstOrDefault(row => row.Value<long>("id") == _navigation.CurriculumGroupId
                && ActiveCurriculumRecord(row));
            if (group is null) { _records.Children.Add(Text(T("Групата е недостапна."), 15)); return; }
            var groupId = group.Value<long>("id");
            var data = await ReadCurriculumAsync();
            // SingleOrDefault throws when a group has two assignments or two programs share an id,
            // instead of picking one.
            var current = data.Assignments.SingleOrDefault(a => a.GroupId == groupId);
            var assigned = data.Programs.SingleOrDefault(p => p.Id == current?.ProgramId);
            _records.Children.Add(Text(T("Наставна програма"), 24));
            var panel = CurriculumCard(_records, CurriculumGroupLabel(group));
            if (!ServerCurriculum) panel.Children.Add(Text(T("Локалните наставни програми се достапни само за читање."), 15));
            panel.Children.Add(Text(assigned is null ? T("Нема доделена наставна програма.") : VersionLabel(assigned.Title, assigned.Version), 15));
            // The assign button appears only when at least one program passes ReadyToAssign. The
            // same data snapshot is handed on.
            if (ServerCurriculum && data.Programs.Any(plan => ReadyToAssign(data, plan))) ActionButton(panel, "Додели програма на група", () => AssignGroupCurriculumAsync(groupId, data));
        }

        StackPanel CurriculumCard(Panel host, string title)
        {
            var body = new StackPanel { Spacing = 7 }; body.Children.Add(Text(title, 18));
            host.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new(14), Child = body });
            return body;
        }

        string CurriculumGroupLabel(JObject group) => F(group, "title") + " · " + F(group, "year");
        static string VersionLabel(string title, int version) => $"{title} · v{version}";
        /// <summary>
        /// Rows without a state count as active.
        /// </summary>
        static bool ActiveCurriculumRecord(JObject row) => row.Value<string>("state") != "archived";

        async Task TemplatesAsync() {
            // A new template starts with id and revision 0, inactive, in language mk. Its document
            // is read from Catalogs/contract-starter.json under the application folder each time
            // the button is clicked.
            BeginList(TemplatesAsync); var data = await _service.PortalAsync("admission_template_page"); ActionButton(_tools, "Нов шаблон", () => TemplateEditorAsync(new JObject { ["id"] = 0, ["revision"] = 0, ["active"] = false, ["name"] = "", ["language"] = "mk", ["document"] = JObject.Parse(File.ReadAllText(System.IO.Path.Combine(AppContext.BaseDirectory, "Catalogs", "contract-starter.json"))) }, data));
            foreach (var row in Items(data, "items").OfType<JObject>()) {
                var panel = Card(row.Value<string>("name") ?? "", row.Value<string>("language") + " · v" + row["revision"] + " · " + T(row.Value<bool>("active") ? "Активен" : "Нацрт / неактивен"));
                var actions = new FlowPanel { Spacing = 8 }; panel.Children.Add(actions);
                ActionButton(actions, "Уреди", () => Run(async () => await TemplateEditorAsync(await _service.PortalAsync("admission_template_get", new JObject { ["id"] = row["id"] }), data), true));
                // The copy gets id 0, revision 0 and inactive, matching a new template, and has a
                // suffix appended to its name before it opens in the editor.
                ActionButton(actions, "Копирај", () => Run(async () => { var copy = await _service.PortalAsync("admission_template_get", new JObject { ["id"] = row["id"] }); copy["id"] = 0; copy["revision"] = 0; copy["active"] = false; copy["name"] = copy.Value<string>("name") + " — " + T("копија"); await TemplateEditorAsync(copy, data); }, true));
                ActionButton(actions, "Историја", () => TemplateHistoryAsync(row));
            }
        }
        /// <summary>
        /// A history entry is either the template itself or wraps it under "template". The date
        /// falls back to createdAtUtc, and only entries with a document object get an editor.
        /// </summary>
        async Task TemplateHistoryAsync(JObject row) { var history = await _service.PortalAsync("admission_template_history", new JObject { ["id"] = row["id"] }); var panel = new StackPanel { Spacing = 16 }; foreach (var item in Items(history, "items").OfType<JObject>()) { var template = item["template"] as JObject ?? item; panel.Children.Add(Text($"{item["date"] ?? item["createdAtUtc"]} · v{template["revision"]} · {template["name"]}", 15)); if (template["document"] is JObject document) panel.Children.Add(new NativeDocumentEditor(document, _language, true)); } await ShowReadOnlyDialogAsync("Историја", panel); }
    }
}
