/*
 * Builds a child's dossier view, with a section menu on the left and the chosen section's content
 * on the right, plus two dialog helpers. ShowChildDossierById checks the role, finds the child
 * record, keeps only the sections whose module the profile defines and whose parent is reachable,
 * and then loads one section at a time through detailSection. Each load takes the page generation
 * and a load number, so an older, slower load drops its result once the page or the selection
 * moves on. Edits, refreshes and nested panels redraw by calling ShowChildDossierById again with
 * the current section tag. The dialog helpers keep _dialogs counted while a dialog is open.
 */
using System.Net.Http.Headers;
using System.Runtime.CompilerServices;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
#nullable enable
#pragma warning disable CS0162

namespace Almanac;
public sealed partial class NativeWorkspacePage
{
    /// <summary>
    /// Rebuilds _records and _tools from scratch on every call, and selected names the menu tag to
    /// reopen, falling back to the first item when it matches none.
    /// </summary>
    private async Task ShowChildDossierById(string module, long childId, Func<Task>? backToList, string? selected = null)
    {
        if (!SensitiveDataAccess.CanOpenModule(_navigation.School.Role, module))
            throw new DesktopAccessException();
        _dossierGeneration++;
        // SingleOrDefault throws if two rows carry the same id, and that exception is not caught
        // here.
        var child = (await AllAsync(module)).SingleOrDefault(item => item.Value<long>("id") == childId);
        // Archived rows are searched only when the page was opened for this very child, so other
        // archived children stay unreachable and end in DesktopAccessException.
        if (child is null && _navigation.ChildId == childId)
            child = (await _service.ReadAllAsync(module, "", "archived")).SingleOrDefault(item => item.Value<long>("id") == childId);
        if (child is null) throw new DesktopAccessException();
        // ToDictionary throws on a repeated or missing module key in the profile.
        var definitions = Items(_profile, "modules").OfType<JObject>().ToDictionary(definition => definition.Value<string>("key")!);
        // Order matters: a section counts only if its Parent is the child module or a section
        // accepted earlier in the array. For example, if the profile lacks ec_enrollments, then
        // ec_groups, ec_programs, ec_bookings and ec_progress are dropped, and ec_terms and
        // ec_attendance go with ec_bookings.
        var sections = module == "ec_children"
            ? new[]
            {
                new ChildSection("ec_guardians", module, "child_id", "Родители / старатели", "\uE716"),
                new ChildSection("ec_enrollments", module, "child_id", "Запишувања", "\uE8A5"),
                new ChildSection("ec_groups", "ec_enrollments", "group_id", "Групи", "\uE902", Shared: true),
                new ChildSection("ec_programs", "ec_enrollments", "program_id", "Програми", "\uE8F1", Shared: true),
                new ChildSection("ec_bookings", "ec_enrollments", "enrollment_id", "Избрани термини за деца", "\uE787"),
                new ChildSection("ec_terms", "ec_bookings", "term_id", "Термини / часови", "\uE787", Shared: true),
                new ChildSection("ec_attendance", "ec_bookings", "booking_id", "Присуство по термин", "\uE9D5"),
                new ChildSection("ec_progress", "ec_enrollments", "enrollment_id", "Напредок по предмет", "\uE9D2")
            }
            : new[]
            {
                new ChildSection("guardians", module, "child_id", "Родители / старатели", "\uE716"),
                new ChildSection("enrollments", module, "child_id", "Запишувања", "\uE8A5"),
                new ChildSection("groups", "enrollments", "group_id", "Групи", "\uE902", Shared: true),
                new ChildSection("attendance", module, "child_id", "Присуство и дневен престој", "\uE9D5"),
                new ChildSection("portfolios", module, "child_id", "Досие — развојно портфолио", "\uE8F1"),
                new ChildSection("development_assessments", module, "child_id", "Процена на развојните достигања", "\uE9D2"),
                new ChildSection("development_observations", "development_assessments", "assessment_id", "Развојни индикатори по процена", "\uE9D2"),
                new ChildSection("health", module, "child_id", "Здравствен и социјален профил", "\uE95E"),
                new ChildSection("consents", module, "child_id", "Согласности и документи", "\uE72E"),
                new ChildSection("charges", module, "child_id", "Задолжувања", "\uE8C7"),
                new ChildSection("payments", module, "child_id", "Уплати", "\uE8C7")
            };
        var visible = new Dictionary<string, ChildSection>();
        foreach (var section in sections)
            if (definitions.ContainsKey(section.Module) && (section.Parent == module || visible.ContainsKey(section.Parent)))
                visible.Add(section.Module, section);
        _records.Children.Clear(); _tools.Children.Clear();
        // Without a list to return to, the back button raises ChildDossierBackRequested and awaits
        // a completed task when nobody handles it.
        if (backToList is not null) ActionButton(_tools, "Назад", backToList);
        else { var back = new Button { Content = T("Назад") }; back.Click += async (_, _) => await (ChildDossierBackRequested?.Invoke() ?? Task.CompletedTask); _tools.Children.Add(back); }
        // Fixed 226-pixel menu column and a star-sized detail column; detailFrame stacks the
        // loading panel over the detail panel in the same cell.
        var split = new Grid { ColumnSpacing = 18 };
        split.ColumnDefinitions.Add(new() { Width = new(226) });
        split.ColumnDefinitions.Add(new() { Width = new(1, GridUnitType.Star) });
        var menu = new ListView { SelectionMode = ListViewSelectionMode.Single };
        AutomationProperties.SetName(menu, T("Досие на детето"));
        split.Children.Add(menu);
        var detail = new StackPanel { Spacing = 14 };
        var detailFrame = new Grid();
        Grid.SetColumn(detailFrame, 1);
        split.Children.Add(detailFrame);
        detailFrame.Children.Add(detail);
        var sectionRing = new ProgressRing { Width = 36, Height = 36, HorizontalAlignment = HorizontalAlignment.Center };
        var loadingText = Text("", 15); loadingText.TextAlignment = TextAlignment.Center; loadingText.IsTextSelectionEnabled = false;
        var sectionLoading = new StackPanel { Spacing = 10, Padding = new(16), HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center, Visibility = Visibility.Collapsed, Children = { sectionRing, loadingText } };
        detailFrame.Children.Add(sectionLoading);
        var identityHost = new ContentControl { HorizontalContentAlignment = HorizontalAlignment.Stretch };
        _records.Children.Add(identityHost);
        var portraits = new CenterChildPortraitService(_navigation, _service);
        var serverPortraits = module == "ec_children" && AlmanacContract.Supports(_profile, "centerChildPortraitVersion");
        // Draws the identity header now; without server portraits it also makes sure a large local
        // portrait exists, redrawing once the portrait changed. The redraw runs only while the
        // page is alive and still shows this child.
        void refreshPortrait()
        {
            try
            {
                ShowChildIdentity(identityHost, child, childId, portraits, module, serverPortraits, null!, null!);
                if (!serverPortraits)
                {
                    // The continuation runs on the thread pool, so the UI update is pushed back
                    // through DispatcherQueue.
                    _ = portraits.EnsureAsync(child, childId, ChildPortraitSize.Large).ContinueWith(result =>
                    {
                        if (result.IsCompletedSuccessfully && result.Result.Changed && _pageGeneration > 0 && _navigation.ChildId == childId)
                            DispatcherQueue.TryEnqueue(() => ShowChildIdentity(identityHost, child!, childId, portraits, module, serverPortraits, null!, null!));
                    }, TaskScheduler.Default);
                }
            }
            catch (ObjectDisposedException) { }
        };
        refreshPortrait();
        _records.Children.Add(split);
        void add(string key, string title, string glyph) => menu.Items.Add(new ListViewItem
        { Content = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, Children = { HomeGlyph(glyph), Text(title, 13) } }, Tag = key });
        // Overview is always added first, so menu.Items[0] is always a valid fallback for the
        // initial selection.
        add("overview", "Преглед", "\uE80F");
        foreach (var section in visible.Values) add(section.Module, section.Title, section.Glyph);
        // The documents entry needs the children module, the profile flag and the admission
        // contract version all together.
        if (module == "ec_children" && _profile.Value<bool>("canPrepareAdmissions") && AlmanacContract.Supports(_profile, "centerAdmissionVersion"))
            add("documents", "Документи на детето", "\uE8A5");
        if (Admin) add("history", "Историја на детето", "\uE81C");
        var initial = menu.Items.OfType<ListViewItem>().FirstOrDefault(item => (string)item.Tag == selected) ?? (ListViewItem)menu.Items[0];
        // The selection is set before the handler is attached, so it does not start a load; the
        // first load is awaited explicitly further down.
        menu.SelectedItem = initial;
        // Counts section loads; each load keeps its own number and compares it with this counter
        // to tell whether it is still the latest.
        var sectionLoads = 0;
        // Must be async void to match the event signature; detailSection catches its own
        // exceptions, so none escape here.
        async void changeSection(object s, SelectionChangedEventArgs e)
        {
            if (menu.SelectedItem is ListViewItem item) await detailSection((string)item.Tag);
        }
        menu.SelectionChanged += changeSection;
        // The section tables read the child's records through the links of this dossier's
        // sections.
        Task EnsureSectionPaths()
        {
            // Replaces _dossierPaths on each section load with this call's child, visible sections
            // and detail controls.
            _dossierPaths = new DossierPaths { page = this, module = module, childId = childId, backToList = backToList, child = child, visible = visible, detail = detail, loadingText = loadingText, sectionRing = sectionRing, sectionLoading = sectionLoading };
            return Task.CompletedTask;
        }
        // A record opens in its editor, or read-only when it is archived or calculated and
        // outside administration; a save redraws the dossier on the same section.
        async Task open(string recordModule, JObject row)
        {
            // Outside administration, and for archived or calculated rows, the record is only
            // shown in a read-only dialog built from its module definition.
            if (!Admin || row.Value<string>("state") is "archived" or "calculated") { await ShowReadOnlyDialogAsync("Досие на детето", ChildRecordFields(row, definitions[recordModule])); return; }
            // A non-null result from the editor means a save, so the whole dossier is rebuilt on
            // the section that was selected.
            if (await EditRecordAsync(recordModule, row) is not null) await ShowChildDossierById(module, childId, backToList, menu.SelectedItem is ListViewItem current ? (string)current.Tag : selected);
        }
        ActionButton(_tools, "Освежи", () => ShowChildDossierById(module, childId, backToList, menu.SelectedItem is ListViewItem current ? (string)current.Tag : selected));
        await detailSection((string)initial.Tag);
        // Fills the detail panel for one menu tag. The tags overview, documents and history are
        // pseudo-sections on the child module; any other tag must be a key of visible.
        async Task detailSection(string mode)
        {
            try
            {
                int generation = _pageGeneration;
                int load = ++sectionLoads;
                // Stale when the page was reloaded or a newer section load started; every await
                // below is followed by this check before touching the UI.
                bool current() => generation == _pageGeneration && load == sectionLoads;
                var loading = true;
                // Clears the detail panel and shows the spinner while the load is still running
                // and still current. It runs once right away and then every 120 ms.
                void loadingTick(object? _, object? __)
                {
                    if (!loading || !current()) return;
                    try { detail.Children.Clear(); sectionLoading.Visibility = Visibility.Visible; } catch (ObjectDisposedException) { }
                }
                var flicker = DispatcherQueue.CreateTimer();
                flicker.Interval = TimeSpan.FromMilliseconds(120); flicker.Tick += loadingTick; flicker.Start();
                loadingTick(null, null);
                try
                {
                    await EnsureSectionPaths();
                    AlmanacLog.Write("render", "child dossier section " + mode);
                    // The three pseudo-sections read the child module itself with no parent and
                    // the child_id column. An unknown tag makes visible[mode] throw
                    // KeyNotFoundException, which lands in the general catch.
                    ChildSection? section = mode == "overview" || mode == "documents" || mode == "history" ? null : visible[mode];
                    var sectionModule = mode == "overview" || mode == "documents" || mode == "history" ? module : section!.Module;
                    var sectionParent = mode == "overview" || mode == "documents" || mode == "history" ? "" : section!.Parent;
                    var sectionColumn = mode == "overview" || mode == "documents" || mode == "history" ? "child_id" : section!.Reference;
                    var definition = definitions.TryGetValue(sectionModule, out var value) ? value : null;
                    if (definition is null) throw new DesktopAccessException();
                    
                    detail.Children.Clear();
                    // Attendance is read straight from the service keyed by its reference column
                    // (booking_id); other sections go through AllAsync filtered by their parent
                    // module.
                    var records = sectionModule == "ec_attendance" ? await _service.ReadAllAsync(sectionModule, sectionParent, parentKey: sectionColumn) : await AllAsync(sectionModule, sectionParent);
                    if (!current()) return;
                    if (mode == "overview")
                    {
                        // Receives the record-opening callback and a callback that reloads the
                        // dossier from scratch.
                        var panel = new CenterChildDossier(_navigation, _service, child, module, CurrentLanguage(), open, () => _ = ShowChildDossierById(module, childId, backToList));
                        await panel.LoadAsync();
                        if (!current()) return;
                        detail.Children.Add(panel);
                    }
                    else if (mode == "documents")
                    {
                        var panel = CenterInscriptionWorkspace.CreatePrepareDocumentsPanel(_navigation, _service, CurrentLanguage(), child["id"]!.Value<long>(), child, detail, () => _ = ShowChildDossierById(module, childId, backToList));
                        if (generation != _pageGeneration) return;
                        detail.Children.Add(panel);
                    }
                    else if (mode == "history")
                    {
                        // Checked again here because selected can name history even when the menu
                        // did not offer it.
                        if (!Admin) throw new DesktopAccessException();
                        var search = new TextBox { PlaceholderText = T("Публикување, печатење, печатарка, логин или трговско друштво"), HorizontalAlignment = HorizontalAlignment.Stretch };
                        var ring = new ProgressRing { IsActive = true, Width = 24, Height = 24, HorizontalAlignment = HorizontalAlignment.Left };
                        detail.Children.Add(ring);
                        void state()
                        {
                            // The search box shows only after loading finishes.
                            if (ring.IsActive) detail.Children.Remove(search);
                            else if (!detail.Children.Contains(search)) detail.Children.Insert(0, search);
                        }
                        // Rebuilds the timelines for the current search text; an empty query
                        // leaves the panel without timelines.
                        async Task renderHistory()
                        {
                            // Each search discards the previous timelines before building new ones.
                            foreach (var existing in detail.Children.OfType<ChildTimeline>().ToList()) { _activeTimeline = null; detail.Children.Remove(existing); }
                            var query = search.Text.Trim();
                            if (query.Length > 0)
                            {
                                // Starts from the child module and its own parent, then takes each
                                // visible section whose parent is already in the set. For example,
                                // ec_enrollments (parent ec_children) joins first, and then
                                // ec_groups (parent ec_enrollments) qualifies.
                                var historyParent = definitions[module].Value<string>("parent") ?? "";
                                var visibleParents = new HashSet<string> { module };
                                if (historyParent.Length > 0) visibleParents.Add(historyParent);
                                foreach (var moduleName in visible.Values)
                                    if (visibleParents.Contains(moduleName.Parent))
                                    {
                                        visibleParents.Add(moduleName.Module);
                                        // Reads every row of the module, unfiltered by parent, and
                                        // the timeline then filters by the query.
                                        var rows = await AllAsync(moduleName.Module);
                                        if (!current()) return;
                                        detail.Children.Add(new ChildTimeline(_navigation, _service, definitions[moduleName.Module], rows, T(moduleName.Title), query));
                                    }
                            }
                        state();
                        }
                        // Each keystroke starts a new render without waiting for the previous one.
                        search.TextChanged += (_, _) => { state(); _ = renderHistory(); };
                        await renderHistory();
                        if (!current()) return;
                        // Once the first render is done the ring stops, so state() puts the search
                        // box at the top.
                        ring.IsActive = false; state();
                    }
                    else if (section!.Module == "ec_progress")
                    {
                        var panel = await CenterInscriptionWorkspace.CreateProgressPanel(_navigation, _service, CurrentLanguage(), child);
                        if (!current()) return;
                        detail.Children.Add(panel);
                    }
                    else
                    {
                        var parents = definition.Value<string>("parent");
                        // Only in the children module, when the section's own parent is guardians,
                        // enrollments or bookings, does the table get a link back to the child,
                        // keyed by the child's id.
                        DossierParentLink? parentLink = module == "ec_children" && (parents == "ec_guardians" || parents == "ec_enrollments" || parents == "ec_bookings")
                            ? new(parents!, "child_id", child["id"]!.Value<long>(), "", T("Назад на детето"), () => _ = ShowChildDossierById(module, childId, backToList), false) : null;
                        var table = await ModuleTable(_navigation, _service, sectionModule, sectionParent, definition, records, open, async module =>
                        {
                            // Navigating to the level module reuses the navigation's node as the
                            // selection. HR and Admin roots always go to their fixed module,
                            // whatever was picked.
                            RouteSelection = module == _navigation.LevelModule ? _navigation.NodeId : RouteSelection;
                            SelectModule(RouteRoot switch { "HR" => "hr_employees", "Admin" => "turnstile_devices", _ => module });
                            await RenderAsync();
                        }, () => _ = ShowChildDossierById(module, childId, backToList), parentLink, sectionColumn);
                        if (!current()) return;
                        detail.Children.Add(table);
                    }
                }
                finally
                {
                    // Runs on early returns and errors too, so the timer never keeps clearing the
                    // panel after a load ends.
                    loading = false; flicker.Stop();
                    try { sectionLoading.Visibility = Visibility.Collapsed; }
                    catch (ObjectDisposedException) { }
                }
            }
            catch (DesktopAccessException ex) { Error(ex); }
            catch (Exception ex) { Error(ex); }
        }
    }

    /// <summary>
    /// Offers only this child's guardians that have both a name and a phone. None throws with a
    /// message telling the user to add one, a single match is returned without asking, and several
    /// open a picker.
    /// </summary>
    private async Task<JObject?> ChooseAdmissionContactAsync(string childId)
    {
        var contacts = (await AllAsync("ec_guardians")).Where(guardian => F(guardian, "child_id") == childId && !string.IsNullOrWhiteSpace(F(guardian, "full_name")) && !string.IsNullOrWhiteSpace(F(guardian, "phone"))).ToArray();
        if (contacts.Length == 0)
            throw new InvalidOperationException(T("Во досието, под „Родители / старатели“, внесете контакт со име и телефон пред запишување."));
        if (contacts.Length == 1) return contacts[0];
        var picker = new ComboBox { HorizontalAlignment = HorizontalAlignment.Stretch };
        foreach (var contact in contacts)
            picker.Items.Add(new ComboBoxItem { Content = F(contact, "full_name") + " · " + F(contact, "phone"), Tag = contact });
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            RequestedTheme = ActualTheme,
            Title = T("Избери контакт за прием"),
            Content = picker,
            PrimaryButtonText = T("Продолжи"),
            CloseButtonText = T("Откажи"),
            IsPrimaryButtonEnabled = false
        };
        // Continue stays disabled until a contact is picked, so the primary result always has a
        // selected item.
        picker.SelectionChanged += (_, _) => dialog.IsPrimaryButtonEnabled = picker.SelectedItem is not null;
        // _dialogs is raised while a dialog is open and lowered in finally, even when ShowAsync
        // throws.
        _dialogs++;
        try
        {
            // Cancel or closing the dialog returns null.
            return await dialog.ShowAsync() == ContentDialogResult.Primary ? (picker.SelectedItem as ComboBoxItem)?.Tag as JObject : null;
        }
        finally
        {
            _dialogs--;
        }
    }

    /// <summary>
    /// Wraps the content in a scroll viewer capped at 600 pixels high, so long field lists scroll
    /// inside the dialog.
    /// </summary>
    private async Task ShowReadOnlyDialogAsync(string title, UIElement content)
    {
        // Counted the same way as the contact picker, for the time this dialog is open.
        _dialogs++;
        try
        {
            await new ContentDialog
            {
                XamlRoot = XamlRoot,
                RequestedTheme = ActualTheme,
                Title = T(title),
                Content = new ScrollViewer { Content = content, MaxHeight = 600 },
                CloseButtonText = T("Затвори")
            }.ShowAsync();
        }
        finally
        {
            _dialogs--;
        }
    }
}
#pragma warning restore CS0162
