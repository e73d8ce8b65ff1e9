/*
 * Builds the workspace view for one early-childhood child. The view has a header with the child's
 * name, identity and status, a navigation list of the child's visible sections on the left, and a
 * detail pane that draws one section at a time. ShowChild loads the child, requests the schemas
 * the sections need, then wires the navigation so that each selection runs the local ShowSection.
 * ShowSection picks a layout by key: fixed overview, history and documents views, summary cards
 * for bookings, attendance, progress, guardians and enrollments, and generic field cards for every
 * other key. Status changes and archiving re-enter ShowChild or ShowAll, so the page is rebuilt
 * from freshly loaded rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;
public sealed partial class NativeWorkspacePage : Page
{
    /// <summary>
    /// The whole ec_children list is loaded and scanned for the matching id. If no row matches,
    /// InvalidOperationException is thrown and nothing is drawn.
    /// </summary>
    async Task ShowChild(long childId) {
        var child = (await AllAsync("ec_children", ""))
            .FirstOrDefault(row => Id(row) == childId) ?? throw new InvalidOperationException("Детето не е пронајдено.");
        var module = "ec_children";
        var detail = new StackPanel { Padding = new Thickness(20) };
        var displayName = await EarlyChildhoodGuardians.GuardianDisplayName(child, F, AllAsync);
        // An empty display name falls back to the translated generic label, so the header text is
        // never blank.
        detail.Children.Add(Text(displayName.Length == 0 ? T("Дете") : displayName, 30));
        var identity = NativeChildIdentity.Compact(child, F);
        // Each pill is added only when its text is non-empty, so a child without identity or
        // status data shows only the name.
        if (identity.Length > 0) {
            var content = new TextBlock {
                Text = identity,
                TextWrapping = TextWrapping.Wrap,
                FontSize = 13
            };
            ToolTipService.SetToolTip(content, T("КМУ и референцен број"));
            detail.Children.Add(new Border {
                Style = (Style)Application.Current.Resources["AlmanacMetaPillStyle"],
                Child = content
            });
        }
        var line = NativeChildWorkspaceStatus.BadgeText(child, F, T, AlmanacValueContract.DisplayField, _language);
        if (line.Length > 0) {
            detail.Children.Add(new Border {
                Style = (Style)Application.Current.Resources["AlmanacMetaPillStyle"],
                Child = new TextBlock {
                    Text = line,
                    TextWrapping = TextWrapping.Wrap,
                    FontSize = 13
                }
            });
        }
        // The status editor is offered only to admins, and only when the child's workspace is
        // visible. It reuses EditRecord through a ModuleLink built here for ec_children.
        if (Admin && NativeChildWorkspace.WorkspaceVisible(child)) {
            ActionButton(detail, "Промени го статусот на дете", () => EditRecord(new ModuleLink("ec_children", "Деца", "", Color("#198754"), null), child));
        }
        var definitions = NativeWorkspaceSchemaCache.ModuleDefinitions("ec_children");
        // Schemas are requested before any section is drawn. The first call covers the base
        // modules, and the second covers every module related to each visible section.
        await RequestNativeSchemaAsync("ec_children", "ec_untracked_absences", "ec_programs", "ec_groups", "ec_terms");
        await RequestNativeSchemaAsync(ChildWorkspace.VisibleModules(Modules, _profile).SelectMany(section => NativeWorkspaceSchemaCache.RelatedModules("ec_children", section)));
        // ToDictionary throws if two visible sections share a Key, so section keys must be unique.
        var visible = ChildWorkspace.VisibleModules(Modules, _profile).ToDictionary(section => section.Key);
        // The navigation order comes from NativeChildWorkspaceModules.Order, filtered to visible
        // keys. The nav list index maps directly into this array, so overview, history and
        // documents appear only when they are also visible section keys.
        string[] childModules = NativeChildWorkspaceModules.Order.Where(visible.ContainsKey).ToArray();

        Task<List<JObject>> Rows(ChildSection section) => AllAsync(section.Module, "");
        bool HasModule(string name) => Modules().Any(item => item.Module == name);
        // When no row matches, the raw id is shown. For example, a group_id of "7" with no loaded
        // group displays as "7".
        string RowTitle(List<JObject> rows, string id) => FindRow(rows, id) is { } row ? F(row, "title") : id;

        async Task ShowSection(string key) {
            // The captured child object is not reloaded between sections, so this flag reflects
            // the state seen when ShowChild last ran.
            var editable = child.Value<string>("state") is not ("archived" or "calculated");
            // Admission actions need the profile permission and contract support for
            // centerAdmissionVersion. Adding a new application additionally needs an editable
            // child.
            var admissions = module == "ec_children" && _profile.Value<bool>("canPrepareAdmissions") && AlmanacContract.Supports(_profile, "centerAdmissionVersion");
            var admit = editable && admissions;
            async Task NewApplication() { ShowChildWriteForm("ec_admissions", await Schema("ec_admissions", "create"), null); }
            switch (key) {
            case "overview":
                detail.Children.Add(Text(T("Преглед"), 24));
                detail.Children.Add(ChildRecordFields(child, definitions[module]));
                // The edit button and the status actions only appear for admins and depend on the
                // child's state: archived and calculated records get no edit button.
                if (Admin && child.Value<string>("state") is not ("archived" or "calculated")) ActionButton(detail, "Преглед / промена", () => ShowRecord("ec_children", Id(child)));
                if (Admin && definitions[module].Value<bool?>("readOnly") != true && child.Value<string>("state") != "archived") {
                    // A draft gets a confirm action that sets its status to completed and then
                    // redraws the page. API errors are shown as a message instead of being thrown.
                    if (child.Value<string>("state") == "draft") ActionButton(detail, "Завери запис", async () => { try { await ApiAsync("ec_children", Id(child), "set_status", "completed"); await ShowChild(childId); } catch (Exception error) { await Message(error.Message); } });
                    // After archiving, the page returns to the full list through ShowAll rather
                    // than redrawing the archived child.
                    ActionButton(detail, "Архивирај", async () => { try { await ApiAsync("ec_children", Id(child), "archive"); await ShowAll(); } catch (Exception error) { await Message(error.Message); } });
                }
                break;
            case "history":
                detail.Children.Add(Text(T("Историја на детето"), 24));
                detail.Children.Add(await BuildChildHistoryAsync(child, module));
                break;
            case "documents":
                detail.Children.Add(Text(T("Документи на детето"), 24));
                if (admit) AddChildActionCard(detail, "Нова апликација", NewApplication);
                await ShowChildDocumentsAsync(detail, childId);
                break;
            default:
                var link = visible[key];
                detail.Children.Add(Text(T(link.Title), 24));
                var rows = await Rows(link);
                // For ec_enrollments with admissions enabled, the "no records" notice is
                // suppressed, because the applications list is appended later in this section.
                if (rows.Count == 0) { if (key != "ec_enrollments" || !admissions) detail.Children.Add(Text(T("нема записи"), 15)); }
                var definition = definitions[key];
                // Writing requires all of these: an editable child, an admin user, a section that
                // is not shared and not ec_enrollments, a schema that is not read-only, and every
                // sensitive-data domain for the key passing Complete.
                var canWrite = editable && !link.Shared && Admin && key != "ec_enrollments" && definition.Value<bool?>("readOnly") != true && SensitiveDataAccess.Domains(key).All(Complete);
                var panel = new FlowPanel { Spacing = 12 };
                detail.Children.Add(panel);
                if (key == "ec_enrollments" && admit) AddChildActionCard(panel, "Додај запишување", NewApplication);
                if (canWrite) {
                    var direct = link.Parent == module;
                    // A direct child section is scoped to this child alone. Otherwise the allowed
                    // parent ids are the ids of the rows in the parent section. An empty parent
                    // list removes the add card.
                    var visibleIds = direct ? new HashSet<long> { childId } : (await Rows(visible[link.Parent])).Select(row => row.Value<long>("id")).ToHashSet();
                    if (visibleIds.Count > 0) {
                        // The scope limits which records each reference field may select in the
                        // form. It always contains the link reference and may contain other
                        // reference fields.
                        var scope = new Dictionary<string, HashSet<long>> { [link.Reference] = visibleIds };
                        foreach (var field in Items(definition, "fields").OfType<JObject>()) {
                            var fieldKey = field.Value<string>("key");
                            var reference = field.Value<string>("ref");
                            // A field is skipped when it has no key, is the link reference itself,
                            // has no ref, or points to a section that is hidden or shared. Such
                            // fields stay unrestricted.
                            if (fieldKey == null || fieldKey == link.Reference || reference == null || !visible.TryGetValue(reference, out var related) || related.Shared) continue;
                            scope[fieldKey] = (await Rows(related)).Select(row => row.Value<long>("id")).ToHashSet();
                        }
                        // Only guardians and plain enrollments get specific labels. ec_enrollments
                        // never reaches here, because canWrite excludes it.
                        var addKey = key is "ec_guardians" or "guardians" ? "Додај родител / старател" : key is "enrollments" ? "Додај запишување" : "Додај запис";
                        // For direct sections, the reference field is prefilled with the child
                        // when the create schema contains that field. For ec_guardians, name,
                        // phone, email and address are also copied from the child with id 0,
                        // meaning a plain value rather than a linked record.
                        AddChildActionCard(panel, addKey, async () => { var schema = await Schema(link.Module, "create"); SelectedRecordValues initial = new(); if (direct && schema.Ordered("fields").FirstOrDefault(item => item.Value<string>("key") == link.Reference) is { } prop) initial[link.Reference] = new SelectedRecord(childId, NativeWorkspaceSchema.ForeignLabelField(link.Module, prop), AlmanacValueContract.DisplayForeign(prop, child)); if (key == "ec_guardians") { initial[NativeChildIdentity.NameField] = new SelectedRecord(0, NativeChildIdentity.NameField, NativeChildIdentity.Name(child)); initial[EarlyChildhoodGuardians.PhoneField] = new SelectedRecord(0, EarlyChildhoodGuardians.PhoneField, F(child, EarlyChildhoodGuardians.PhoneField)); initial[NativeChildIdentity.EmailField] = new SelectedRecord(0, NativeChildIdentity.EmailField, NativeChildIdentity.Email(child)); initial[EarlyChildhoodGuardians.AddressField] = new SelectedRecord(0, EarlyChildhoodGuardians.AddressField, NativeChildIdentity.Address(child)); } ShowChildWriteForm(link.Module, schema, null, initial, scope); });
                    }
                }
                // Bookings, attendance and progress are shown as summary cards. This branch ends
                // the section, so the generic field cards below are not drawn for these keys.
                if (key is "ec_bookings" or "ec_attendance" or "ec_progress" or "attendance") {
                    if (rows.Count == 0) break;
                    // Lookup lists are loaded only for the keys that use them; other keys get
                    // empty lists, so FindRow on them returns null.
                    var terms = key is "ec_bookings" or "ec_attendance" && visible.TryGetValue("ec_terms", out var termSection) ? await Rows(termSection) : new List<JObject>();
                    var attendanceBookings = key == "ec_attendance" && visible.TryGetValue("ec_bookings", out var bookingSection) ? await Rows(bookingSection) : new List<JObject>();
                    var programs = key is "ec_bookings" or "ec_attendance" or "ec_progress" && HasModule("ec_programs") ? await AllAsync("ec_programs", "") : new List<JObject>();
                    var groups = key == "attendance" && HasModule("groups") ? await AllAsync("groups", "") : new List<JObject>();
                    foreach (var item in rows) {
                        var items = new List<string>();
                        var title = F(item, "title");
                        var rowTerm = item;
                        if (key is "ec_bookings" or "ec_attendance") {
                            // A booking row is its own booking. An attendance row reaches its term
                            // through booking_id, then the booking's term_id. A missing link at
                            // any step leaves the row's own title and date.
                            var booking = key == "ec_bookings" ? item : FindRow(attendanceBookings, F(item, "booking_id"));
                            var term = booking == null ? null : FindRow(terms, F(booking, "term_id"));
                            if (term != null) {
                                rowTerm = term;
                                if (!string.IsNullOrWhiteSpace(F(term, "title"))) title = F(term, "title");
                                // Only non-empty times are joined. For example, "09:00" and
                                // "10:30" give "09:00 – 10:30", while "09:00" with an empty end
                                // time gives "09:00".
                                var detailText = string.Join(" – ", new[] { F(term, "start_time"), F(term, "end_time") }.Where(value => value.Length > 0));
                                if (detailText.Length > 0) items.Add(detailText);
                                var program = FindRow(programs, F(term, "program_id"));
                                if (program != null) items.Add(T("Програма") + ": " + F(program, "title"));
                            }
                        } else if (key == "ec_progress") {
                            var program = FindRow(programs, F(item, "program_id"));
                            if (program != null) title = F(program, "title");
                            var achievements = F(item, "achievements").Trim();
                            // Long achievement text is cut to its first 120 characters, with
                            // trailing spaces removed, and "…" appended. A 150-character note
                            // therefore shows its first 120 characters plus "…".
                            if (achievements.Length > 120) achievements = achievements[..120].TrimEnd() + "…";
                            if (achievements.Length > 0) items.Add(achievements);
                        } else {
                            var group = FindRow(groups, F(item, "group_id"));
                            if (group != null) items.Add(T("Група") + ": " + F(group, "title"));
                            var arrival = F(item, "arrival_time");
                            if (arrival is { Length: > 0 }) items.Add(T("Пристигнување") + ": " + arrival);
                            var departure = F(item, "departure_time");
                            if (departure is { Length: > 0 }) items.Add(T("Заминување") + ": " + departure);
                        }
                        // The date comes from the term when one was found, otherwise from the row
                        // itself. It is placed first in the card lines.
                        var recordDate = F(rowTerm, "date");
                        if (recordDate is { Length: > 0 }) items.Insert(0, AlmanacValueContract.DisplayField("date", recordDate, _language));
                        var year = F(item, "year");
                        if (year is { Length: > 0 }) items.Add(T("Период") + ": " + year);
                        // The label reads "attendance" for attendance keys and "status" for
                        // others, while link.Status supplies the displayed value.
                        if (F(item, "status").Length > 0) items.Add(T(key is "ec_attendance" or "attendance" ? "Присуство" : "Статус") + ": " + link.Status(item));
                        AddChildDossierCard(panel, link.Glyph, string.IsNullOrWhiteSpace(title) ? T(link.Title) : title, items, async () => { ShowChildWriteForm(link.Module, await Schema(link.Module, "edit"), item); });
                    }
                    break;
                }
                // Guardians and enrollments get their own card layouts. ec_enrollments looks up
                // ec_groups, while plain enrollments look up groups.
                if (key is "guardians" or "ec_guardians" or "enrollments" or "ec_enrollments") {
                    var enrollment = key is "enrollments" or "ec_enrollments";
                    var groupModule = key == "ec_enrollments" ? "ec_groups" : "groups";
                    var groups = enrollment && rows.Count > 0 && HasModule(groupModule) ? await AllAsync(groupModule, "") : new List<JObject>();
                    var programs = key == "ec_enrollments" && rows.Count > 0 && HasModule("ec_programs") ? await AllAsync("ec_programs", "") : new List<JObject>();
                    foreach (var item in rows) {
                        if (enrollment) {
                            // A program_id of "" or "0" on ec_enrollments means the enrollment
                            // covers all subjects of the group.
                            var allPrograms = key == "ec_enrollments" && F(item, "program_id") is "" or "0";
                            var enrollmentItems = new List<string> { T("Група") + ": " + RowTitle(groups, F(item, "group_id")) };
                            enrollmentItems.Add(T("Програма") + ": " + (allPrograms ? T("Сите предмети на групата") : RowTitle(programs, F(item, "program_id"))));
                            enrollmentItems.Add(T("Статус") + ": " + link.Status(item));
                            var year = F(item, "year");
                            // Enrollment cards are titled by period, and an empty year shows as
                            // "—".
                            AddChildDossierCard(panel, link.Glyph, T("Период") + ": " + (year.Length == 0 ? "—" : year), enrollmentItems, async () => { ShowChildWriteForm(link.Module, await Schema(link.Module, "edit"), item); });
                        } else {
                            var guardianTitle = F(item, "full_name");
                            // The guardian title falls back from full_name, to the identity name,
                            // to a generic label.
                            if (string.IsNullOrWhiteSpace(guardianTitle)) guardianTitle = NativeChildIdentity.Name(item);
                            if (string.IsNullOrWhiteSpace(guardianTitle)) guardianTitle = T("Родител / старател");
                            var relationship = F(item, "relationship");
                            // ec_guardians relationships go through the relationship editor's
                            // display text. Other guardian keys translate the raw value.
                            AddChildDossierCard(panel, link.Glyph, guardianTitle, string.IsNullOrWhiteSpace(relationship) ? [] : [key == "ec_guardians" ? GuardianRelationshipEditor.Display(relationship, T) : T(relationship)], async () => { ShowChildWriteForm(link.Module, await Schema(link.Module, "edit"), item); });
                        }
                    }
                    // For ec_enrollments with admissions enabled, the applications list follows
                    // the cards, and its refresh callback redraws the whole child page.
                    if (key == "ec_enrollments" && admissions) await ShowChildApplicationsAsync(detail, childId, () => ShowChild(childId));
                    break;
                }
                // For every other key, each row's fields go into a card added directly to the
                // detail pane, so the FlowPanel created above stays empty there.
                foreach (var item in rows) {
                    var block = ChildRecordFields(item, definitions[key]);
                    // Each generic card gets a view/edit button only when the section is writable
                    // and that row is not archived or calculated.
                    if (canWrite && item.Value<string>("state") is not ("archived" or "calculated")) ActionButton(block, "Преглед / промена", () => ShowRecord(link.Module, Id(item)));
                    var border = new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Child = block };
                    detail.Children.Add(border);
                }
                break;
            }
        }

        // The header children added so far are counted, so that the selection handler removes only
        // section content and keeps the header.
        var headerCount = detail.Children.Count;
        var nav = new ListView { Width = 220, SelectionMode = ListViewSelectionMode.Single, ItemsSource = childModules.Select(key => visible[key].Title).ToList() };
        // The grid gives the navigation a fixed 240-pixel column, with the detail pane taking the
        // rest. The page's content host is replaced with this layout.
        var layout = new Grid(); layout.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(240) }); layout.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) }); Grid.SetColumn(nav, 0); layout.Children.Add(nav); Grid.SetColumn(detail, 1); layout.Children.Add(detail); contentHost.Child = layout;
        // Every selection clears the pane below the header and adds a back button before drawing the section; a
        // cleared selection (index -1) leaves the pane untouched. Setting SelectedIndex to 0 after
        // the handler is attached opens the first section straight away.
        nav.SelectionChanged += async (_, _) => { var index = nav.SelectedIndex; if (index < 0) return; while (detail.Children.Count > headerCount) detail.Children.RemoveAt(detail.Children.Count - 1); detail.Children.Add(new Grid { RowDefinitions = { new RowDefinition { Height = GridLength.Auto }, new RowDefinition { Height = new GridLength(1, GridUnitType.Star) } }, RowSpacing = 16 }); var back = new Button { Content = "←", MinWidth = 56, HorizontalAlignment = HorizontalAlignment.Left }; ToolTipService.SetToolTip(back, T("Врати се на почетна содржина")); back.Click += async (_, _) => await OpenActiveChildFromDocument(childId); detail.Children.Add(back); await ShowSection(childModules[index]); }; nav.SelectedIndex = 0;
    }
}
