using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac;

/// <summary>
/// A lesson that an active admission version of a subject lists in its curriculum.
/// </summary>
internal sealed record SubjectCurriculumLesson
{
    public string Title { get; init; } = "";
    public string Description { get; init; } = "";
}

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// The dialogs behind the curriculum screens' buttons; each works on the curriculum catalogue
    /// through this page's catalogue writes.
    /// </summary>
    CurriculumEditor CenterCurriculumEditor => new() { page = this };

    static int Number(JObject row, string key) => row.Value<int?>(key) ?? 0;

    private sealed class CurriculumEditor
    {
        public NativeWorkspacePage page;

        /// <summary>
        /// One item for each ready lesson; choosing it hands the lesson on as its title and
        /// description.
        /// </summary>
        internal MenuFlyout ContextMenu(LanguageX language, SubjectCurriculumLesson[] lessons, Func<JObject, Task> import)
        {
            var menu = new MenuFlyout();
            foreach (var lesson in lessons)
            {
                var item = new MenuFlyoutItem { Text = lesson.Title };
                item.Click += async (_, _) => { try { await import(new JObject { ["title"] = lesson.Title, ["description"] = lesson.Description }); } catch (Exception error) { page.Error(error); } };
                menu.Items.Add(item);
            }
            return menu;
        }

        /// <summary>
        /// Asks for the program's title (empty keeps it), then adds the request's lessons to the
        /// program as a new version, refused when the program is no longer at the expected
        /// version; the answer carries the saved program.
        /// </summary>
        internal async Task ImportSubjectLessonsAsync(XamlRoot root, LanguageX language, Func<JObject, SubjectCurriculumLesson, Task<JObject>> request, Func<JObject, Task> saved)
        {
            var form = new NativeForm(language);
            form.Text("title", "Назив", "", false);
            JObject? response = null;
            if (!await page.EditAsync("Додај лекција во програмата", form, async values =>
            {
                var sent = await request(values, new SubjectCurriculumLesson { Title = values.Value<string>("title") ?? "" });
                var prior = (await page.ReadCurriculumAsync()).Subjects.Single(plan => plan.Id.ToString() == sent.Value<string>("programId"));
                if (prior.Version.ToString() != sent.Value<string>("expectedVersion"))
                    throw new InvalidOperationException(page.T("Програмата е сменета. Отвори ја формата повторно."));
                var title = sent.Value<string>("title") is { Length: > 0 } named ? named : prior.Title;
                var plan = await page.WriteSubjectCurriculumAsync(prior.SubjectId, prior.Subject, title,
                    [.. prior.Lessons, .. Items(sent, "lessons").OfType<JObject>().Select(lesson => new CurriculumLesson(0, lesson.Value<string>("title") ?? ""))], prior, true);
                response = new JObject { ["program"] = new JObject { ["title"] = plan.Title, ["version"] = plan.Version } };
            }, "Додај")) return;
            await saved(response!);
        }

        /// <summary>
        /// Lists the subject's lessons in the host, ticked when the program holds them; saving the
        /// ticked lessons writes the program's next version, or reports it locked when it changed.
        /// </summary>
        internal Task ShowProgramAsync(XamlRoot root, LanguageX language, KindergartenService service, JObject subject, SubjectCurriculum program, CurriculumLesson[] lessons, Func<SubjectCurriculum, Task> updated, Panel host, Func<Task> locked)
        {
            host.Children.Clear();
            var boxes = lessons.Select(lesson => new CheckBox { Content = lesson.Title, Tag = lesson, IsChecked = program.Lessons.Any(held => held.Id == lesson.Id), IsEnabled = page.ServerCurriculum }).ToArray();
            foreach (var box in boxes) host.Children.Add(box);
            if (page.ServerCurriculum) page.ActionButton(host, "Зачувај", async () =>
            {
                SubjectCurriculum plan;
                try { plan = await page.WriteSubjectCurriculumAsync(program.SubjectId, program.Subject, program.Title, [.. boxes.Where(box => box.IsChecked == true).Select(box => (CurriculumLesson)box.Tag)], program, true); }
                catch (InvalidOperationException) { await locked(); return; }
                await updated(plan);
            });
            return Task.CompletedTask;
        }

        /// <summary>
        /// A new program of the subject, named by the user, holding the subject's active lessons.
        /// </summary>
        internal async Task NewSubjectProgramAsync(XamlRoot root, LanguageX language, KindergartenService service, JObject subject, CurriculumLesson[] lessons, Func<SubjectCurriculum, Task> created)
        {
            var form = new NativeForm(language);
            form.Text("title", "Назив", page.F(subject, "title"), true);
            SubjectCurriculum? plan = null;
            if (await page.EditAsync("Нова програма по предмет", form, async values =>
                plan = await page.WriteSubjectCurriculumAsync(Id(subject), page.F(subject, "title"), values.Value<string>("title")!, lessons, null)))
                await created(plan!);
        }

        /// <summary>
        /// Sends each proposed program write of a subject that is still listed.
        /// </summary>
        internal async Task MigrateLocalAsync(KindergartenService service, List<JObject> subjects, JObject[] proposed)
        {
            foreach (var write in proposed.Where(write => subjects.Any(subject => subject["id"]?.ToString() == write.Value<string>("subjectId"))))
                await service.PortalAsync(write.Value<string>("action")!, write);
        }

        /// <summary>
        /// Brings the newest program of each subject up to the subject's published lessons; a
        /// program already holding them is left as it is.
        /// </summary>
        internal async Task SyncFromPublishedLessonsAsync(XamlRoot root, LanguageX language, KindergartenService service, JObject[] subjects, Func<SubjectCurriculum[], Task> done)
        {
            var data = await page.ReadCurriculumAsync();
            var written = new List<SubjectCurriculum>();
            foreach (var subject in subjects)
            {
                var latest = data.Subjects.Where(plan => plan.SubjectId == Id(subject)).MaxBy(plan => plan.Version);
                if (latest is null) continue;
                var lessons = page.CurriculumLessons(await service.PortalAsync("get_subject_outline", new JObject { ["id"] = Id(subject) }));
                if (!lessons.SequenceEqual(latest.Lessons)) written.Add(await page.WriteSubjectCurriculumAsync(latest.SubjectId, latest.Subject, latest.Title, lessons, latest, true));
            }
            await done([.. written]);
        }

        /// <summary>
        /// Puts the chosen plan in the program in place of the plans of its subject.
        /// </summary>
        internal async Task EditProgramAsync(XamlRoot root, LanguageX language, KindergartenService service, JObject[] subjects, GroupCurriculum program, Func<GroupCurriculum, Task> done)
        {
            var data = await page.ReadCurriculumAsync();
            var form = new NativeForm(language);
            form.Choice("plan", "Програма по предмет", data.Subjects.Where(plan => subjects.Any(subject => Id(subject) == plan.SubjectId))
                .Select(plan => (plan.Id.ToString(), plan.Subject + " · " + VersionLabel(plan.Title, plan.Version))), "", true);
            if (!await page.EditAsync("Измени наставна програма", form, values =>
            {
                var plan = data.Subjects.Single(plan => plan.Id.ToString() == values.Value<string>("plan"));
                return page.SaveCurriculumPlansAsync(data, program, plan.SubjectId, [plan]);
            })) return;
            await done(program);
        }

        /// <summary>
        /// Adds a subject with its lessons to the program.
        /// </summary>
        internal Task AttachProgramAsync(XamlRoot root, LanguageX language, KindergartenService service, JObject[] subjects, IReadOnlyList<SubjectCurriculum> plans, GroupCurriculum program, Func<GroupCurriculum, Task> done) =>
            page.AddCurriculumSubjectAsync(new CenterCurriculumPreview { Subjects = [.. plans] }, program, subjects);

        /// <summary>
        /// Gives each subject of the program a new plan with the subject's published lessons and
        /// puts those plans in the program.
        /// </summary>
        internal async Task ImportLessonsAsync(XamlRoot root, LanguageX language, KindergartenService service, long[] subjectIds, GroupCurriculum program, Func<GroupCurriculum, Task> done)
        {
            var data = await page.ReadCurriculumAsync();
            var plans = new List<Guid>();
            foreach (var subjectId in subjectIds)
            {
                var prior = data.Subjects.Where(plan => plan.SubjectId == subjectId && program.Subjects.Contains(plan.Id)).MaxBy(plan => plan.Version);
                var lessons = page.CurriculumLessons(await service.PortalAsync("get_subject_outline", new JObject { ["id"] = subjectId }));
                plans.Add((await page.WriteSubjectCurriculumAsync(subjectId, prior?.Subject ?? "", prior?.Title ?? program.Title, lessons, prior)).Id);
            }
            await page.SaveCurriculumStructureAsync(program, subjectIds, [.. plans]);
            await done(program);
        }
    }
}
