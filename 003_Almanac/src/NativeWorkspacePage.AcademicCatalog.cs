/*
 * Builds the filter controls of a calendar view inside a nested scope of the workspace page. Combo
 * creates labelled, sorted combo boxes in a shared panel, and the tuple helpers turn JSON rows
 * into tag and label pairs for them. SetBusy toggles those controls during work, and Filter
 * narrows the scope's bookings to those that fit a term object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage : Page
    {
        private sealed partial class CenterCalendarScope
        {
            internal Task CenterCalendar() => page.Run(page.CenterCalendarAsync, true);
            internal ComboBox Combo(string label, string allLabel, string id, IEnumerable<(string Tag, string Label)> values, string selected)
            {
                var box = new ComboBox { MinWidth = 200 };
                AutomationProperties.SetName(box, page.T(label));
                AutomationProperties.SetAutomationId(box, id);
                box.Items.Add(new ComboBoxItem { Content = page.T(allLabel), Tag = null });
                // Sorting is case-insensitive in the page language's culture; the "all" item stays
                // first because it is added before the loop.
                foreach (var v in values.OrderBy(v => v.Label, StringComparer.Create(AlmanacValues.Culture(page._language), true))) box.Items.Add(new ComboBoxItem { Content = v.Label, Tag = v.Tag });
                // Falls back to the first item, the "all" entry without a tag, when no value
                // carries the selected tag, so the box always has a selection.
                box.SelectedItem = box.Items.OfType<ComboBoxItem>().FirstOrDefault(i => (string)i.Tag == selected) ?? box.Items[0];
                // Adding to the shared panel lets SetBusy enable and disable this box with the
                // rest.
                controls.Children.Add(box);
                return box;
            }
            internal (string Tag, string Label) Classroom(JObject r) => (r["id"]!.ToString(), $"{page.F(r, "title")} · {page.F(r, "year")}");
            internal (string Tag, string Label) Teacher(JObject r) => (r["id"]!.ToString(), page.F(r, "full_name"));
            internal (string Tag, string Label) Child(JObject r) => (r["id"]!.ToString(), page.F(r, "title"));
            internal string RoomName(JObject r) => page.F(r, "room");
            /// <summary>
            /// Returns the name field of the location asset with this id, or a dash when none
            /// matches.
            /// </summary>
            internal string LocationName(long id) => resourceAssets.FirstOrDefault(a => a.Value<long>("id") == id && a.Value<string>("kind") == "location")?["fields"]?.Value<string>("name") ?? "—";
            internal (string Tag, string Label) TypedClassroom(JObject a) => (a["id"]!.ToString(), a["fields"]!.Value<string>("name") + " · " + LocationName(a.Value<long>("locationId")));
            internal void SetBusy(bool busy)
            {
                foreach (var c in controls.Children.OfType<Control>().Concat(actions.Children.OfType<Control>())) c.IsEnabled = !busy;
                // These two stay disabled while resources are unsupported, even when not busy.
                location.IsEnabled = typedRoom.IsEnabled = !busy && resourceSupported;
            }
            /// <summary>
            /// A booking is kept when it shares the child, teacher or room with the term, fits its
            /// scope and date, is active unless "all" is set, is not cancelled, and matches the
            /// option when one is given.
            /// </summary>
            internal JObject[] Filter(JObject term) => bookings.Where(x =>
                (ChildId(x) == term.Value<long>("child_id") || x.Value<long>("teacher_id") == term.Value<long>("teacher_id") || page.F(x, "room_id") == term.Value<string>("room_id")) &&
                TermMatches(page.F(x, "term_id"), term.Value<string>("scope"), term.Value<string>("date")) && (page.F(x, "status")=="active" || term.Value<bool>("all")) && page.F(x, "status")!="cancelled" && (string.IsNullOrWhiteSpace(term.Value<string>("option")) || page.F(x, "kindergarten_option")==term.Value<string>("option"))).ToArray();
            /// <summary>
            /// The child is resolved through the booking's enrollment row, and long.Parse throws if
            /// that field is not a whole number.
            /// </summary>
            internal long ChildId(JObject booking) => long.Parse(page.F(FindRow("ec_enrollments", booking, "enrollment_id"), "child_id"), System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
