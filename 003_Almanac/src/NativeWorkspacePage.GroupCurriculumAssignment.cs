/*
 * Lets the user assign a program to a group from a curriculum preview, save the choice, and then
 * reload the preview.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac
{
    public partial class NativeWorkspacePage
    {
        async Task AssignGroupCurriculumAsync(long groupId, CenterCurriculumPreview snapshot)
        {
            NativeForm form = new(_language);
            var prior = snapshot.Assignments.SingleOrDefault(a => a.GroupId == groupId);
            // Archived programs are left out; ids use the "D" format so that Guid.TryParse reads
            // them back.
            form.Choice("program", "Програма за група", snapshot.Programs
                .Where(p => p.Status != "archived")
                .Select(p => (p.Id.ToString("D"), VersionLabel(p.Title, p.Version))), prior?.ProgramId.ToString("D") ?? "", true);
            // An empty selection passes null; cancelling skips the reload.
            if (!await EditAsync("Додели програма на група", form, v => UpdateGroupAssignment(groupId, Guid.TryParse((string?)v["program"], out var id) ? id : null))) return;
            await Run(GroupCurriculumPreviewAsync);
        }
    }
}
