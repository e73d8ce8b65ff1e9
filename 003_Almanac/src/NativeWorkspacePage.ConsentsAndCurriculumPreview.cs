/*
 * Builds the workspace views for a child's admission applications, guardian consents and
 * curriculum programs, each filled from service calls and redrawn by calling its own method again.
 * Views register themselves through RememberView or BeginList so they can be rebuilt. Consent
 * listing, creation and withdrawal share the lazily created _consents service and the _consentPage
 * counter, and both save paths reset that counter to zero before reloading. Curriculum screens use
 * ServerCurriculum to choose between server data and a locally read preview. Both curriculum
 * screens mount a root grid built by CreateCurriculumSurface and fill its columns with
 * AddCurriculumPanel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Lists admission applications for one child, one page at a time. The page counter lives in
    /// this method's closure, so each Load call redraws the cards and the paging row from scratch,
    /// and the paging buttons simply change the counter and call Load again.
    /// </summary>
    private async Task ShowChildApplicationsAsync(StackPanel detail, long childId, Func<Task> back)
    {
        detail.Children.Add(Text(AdmissionTitle("application"), 19));
        var cards = new FlowPanel { Spacing = 12 };
        var paging = new FlowPanel { Spacing = 8 };
        // Zero-based here, but the server receives page + 1, so page 0 asks for page 1.
        int page = 0;
        detail.Children.Add(cards);
        detail.Children.Add(paging);
        async Task Load()
        {
            // The remembered view calls the whole method rather than Load, so returning to this
            // view starts again with a page counter of 0.
            RememberView(() => ShowChildApplicationsAsync(detail, childId, back));
            // Both panels are emptied before the request is awaited, and Back is added first, so
            // it stays usable while a page loads.
            cards.Children.Clear();
            paging.Children.Clear();
            ActionButton(paging, "Назад", back);
            // Center mode reads through the lifecycle endpoint; otherwise the parent endpoint is
            // used and also gets the school profile id.
            var data = await (Center
                ? _service!.LifecycleAsync("admission_applications", new() { ["child"] = childId, ["page"] = page + 1 })
                : _service!.ParentAsync("admission_applications", new()
                {
                    ["profile"] = _navigation!.School.Internal_ID,
                    ["child"] = childId,
                    ["page"] = page + 1
                }));
            // Each card uses the organization as its title, followed by the mapped status, the
            // target group and the cleaned status text.
            foreach (var row in ((JArray)data["items"]!).OfType<JObject>()) cards.Children.Add(Card(F(row, "organization"), AdmissionState(row.Value<string>("status") ?? "") + " · " + F(row, "targetGroup") + '\n' + Clean(row.Value<string>("status"))));
            if (((JArray)data["items"]!).Count == 0) cards.Children.Add(Text(T("Нема барања."), 15));
            // Previous appears only past the first page, and Next only while the server reports
            // hasMore.
            if (page > 0) ActionButton(paging, "Претходна", async () => { page--; await Load(); });
            if (data.Value<bool>("hasMore")) ActionButton(paging, "Следна", async () => { page++; await Load(); });
        }
        await Load();
    }
    /// <summary>
    /// Maps a consent state code to its label; any code not listed gets the unknown-status label.
    /// </summary>
    private static string ConsentStatus(string state) => state switch
    {
        "active" => "Важечка",
        "scheduled" => "Идна важност",
        "expired" => "Истечена",
        "withdrawn" => "Повлечена",
        _ => "Непознат статус"
    };

    /// <summary>
    /// Lists guardian consents for the current _consentPage into _records, adding actions to
    /// create, withdraw, view history and page. Non-admins get a DesktopAccessException instead of
    /// an empty list.
    /// </summary>
    private async Task ConsentsAsync()
    {
        if (!Admin) throw new DesktopAccessException();
        BeginList(ConsentsAsync);
        // Created once and then reused for later pages and reloads.
        _consents ??= new ConsentService(_navigation!.User, _navigation.School);
        _records.Children.Add(Text(T("Старите записи не се автоматски важечки согласности. Оригиналите и правната основа се проверуваат одделно."), 15));
        var data = await _consents.ReadAsync(_consentPage);
        // If the page was disposed during the read, the consent service's cached data is
        // invalidated and nothing is drawn.
        if (_disposed) { _consents.Invalidate(); return; }
        // Creating a consent needs both the server's canWrite flag and local write access to
        // guardianship data; either check alone is not enough.
        if (data.Value<bool>("canWrite") && SensitiveDataAccess.Allows(_navigation!.School.Role, "guardianship", SensitiveDataAccess.Operation.Write))
            ActionButton(_tools, "Нова согласност", () => NewConsentAsync(data));
        foreach (var row in ((JArray)data["items"]!).OfType<JObject>())
        {
            var item = Card($"{row["childName"]} (#{row["childId"]}) · {row["guardianName"]} (#{row["guardianId"]})",
                T(ConsentStatus(row.Value<string>("status")!)) + " · " + T("Ревизија") + " " + row["revision"]);
            ConsentDetails(item, row);
            // Withdrawal is offered under the same two write checks, and only when the row's
            // withdrawnAt text is empty.
            if (data.Value<bool>("canWrite") && row.Value<string>("withdrawnAt") == ""
                && SensitiveDataAccess.Allows(_navigation!.School.Role, "guardianship", SensitiveDataAccess.Operation.Write))
            ActionButton(item, "Повлечи согласност", async () =>
            {
                var form = new NativeForm(_language, null);
                // The withdrawal date defaults to today, in wire format.
                form.Date("withdrawnOn", "Датум на повлекување", AlmanacValues.WireDate(AlmanacValues.Today), true, false);
                form.Text("withdrawalBasis", "Основ и документ", "", true, true, false);
                (form.Inputs["withdrawalBasis"] as TextBox)!.MaxLength = 2000;
                form.Text("withdrawalReference", "Референца / SHA-256 до документот", "", false, false, false);
                // After a successful save, the list goes back to the first page and is rebuilt, so
                // the withdrawn row shows its new state.
                if (await EditAsync("Повлечи согласност", form,
                    async values => await _consents!.ChangeAsync("withdraw", row, values),
                    "Зачувај", false))
                { _consentPage = 0; await ConsentsAsync(); }
            });
            ActionButton(item, "Историја", () => ConsentHistoryAsync(row));
        }
        // Paging mirrors the application list: Previous only past page 0, Next only while hasMore
        // is set; both reload the whole view.
        if (((JArray)data["items"]!).Count == 0) _records.Children.Add(Text(T("Нема записи."), 15));
        if (_consentPage > 0) ActionButton(_tools, "Претходна", async () => { _consentPage--; await ConsentsAsync(); });
        if (data.Value<bool>("hasMore")) ActionButton(_tools, "Следна", async () => { _consentPage++; await ConsentsAsync(); });
    }

    /// <summary>
    /// Appends one text line for each consent field that has a non-empty value, in the fixed order
    /// of the table below. List cards and history entries both call this method, so they show the
    /// same fields.
    /// </summary>
    private void ConsentDetails(Panel panel, JObject row)
    {
        foreach (var (name, label) in new[]
        {
            ("purpose", "Цел на согласноста"), ("scope", "Опфат на согласноста"), ("basis", "Основ / документ"),
            ("validFrom", "Важи од"), ("validTo", "Важи до"), ("signedOn", "Датум на потпис"),
            ("originalReference", "Референца на оригиналот"), ("originalSha256", "SHA-256 на оригиналот"),
            ("withdrawnAt", "Повлечена на"), ("withdrawalBasis", "Основ и документ за повлекување")
        })
        {
            var value = row.Value<string>(name);
            if (!string.IsNullOrEmpty(value)) panel.Children.Add(Text(T(label) + ": " + value, 15));
        }
    }

    /// <summary>
    /// Builds the new-consent form: a searchable, paged picker of child–guardian pairs, plus
    /// purpose, scope, basis, validity dates and evidence of the signed original. On save it posts
    /// an upsert and reloads the consent list from its first page.
    /// </summary>
    private async Task NewConsentAsync(JObject page)
    {
        var form = new NativeForm(_language, null);
        var search = new TextBox { Header = T("Пребарај дете или старател"), MaxLength = 160 };
        form.Children.Add(search);
        form.Choice("pair", "Дете и потписник", [], "", true);
        var choices = new JArray();
        // Zero-based option page; it is sent to the server as page + 1.
        int optionPage = 0;
        var previous = new Button { Content = T("Претходна") };
        var next = new Button { Content = T("Следна") };
        async Task<JArray> Options()
        {
            var body = new JObject { ["page"] = optionPage + 1 };
            // The search term is sent only when its trimmed text is not empty.
            if (search.Text.Trim() is { Length: > 0 } term) body["q"] = term;
            var data = await (Center ? _service!.ActiveService.AdministrationAsync("active_guardian_relations", body)
                : _service!.ParentAsync("active_guardian_relations", body));
            var options = (JArray)data["options"]!;
            // The search header follows the scope the server reports. A neutral scope wins first,
            // then the father count (exactly one, or more than one), then mothers, and otherwise
            // the generic label. For example, fathers = 2 gives the
            // child/father/mother/other-guardian prompt whatever the mother count is.
            if (data.Value<bool>("neutralScope")) search.Header = T("Пребарај дете");
            else if (data.Value<int>("fathers") == 1) search.Header = T("Пребарај дете или татко");
            else if (data.Value<int>("fathers") > 1) search.Header = T("Пребарај дете, татко, мајка или друг старател");
            else if (data.Value<int>("mothers") > 0) search.Header = T("Пребарај дете или мајка");
            else search.Header = T("Пребарај дете или старател");
            // Previous is enabled only past the first page, and Next only while the server reports
            // more options.
            previous.IsEnabled = optionPage > 0;
            next.IsEnabled = data.Value<bool>("hasMore");
            // Turns a key into a display label by translating it, cleaning it and showing
            // underscores as spaces.
            string Choice(string name) => Clean(T(name)).Replace("_", " ", StringComparison.Ordinal);
            // Joins the server's groups into "label (name, name)" entries separated by commas.
            // When there are no groups, the header falls back to the default pair label.
            var groups = string.Join(", ", ((JArray)data["groups"]!).OfType<JObject>().Select(entry =>
                $"{entry.Value<string>("label") ?? string.Empty} ({string.Join(", ", ((JArray)entry["names"]!).Select(name => Choice((string)name!)).ToArray())})"));
            // The pair picker exists from the start; each page of options relabels and refills it.
            ((ComboBox)form.Inputs["pair"]).Header = T(groups is { Length: > 0 } ? groups : "Дете и потписник") + " *";
            // Each option value packs relation, source, tie, child and guardian into five
            // colon-separated fields. The save handler splits this value and reads fields 0 and 2,
            // so the order must not change.
            form.SetChoices("pair",
                options.OfType<JObject>().Select(entry => new ValueTuple<string, string>(
                    $"{entry["relation"]}:{entry["source"]}:{entry["tie"]}:{entry["child"]}:{entry["guardian"]}",
                    entry.Value<string>("organization") + " · " +
                    Choice("child_guardian_" + entry.Value<string>("role") + '_' + entry.Value<string>("source")) + " · " +
                    Choice(entry.Value<string>("durableTie")!) + " · " +
                    F(entry, "childName") + " (#" + entry["child"] + ") · " +
                    F(entry, "guardianName") + " (#" + entry["guardian"] + ")")).ToArray());
            return options;
        }
        async Task LoadOptions()
        {
            // Choices are replaced only when the load succeeds; a failure is reported through
            // Error.
            try { choices = await Options(); } catch (Exception error) { Error(error); }
        }
        ActionButton(form, "Пребарај", async () =>
        {
            // A new search restarts from the first page.
            optionPage = 0;
            await Run(LoadOptions, false);
        });
        previous.Click += async (_, _) =>
        {
            // Steps the option page and reloads; Options switches Previous off at page 0 and Next
            // off when there are no more pages.
            optionPage--;
            await Run(LoadOptions, false);
        };
        next.Click += async (_, _) =>
        {
            optionPage++;
            await Run(LoadOptions, false);
        };
        var options = new FlowPanel { Spacing = 8 };
        options.Children.Add(previous);
        options.Children.Add(next);
        form.Children.Add(options);
        form.Text("purpose", "Цел на согласноста", "", true, true, false);
        (form.Inputs["purpose"] as TextBox)!.MaxLength = 1000;
        form.Text("scope", "Опфат на согласноста", "", true, true, false);
        (form.Inputs["scope"] as TextBox)!.MaxLength = 2000;
        form.Text("basis", "Основ / документ", "", true, true, false);
        (form.Inputs["basis"] as TextBox)!.MaxLength = 2000;
        // Valid-from defaults to the date field of the consent page that opened this form.
        form.Date("validFrom", "Важи од", page.Value<string>("date"), true, false);
        form.Date("validTo", "Важи до", "", true, false);
        form.Date("signedOn", "Датум на потпис", "", true, false);
        form.Text("originalReference", "Референца на оригиналот", "", true, false, false);
        (form.Inputs["originalReference"] as TextBox)!.MaxLength = 1000;
        form.Text("originalSha256", "SHA-256 на оригиналот", "", true, false, true);
        // Picking the original goes through a NewConsentScope bound to this page and this form.
        ActionButton(form, "Избери оригинал за отпечаток", async () => await new NewConsentScope { page = this, form = form }.PickOriginalAsync());
        form.Children.Add(Text(T("Датотеката не се прикачува. Внесете архивска референца до зачуваниот потпишан оригинал."), 15));
        form.Check("originalConfirmed", "Го проверив потпишаниот оригинал и потписникот", false);
        // The first page of pairs is loaded before the dialog opens.
        await LoadOptions();
        if (await EditAsync("Нова согласност", form, async values =>
        {
            // The picker value must split into exactly five parts, or a FormatException stops the
            // save. For example, "12:s:T:5:9" gives relation 12 and durableTie "T".
            var selected = Clean(RequiredValue(values, "pair")).Split(':');
            if (selected.Length != 5) throw new FormatException("Парот е невалиден.");
            var body = new JObject
            {
                ["relation"] = long.Parse(selected[0]),
                ["durableTie"] = selected[2],
                ["purpose"] = RequiredValue(values, "purpose"),
                ["scope"] = RequiredValue(values, "scope"),
                ["basis"] = RequiredValue(values, "basis"),
                ["validFrom"] = RequiredValue(values, "validFrom"),
                ["validTo"] = NullableValue(values, "validTo", ""),
                ["signedOn"] = NullableValue(values, "signedOn", ""),
                ["originalReference"] = RequiredValue(values, "originalReference"),
                ["originalSha256"] = RequiredValue(values, "originalSha256"),
                ["originalConfirmed"] = true
            };
            // Center mode posts through the business endpoint, otherwise through the parent
            // endpoint. If the dialog reports success, the consent list reloads from page 0.
            await (Center ? _service!.ActiveService.BusinessAsync("upsert_child_guardian_consent", body)
                : _service!.ParentAsync("upsert_child_guardian_consent", body));
        }, "Зачувај", false, 360))
        { _consentPage = 0; await ConsentsAsync(); }
    }

    /// <summary>
    /// Shows one consent's revision history in a read-only dialog. The first page loads before the
    /// dialog opens, and each click on Next appends the following page to the same list.
    /// </summary>
    private async Task ConsentHistoryAsync(JObject row)
    {
        var content = new StackPanel { Spacing = 14 };
        var entries = new StackPanel { Spacing = 12 };
        var more = new Button { Content = T("Следна") };
        var error = new InfoBar { IsClosable = true };
        // Zero-based, and sent to the server as page + 1.
        int page = 0;
        content.Children.Add(error);
        content.Children.Add(entries);
        content.Children.Add(more);
        // The button is disabled while a page loads; on failure the counter steps back and the
        // button is re-enabled, so a retry asks for the same page.
        more.Click += async (_, _) =>
        {
            try
            {
                more.IsEnabled = false;
                page++;
                await Load();
            }
            catch (Exception exception) { page--; Error(error, exception); more.IsEnabled = true; }
        };
        async Task Load()
        {
            var data = await (Center ? _service!.ActiveService.AdministrationAsync("child_guardian_consent_history", new()
            { ["consent"] = row["id"]!, ["page"] = page + 1 })
                : _service!.ParentAsync("child_guardian_consent_history", new()
                { ["profile"] = _navigation!.School.Internal_ID, ["consent"] = row["id"]!, ["page"] = page + 1 }));
            // The raw response is passed through EvidenceHistory.Page for the consents kind before
            // its items are read.
            data = EvidenceHistory.Page(data, "consents");
            foreach (var item in ((JArray)data["items"]!).OfType<JObject>())
            {
                var panel = new StackPanel { Spacing = 4 };
                panel.Children.Add(Text($"#{item["revision"]}"));
                // Each revision goes into a card-styled border, headed by its revision number and
                // followed by the same field lines the list cards use.
                entries.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(18), Child = panel });
                ConsentDetails(panel, item);
            }
            if (((JArray)data["items"]!).Count == 0) entries.Children.Add(Text(T("Нема историски записи.")));
            // Next stays enabled only while more pages exist; after a successful click, this line
            // is also what re-enables it.
            more.IsEnabled = data.Value<bool>("hasMore");
        }
        // This first load is outside the click handler's catch, so an error here leaves the method
        // before the dialog is shown.
        await Load();
        await ShowReadOnlyDialogAsync("Историја", content);
    }

    /// <summary>
    /// True when the profile's contract advertises centerCurriculumVersion; it chooses server
    /// curriculum data over the locally read preview.
    /// </summary>
    private bool ServerCurriculum => AlmanacContract.Supports(_profile, "centerCurriculumVersion");

    /// <summary>
    /// A server read returns a pair whose second item is the preview; the first item is dropped
    /// here.
    /// </summary>
    private async Task<CenterCurriculumPreview> ReadCurriculumAsync() => ServerCurriculum
        ? (await CenterCurriculumPreview.ReadServerAsync(_navigation!, _service!)).Item2
        : CenterCurriculumPreview.Read(_service!.SelectionScope);

    /// <summary>
    /// Shows the programs for the current subject beside its lessons. It loads the subject's lesson
    /// page and the curriculum data, keeps only the newest version of each program series, and lets
    /// the user open a program, import lessons into it or create a new one.
    /// </summary>
    private async Task SubjectCurriculumAsync()
    {
        RememberView(SubjectCurriculumAsync);
        long subjectId = _navigation!.SubjectId;
        var page = await _service!.PortalAsync("center_lesson_page",
            new JObject { ["subjectId"] = subjectId });
        var subject = page["subject"] as JObject;
        string subjectTitle = F(subject, "title");
        var lessons = CurriculumLessons(page);
        var data = await ReadCurriculumAsync();
        // Groups the subject's programs by series and keeps the highest version of each, sorted by
        // title. For example, a series with versions 1 and 3 shows only version 3.
        var programs = data.Subjects.Where(p => p.SubjectId == subjectId).GroupBy(p => p.Series)
            .Select(series => series.MaxBy(p => p.Version)!).OrderBy(p => p.Title).ToArray();
        var columns = CreateCurriculumSurface(T(SubjectProgramLabel) + " · " + subjectTitle, SubjectCurriculumAsync);
        var (programPanel, programActions) = AddCurriculumPanel(columns, SubjectProgramLabel);
        var (lessonPanel, lessonActions) = AddCurriculumPanel(columns, "Лекции");
        var list = new ListView();
        foreach (var program in programs)
            list.Items.Add(new TextBlock { Text = VersionLabel(program.Title, program.Version) });
        programPanel.Children.Add(list);
        // Rebuilds the lesson context menu and opens the editor for the program at the given list
        // index; an index outside the list yields no program.
        void ShowProgram(int selected)
        {
            // Does nothing once the curriculum surface has been replaced or is not yet in the
            // visual tree.
            if (_curriculumSurface is not { XamlRoot: not null }) return;
            // The unsigned cast folds negative indexes into the range check: -1 becomes a very
            // large value and fails the comparison.
            var program = (uint)selected < (uint)programs.Length ? programs[selected] : null;
            var ready = Array.Empty<SubjectCurriculumLesson>();
            // Only admission versions that pass ActiveCurriculumRecord contribute lessons; their
            // curriculum entries are concatenated in order, so duplicates across versions are
            // kept.
            foreach (var version in (subject.Value<object>("admissions") as IEnumerable<object?>
                    ?? Array.Empty<object?>()).Cast<JObject>().Where(ActiveCurriculumRecord))
            {
                var curriculum = version.Value<object>("curriculum") as IEnumerable<object?> ?? Array.Empty<object?>();
                ready = ready.Concat(curriculum.Cast<JObject>().Select(lesson => new SubjectCurriculumLesson
                { Title = lesson.Value<string>("title") ?? "", Description = lesson.Value<string>("description") ?? "" })).ToArray();
            }
            // The context menu imports one lesson into the selected program, sending the program
            // id with its current version as expectedVersion. It does nothing when there is no
            // program or no selection.
            list.ContextFlyout = CenterCurriculumEditor.ContextMenu(_language!, ready, lesson =>
                program == null || list.SelectedIndex < 0 ? Task.CompletedTask
                    : CenterCurriculumEditor.ImportSubjectLessonsAsync(
                        XamlRoot, _language!, (_, edited) => Task.FromResult(new JObject
                        {
                            ["programId"] = program.Id.ToString(),
                            ["expectedVersion"] = program.Version.ToString(),
                            ["title"] = edited.Title,
                            ["lessons"] = new JArray([lesson])
                        }), response =>
                        {
                            // A response without a program object gives an empty title.
                            var data = response["program"] as JObject ?? new();
                            var title = data.Value<string>("title") ?? "";
                            int version = Number(data, "version");
                            programs[list.SelectedIndex] = program with { Title = title, Version = version };
                            list.Items[list.SelectedIndex] = new TextBlock { Text = VersionLabel(title, version) };
                            // Setting the selection to -1 and back makes SelectionChanged fire, so
                            // ShowProgram runs again for the refreshed entry.
                            list.SelectedIndex = -1;
                            list.SelectedIndex = selected;
                            IdentitySaved();
                            return Task.CompletedTask;
                        }));
            // The editor is started without being awaited. Its save callback updates the cached
            // entry and its label and then reloads this view; its lock callback reports that the
            // program is locked and reloads.
            if (program != null) _ = CenterCurriculumEditor.ShowProgramAsync(
                XamlRoot, _language!, _service!, subject!, programs[list.SelectedIndex], lessons, async updated =>
            {
                programs[list.SelectedIndex] = updated;
                list.Items[list.SelectedIndex] = new TextBlock { Text = VersionLabel(updated.Title, updated.Version) };
                list.SelectedIndex = -1;
                list.SelectedIndex = selected;
                await SubjectCurriculumAsync();
            }, lessonPanel, () =>
            {
                _consents?.Invalidate();
                Error(new InvalidOperationException(
                    T("Наставната програма е заклучена.")));
                return SubjectCurriculumAsync();
            });
        }
        list.SelectionChanged += (_, _) => ShowProgram(list.SelectedIndex);
        // The create button is always shown, but it is enabled only when the subject was loaded
        // and passes ActiveCurriculumRecord.
        CurriculumIconButton(programActions, "Нова програма по предмет", "\uE710",
            () => CenterCurriculumEditor.NewSubjectProgramAsync(XamlRoot, _language!, _service!, subject!, lessons,
                _ => Run(SubjectCurriculumAsync, false)))
            .IsEnabled = subject != null && ActiveCurriculumRecord(subject);
        // Setting the selection triggers ShowProgram. The default program is preselected, or the
        // first one when the default is not in the list; with no programs, ShowProgram(-1) still
        // installs the context menu.
        if (programs.Length > 0)
        {
            list.SelectedIndex = Math.Max(0, Array.FindIndex(programs, p => p.Id == data.Default));
        }
        else ShowProgram(-1);
    }
    /// <summary>
    /// Center admin view with three columns: programs, the subjects of the selected program, and
    /// the actions for that program. Data comes from the server snapshot when it is supported, and
    /// otherwise from the local preview with snapshot 0.
    /// </summary>
    private async Task CurriculumPreviewAsync()
    {
        if (!Center || !Admin) return;
        RememberView(CurriculumPreviewAsync);
        var (snapshot, data) = ServerCurriculum
            ? await CenterCurriculumPreview.ReadServerAsync(_navigation!, _service!)
            : (0, CenterCurriculumPreview.Read(_service!.SelectionScope));
        // Only subjects that pass ActiveCurriculumRecord are handed to the editors below.
        var subjects = (await AllAsync("ec_subjects", "")).Where(ActiveCurriculumRecord).ToArray();
        var columns = CreateCurriculumSurface(T("Наставни програми"), CurriculumPreviewAsync);
        var (sourcePanel, sourceActions) = AddCurriculumPanel(columns, "Наставни програми");
        var (subjectsPanel, _) = AddCurriculumPanel(columns, "Предмети");
        var (programsPanel, programActions) = AddCurriculumPanel(columns, SubjectProgramLabel);
        CurriculumIconButton(sourceActions, "Нова наставна програма", "\uE710", CreateCurriculumAsync);
        // With server support but snapshot 0, locally stored programs can be migrated; the button
        // appears only when local data has subjects or programs.
        if (ServerCurriculum && snapshot == 0)
        {
            var local = CenterCurriculumPreview.Read(_service!.SelectionScope);
            if (local.Subjects.Count > 0 || local.Programs.Count > 0)
            ActionButton(sourcePanel, "Пренеси локални наставни програми", async () =>
            {
                var subjects = await AllAsync("ec_subjects");
                var existing = await AllAsync("ec_curriculum_programs");
                var proposed = local.Subjects.Select(p => new JObject
                {
                    ["action"] = "create_program",
                    ["subjectId"] = p.SubjectId.ToString(), ["title"] = p.Title, ["description"] = p.Description
                }).Concat(local.Programs.Select(p =>
                {
                    // A local program becomes an update only when exactly one server program has
                    // its series as id. Zero or several matches produce a create with programId
                    // and expectedVersion set to "0".
                    var targets = existing.Where(record => record.Value<string>("id") == p.Series.ToString()).ToList();
                    return new JObject
                    {
                        ["action"] = targets.Count == 1 ? "update_program" : "create_program",
                        ["subjectId"] = targets.Count == 1 ? targets[0].Value<long>("subject").ToString() : p.Series.ToString(),
                        ["programId"] = targets.Count == 1 ? targets[0].Value<long>("id").ToString() : "0",
                        ["expectedVersion"] = targets.Count == 1 ? targets[0].Value<long>("version").ToString() : "0",
                        ["title"] = p.Title, ["description"] = p.Description
                    };
                })).ToArray();
                // After the migration, the identity is marked saved and the view is rebuilt from
                // server data.
                await CenterCurriculumEditor.MigrateLocalAsync(_service, subjects, proposed);
                IdentitySaved();
                await CurriculumPreviewAsync();
            });
        }
        var list = new ListView();
        // Sorted by title, with the newest version first among equal titles.
        var programs = data.Programs.OrderBy(p => p.Title).ThenByDescending(p => p.Version).ToArray();
        foreach (var program in programs)
        {
            list.Items.Add(CurriculumRow(VersionLabel(program.Title, program.Version),
                "Избриши наставна програма", () => ConfirmCurriculumRemovalAsync(
                    "Избриши наставна програма", program.Title,
                    () => DeleteCurriculumAsync(program))));
        }
        sourcePanel.Children.Add(list);
        list.SelectionChanged += async (_, _) =>
        {
            if (_curriculumSurface is not { XamlRoot: not null }) return;
            int selected = list.SelectedIndex;
            // The unsigned compare rejects -1 as well as any index past the end.
            if ((uint)selected >= (uint)programs.Length) return;
            var selectedProgram = programs[selected];
            var lessonsList = new ListView();
            // Lists the titles of the selected program's subjects, looked up in data.Subjects and
            // sorted in current-culture order.
            foreach (var title in CurriculumSubjects(data, programs[selected])
                .Select(id => data.Subjects.FirstOrDefault(p => p.SubjectId == id))
                .Choose(p => p?.Title).OrderBy(title => title, StringComparer.CurrentCulture))
                lessonsList.Items.Add(CurriculumRow(title, null, null));
            subjectsPanel.Children.Clear();
            subjectsPanel.Children.Add(lessonsList);
            // Programs without a series only allow review instead of an update from lessons.
            ActionButton(subjectsPanel, selectedProgram.Series != Guid.Empty
                ? "Ажурирај наставни програми од лекции" : "Прегледај наставни програми",
                () => CenterCurriculumEditor.SyncFromPublishedLessonsAsync(XamlRoot, _language!, _service!, subjects,
                    _ => Run(CurriculumPreviewAsync, false)));
            // Action buttons are cleared and rebuilt for each selection so they capture the
            // current program; edit and attach actions exist only with server curriculum.
            programActions.Children.Clear();
            if (ServerCurriculum)
            {
                CurriculumIconButton(programActions, "Измени наставна програма", "",
                    () => CenterCurriculumEditor.EditProgramAsync(XamlRoot, _language!, _service!, subjects,
                        selectedProgram, _ => Run(CurriculumPreviewAsync, false)));
                CurriculumIconButton(programActions, "Прикачи наставна програма од предмет", "",
                    () => CenterCurriculumEditor.AttachProgramAsync(XamlRoot, _language!, _service!, subjects,
                        data.Subjects.ToArray().AsReadOnly(), selectedProgram,
                        _ => Run(CurriculumPreviewAsync, false)));
                // Importing from lesson publications is offered only for programs that have a
                // series.
                if (selectedProgram.Series != Guid.Empty)
                    ActionButton(programActions, "Обнови од објавки за лекции",
                        () => CenterCurriculumEditor.ImportLessonsAsync(XamlRoot, _language!, _service!,
                            CurriculumSubjects(data, selectedProgram), selectedProgram,
                            _ => Run(CurriculumPreviewAsync, false)));
            }
        };
        // Preselects the default program, or the first one when the default is absent, which fills
        // the other columns.
        if (programs.Length > 0) list.SelectedIndex =
            Math.Max(0, Array.FindIndex(programs, p => p.Id == data.Default));
    }
    /// <summary>
    /// Builds a list row with the title trimmed in a star-width column. A 28-pixel borderless
    /// remove button goes in the second column, but only when both a label and an action are given.
    /// </summary>
    private ListViewItem CurriculumRow(string title, string? removeLabel, Func<Task>? removeAction)
    {
        var grid = new Grid { ColumnSpacing = 8 };
        grid.ColumnDefinitions.Add(new() { Width = new(1, GridUnitType.Star) });
        grid.ColumnDefinitions.Add(new() { Width = new(28) });
        grid.Children.Add(new TextBlock { Text = title, VerticalAlignment = VerticalAlignment.Center, TextTrimming = TextTrimming.CharacterEllipsis });
        if (removeLabel != null && removeAction != null)
        {
            var remove = CurriculumIconButton(grid, removeLabel, "\uE74D", removeAction);
            remove.Width = remove.Height = 28;
            remove.Background = new SolidColorBrush(Colors.Transparent);
            remove.BorderThickness = new(0);
            Grid.SetColumn(remove, 1);
        }
        return new ListViewItem { Content = grid, HorizontalContentAlignment = HorizontalAlignment.Stretch, MinHeight = 36 };
    }
    /// <summary>
    /// Asks for confirmation while showing the title. The preview view is reloaded only when the
    /// dialog reports success.
    /// </summary>
    private async Task ConfirmCurriculumRemovalAsync(string label, string title, Func<Task> remove)
    {
        var form = new NativeForm(_language, null);
        form.Children.Add(Text(title, 15));
        if (await EditAsync(label, form, _ => remove(), "Отстрани", false, 360))
            await Run(CurriculumPreviewAsync, false);
    }
    /// <summary>
    /// Removes a program inside CenterCurriculumPreview.UpdateAsync. It throws before removal if
    /// the program no longer exists, if its subject lists differ from the copy the user saw, or if
    /// any group assignment still uses it.
    /// </summary>
    private async Task DeleteCurriculumAsync(GroupCurriculum prior)
    {
        await CenterCurriculumPreview.UpdateAsync(_navigation!, _service!, data =>
        {
            var current = data.Programs.SingleOrDefault(p => p.Id == prior.Id)
                ?? throw new InvalidOperationException(T("Програмата е сменета. Отвори ја формата повторно."));
            if (!current.Subjects.SequenceEqual(prior.Subjects)
                || !CurriculumSubjects(data, current).SequenceEqual(CurriculumSubjects(data, prior)))
                throw new InvalidOperationException(T("Програмата е сменета. Отвори ја формата повторно."));
            if (data.Assignments.Any(a => a.ProgramId == current.Id))
                throw new InvalidOperationException(T("Програмата е доделена на група."));
            data.Programs.Remove(current);
        });
    }
    /// <summary>
    /// Builds the curriculum root grid with a header, a read-only note, the shared status element
    /// and a column grid. It replaces any earlier surface, hides the workspace scroller and returns
    /// the column grid for the panels.
    /// </summary>
    private Grid CreateCurriculumSurface(string titleText, Func<Task> back)
    {
        var root = new Grid
        {
            Padding = new(16), RowSpacing = 8, IsHitTestVisible = !_busy
        };
        root.RowDefinitions.Add(new() { Height = GridLength.Auto });
        root.RowDefinitions.Add(new() { Height = GridLength.Auto });
        root.RowDefinitions.Add(new() { Height = new(1, GridUnitType.Star) });
        var header = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 10 };
        CurriculumIconButton(header, "Назад", "\uE72B", back);
        var title = Text(titleText, 24);
        title.VerticalAlignment = VerticalAlignment.Center;
        header.Children.Add(title);
        root.Children.Add(header);
        var preview = Text(T("Локалните наставни програми се достапни само за читање."), 15);
        // The read-only note is hidden when server curriculum is available.
        if (ServerCurriculum) preview.Visibility = Visibility.Collapsed;
        Grid.SetRow(preview, 1);
        root.Children.Add(preview);
        var columns = new Grid { ColumnSpacing = 10 };
        // Inserting an auto row at index 2 pushes the star row to index 3, so status sits in row 2
        // and the columns take the remaining space in row 3.
        root.RowDefinitions.Insert(2, new() { Height = GridLength.Auto });
        Grid.SetRow(columns, 3);
        root.Children.Add(columns);
        // Any earlier curriculum surface is removed before the new one is added.
        RemoveCurriculumSurface();
        // _status must be detached from the body first, because a XAML element can have only one
        // parent.
        _body.Children.Remove(_status);
        Grid.SetRow(_status, 2);
        root.Children.Add(_status);
        _workspaceScroll.Visibility = Visibility.Collapsed;
        _curriculumSurface = root;
        _workspaceRoot.Children.Add(root);
        return columns;
    }
}
