/*
 * Opens and reloads sections of a child's dossier in the workspace page, and shows a loading
 * overlay while a section's content is fetched. The small helper classes hold a row, a section or
 * an owner, so that their methods can be passed on as parameterless delegates or predicates.
 * SectionView holds a section's key, link, definition and write permission. It sends a record
 * either to a read-only dialog or to the editor, and reopens the section only after a save.
 * NewRecord creates records in the same way, DecisionAction sends a decision through the page's
 * service, and the matcher classes filter options and enrollments.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;

namespace Almanac;

public sealed partial class NativeWorkspacePage : Page
{
    private sealed partial class DossierPaths
    {
        /// <summary>
        /// Registers the same call as both the remembered view and the refresh action, so going
        /// back and refreshing both return to this section key. The detail panel is cleared before
        /// the new content loads.
        /// </summary>
        async System.Threading.Tasks.Task OpenSectionAsync(string key)
        {
            page.RememberView(() => page.ShowChildDossierById(module, childId, backToList, key));
            page._refresh = () => page.ShowChildDossierById(module, childId, backToList, key);
            detail.Children.Clear();
            // The keys "overview", "documents" and "history" get fixed titles. Any other key must
            // be present in visible, because its title is read from there.
            await ShowWithLoadingAsync(
                key == "overview"
                    ? "Преглед"
                    : key == "documents"
                        ? "Документи на детето"
                        : key == "history"
                            ? "Историја на детето"
                            : visible[key].Title,
                () => ShowDossierAsync(key)
            );
        }

        /// <summary>
        /// The loading text is two translated lines, the loading word and then the title. The same
        /// text becomes the ring's accessible name.
        /// </summary>
        async System.Threading.Tasks.Task ShowWithLoadingAsync(string title, Func<System.Threading.Tasks.Task> work)
        {
            loadingText.Text = page.T("Се вчитува…") + "\n" + page.T(title);
            AutomationProperties.SetName(sectionRing, loadingText.Text);
            detail.Visibility = Visibility.Collapsed;
            sectionLoading.Visibility = Visibility.Visible;
            sectionRing.IsActive = true;
            // The finally block restores the detail panel and stops the ring even when work
            // throws, so the section never stays hidden behind the overlay.
            try
            {
                await work();
            }
            finally
            {
                sectionRing.IsActive = false;
                sectionLoading.Visibility = Visibility.Collapsed;
                detail.Visibility = Visibility.Visible;
            }
        }
    }

    /// <summary>
    /// Both methods need link to be set. LinkedId returns 0 when the reference field does not parse
    /// as a long, and IsLinkedToParent returns false in that case.
    /// </summary>
    private sealed class ParentLink
    {
        public ChildSection? link;
        public HashSet<long> parentIds;
        public DossierPaths owner;
        public long LinkedId(JObject row)
        {
            return long.TryParse(owner.page.F(row, link!.Reference), out long value) ? value : 0;
        }
        public bool IsLinkedToParent(JObject row)
        {
            return long.TryParse(owner.page.F(row, link!.Reference), out long value) && parentIds.Contains(value);
        }
    }

    /// <summary>
    /// Binds one row to its section so that opening it can be passed as a delegate. RecordCard and
    /// RecordLine do the same, and RecordCard's Open and OpenTitle open the same record.
    /// </summary>
    private sealed class RecordRow
    {
        public JObject row;
        public SectionView section;
        public System.Threading.Tasks.Task Open()
        {
            return section.OpenRecordAsync(row);
        }
    }

    private sealed class OptionById
    {
        public string id;
        /// <summary>
        /// Compares the string form of the option's id. An option without an id matches only when
        /// id is null.
        /// </summary>
        public bool Matches(JObject option)
        {
            return option["id"]?.ToString() == id;
        }
    }

    private sealed class RecordCard
    {
        public JObject row;
        public SectionView section;
        public System.Threading.Tasks.Task Open()
        {
            return section.OpenRecordAsync(row);
        }
        public System.Threading.Tasks.Task OpenTitle()
        {
            return section.OpenRecordAsync(row);
        }
    }

    private sealed class RecordLine
    {
        public JObject row;
        public SectionView section;
        public System.Threading.Tasks.Task Open()
        {
            return section.OpenRecordAsync(row);
        }
    }

    private sealed class SectionReload
    {
        public string key;
        public DossierPaths owner;
        public System.Threading.Tasks.Task Reload()
        {
            return owner.ReopenSectionAsync(key);
        }
    }

    private sealed class ParentEnrollments
    {
        public List<JObject> parents;
        public HashSet<long> linkedIds;
        public ParentLink parentLink;
        /// <summary>
        /// True when at least one parent enrollment matches the subject according to
        /// SubjectEnrollmentMatch.
        /// </summary>
        public bool HasEnrollment(JObject subject)
        {
            SubjectEnrollmentMatch match = new() { enrollments = this, subject = subject };
            return parents.Any(match.Matches);
        }
        public bool IsLinked(JObject row)
        {
            return linkedIds.Contains(row.Value<long>("id"));
        }
    }

    private sealed class SubjectEnrollmentMatch
    {
        public JObject subject;
        public ParentEnrollments enrollments;
        /// <summary>
        /// A program id that is set and not "0" decides alone: program "12" matches only a subject
        /// whose id is "12". Otherwise group_id and year must both be equal.
        /// </summary>
        public bool Matches(JObject enrollment)
        {
            NativeWorkspacePage page = enrollments.parentLink.owner.page;
            string program = page.F(enrollment, "program_id");
            if (!string.IsNullOrEmpty(program) && program != "0")
            {
                return program == subject["id"]?.ToString();
            }
            return page.F(enrollment, "group_id") == page.F(subject, "group_id") && page.F(enrollment, "year") == page.F(subject, "year");
        }
    }

    private sealed class SectionView
    {
        public string key;
        public ChildSection? link;
        public bool canWrite;
        public JObject? definition;
        public DossierPaths owner;
        public Func<System.Threading.Tasks.Task>? reload;

        /// <summary>
        /// Fetches page 0 of the child's application form and stores it in _listing before the
        /// editor opens. Closing the editor reopens this section.
        /// </summary>
        public async System.Threading.Tasks.Task NewApplicationAsync()
        {
            JObject form = await owner.page._service.PortalAsync("admission_page", new JObject { ["kind"] = "application", ["childId"] = owner.childId, ["page"] = 0 });
            owner.page._listing = form;
            await owner.page.AdmissionEditAsync(null, "application", null, owner.child, () => owner.ReopenSectionAsync(key));
        }

        public System.Threading.Tasks.Task ReloadAfterSave()
        {
            return owner.ReopenSectionAsync(key);
        }

        public System.Threading.Tasks.Task ReloadAfterRemove()
        {
            return owner.ReopenSectionAsync(key);
        }

        /// <summary>
        /// Shows the record read-only when the section has no write permission or the row's state
        /// is archived or calculated. Otherwise it opens the editor, and reloads the section only
        /// if the editor returns a result, that is, after a save.
        /// </summary>
        public async System.Threading.Tasks.Task OpenRecordAsync(JObject row)
        {
            if (!canWrite || row.Value<string>("state") is "archived" or "calculated")
            {
                await owner.page.ShowReadOnlyDialogAsync(link!.Title, owner.page.ChildRecordFields(row, definition));
                return;
            }
            if (await owner.page.EditRecordAsync(key, row, null, link!.Reference, null) is not null)
            {
                await owner.page.Run(() => owner.ReopenSectionAsync(key), false);
            }
        }

        public System.Threading.Tasks.Task ReloadList()
        {
            return owner.ReopenSectionAsync(key);
        }

        /// <summary>
        /// Looks up the status field in definition, which must not be null, then the option whose
        /// value equals the row's status. For example, status "open" with the option {value:"open",
        /// mk:"Отворено"} gives the translated mk text. With no match, the raw status is translated
        /// instead.
        /// </summary>
        public string StatusLabel(JObject row)
        {
            string status = owner.page.F(row, "status");
            JObject? item = System.Linq.Enumerable.FirstOrDefault(System.Linq.Enumerable.OfType<JObject>(Items(definition!, "fields")), field =>
            {
                return field.Value<string>("key") == "status";
            })?["options"] is JArray options ? System.Linq.Enumerable.FirstOrDefault(System.Linq.Enumerable.OfType<JObject>(options), choice =>
            {
                return choice.Value<string>("value") == status;
            }) : null;
            return owner.page.T(item?.Value<string>("mk") ?? status);
        }

        public System.Threading.Tasks.Task OpenDossier()
        {
            return owner.page.ShowChildDossierById(owner.module, owner.childId, owner.backToList, key);
        }
    }

    private sealed class DecisionAction
    {
        public string action;
        public DossierPaths owner;
        /// <summary>
        /// Sends the child's current revision with the action. A missing decision or reason is sent
        /// as an empty string, and owner.child must not be null.
        /// </summary>
        public async System.Threading.Tasks.Task SendAsync(JObject values)
        {
            await owner.page._service.SendAsync(action, owner.module, null, owner.childId, owner.child!.Value<int>("revision"), "", 0, values.Value<string>("decision") ?? "", values.Value<string>("reason") ?? "", null, "", "");
        }
    }

    private sealed class NewRecord
    {
        public bool direct;
        public Dictionary<string, HashSet<long>> scope;
        public SectionView section;
        /// <summary>
        /// For a direct link, the reference field is prefilled with the child id in invariant form,
        /// so 42 becomes "42", and the reference is passed to the editor. The scope is passed in
        /// every case.
        /// </summary>
        public async System.Threading.Tasks.Task CreateAsync()
        {
            JObject values = [];
            if (direct)
            {
                values[section.link!.Reference] = section.owner.childId.ToString(CultureInfo.InvariantCulture);
            }
            if (await section.owner.page.EditRecordAsync(section.key, null, values, direct ? section.link!.Reference : null, scope) is not null)
            {
                // ??= stores the reload delegate in the section on the first save, and later saves
                // reuse it.
                await section.owner.page.Run(section.reload ??= () => section.owner.ReopenSectionAsync(section.key), false);
            }
        }
    }

    private sealed class StatusChoice
    {
        public string status;
        /// <summary>
        /// Matches a choice whose value string equals status exactly.
        /// </summary>
        public bool Matches(JObject choice)
        {
            return choice.Value<string>("value") == status;
        }
    }
}
