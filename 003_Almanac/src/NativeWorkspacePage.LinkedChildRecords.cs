/*
 * Loads the records of one linked section of a child's file by walking up its parent sections.
 * Shared sections load their parent's rows and then filter the whole module list, either by
 * enrollment or by the ids those rows link to. Other sections collect parent ids and keep the
 * module rows linked to them. An empty parent set returns an empty list without fetching the
 * module.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage : Page, global::Microsoft.UI.Xaml.Markup.IComponentConnector
    {
        private sealed partial class DossierPaths
        {
            internal async Task<List<JObject>> LoadLinkedChildRecordsAsync(NativeWorkspacePage.ChildSection link)
            {
                var linkScope = new NativeWorkspacePage.ParentLink();
                linkScope.owner = this;
                linkScope.link = link;
                if (linkScope.link.Shared)
                {
                    var sharedScope = new NativeWorkspacePage.ParentEnrollments();
                    sharedScope.parentLink = linkScope;
                    // The parent section is loaded through this same method, so the recursion
                    // stops only at a non-shared section whose parent is the current module.
                    sharedScope.parents = await LoadLinkedChildRecordsAsync(visible[sharedScope.parentLink.link.Parent]);
                    // Programs are matched by enrollment against the parent rows instead of by
                    // collected ids.
                    if (sharedScope.parentLink.link.Module == "ec_programs")
                    {
                        if (sharedScope.parents.Count == 0)
                        {
                            return new List<JObject>();
                        }
                        List<JObject> programs = await page.AllAsync(sharedScope.parentLink.link.Module, "");
                        return programs.Where(sharedScope.HasEnrollment).ToList();
                    }
                    // Only positive ids are kept, and the set collapses duplicates.
                    sharedScope.linkedIds = sharedScope.parents
                        .Select(sharedScope.parentLink.LinkedId)
                        .Where(id => id > 0L)
                        .ToHashSet();
                    if (sharedScope.linkedIds.Count == 0)
                    {
                        return new List<JObject>();
                    }
                    List<JObject> shared = await page.AllAsync(sharedScope.parentLink.link.Module, "");
                    return shared.Where(sharedScope.IsLinked).ToList();
                }

                if (linkScope.link.Parent == module)
                {
                    // At the top of the chain, the only parent is the child being shown.
                    linkScope.parentIds = new HashSet<long> { childId };
                }
                else
                {
                    List<JObject> parentRows = await LoadLinkedChildRecordsAsync(visible[linkScope.link.Parent]);
                    linkScope.parentIds = parentRows.Select(row => row.Value<long>("id")).ToHashSet();
                }
                // With no parent ids, the module list is never requested.
                if (linkScope.parentIds.Count == 0)
                {
                    return new List<JObject>();
                }
                // The whole module list is fetched and filtered on the client side.
                List<JObject> records = await page.AllAsync(linkScope.link.Module, "");
                return records.Where(linkScope.IsLinkedToParent).ToList();
            }
        }
    }
}
