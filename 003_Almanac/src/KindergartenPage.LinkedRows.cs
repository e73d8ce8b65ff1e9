/*
 * Shows a dialog listing one module's child rows for a parent record, then passes the chosen row,
 * or none for a new record, to EditAsync. Rows come from the portal service, are filtered by
 * userParentId against the parent's id, and are sorted by the numeric sequence field. The busy
 * flag blocks overlapping runs and is cleared before the editor opens.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;

namespace Almanac
{
    public sealed partial class KindergartenPage : Page
    {
        private async System.Threading.Tasks.Task ViewRowsAsync(string module, JObject parent)
        {
            if (_busy)
            {
                return;
            }
            SetBusy(true, false);
            JObject selected = null;
            bool openNew = false;
            try
            {
                var data = await _service.PortalAsync("references", new JObject { ["modules"] = new JArray(module) });
                // A missing or non-integer sequence sorts as 0; both ids fall back to empty
                // strings, so a row with no userParentId matches a parent with no id.
                var rows = data["references"][module].OfType<JObject>().Where(row => (row["userParentId"]?.ToString() ?? "") == (parent["id"]?.ToString() ?? "")).OrderBy(row => int.TryParse(row["fields"]?["sequence"]?.ToString(), out var value) ? value : 0).ToList();
                var definition = KindergartenService.CenterDefinitions.OfType<JObject>().First(item => item.Value<string>("key") == module);
                var content = new StackPanel { Spacing = 12 };
                // An archived parent gets empty primary text, which hides the button so no new
                // record can be started.
                var dialog = new ContentDialog { XamlRoot = XamlRoot, RequestedTheme = ActualTheme, Title = T(definition.Value<string>("mk")), Content = new ScrollViewer { Content = content, MaxHeight = 560 }, PrimaryButtonText = parent.Value<string>("state") == "archived" ? "" : T("Нов запис"), CloseButtonText = T("Затвори") };
                foreach (var row in rows)
                {
                    Button item = new Button { Content = $"#{row["id"]} · {row["fields"]?["title"]}", HorizontalAlignment = HorizontalAlignment.Stretch };
                    // ShowAsync then returns None, so openNew stays false and the clicked row is
                    // edited instead.
                    item.Click += (_, _) =>
                    {
                        selected = row;
                        dialog.Hide();
                    };
                    content.Children.Add(item);
                }
                if (rows.Count == 0)
                {
                    content.Children.Add(new TextBlock { Text = T("Нема записи.") });
                }
                openNew = await dialog.ShowAsync() == ContentDialogResult.Primary;
            }
            catch (Exception ex)
            {
                _status.Message = T(ex.Message);
                _status.IsOpen = true;
            }
            finally
            {
                SetBusy(false, false);
            }
            // New and existing records get the parent key and a cloned copy of the parent's year
            // as defaults.
            var defaults = new JObject { [CenterLessonControls.ParentKey(module)] = parent["id"].ToString() };
            var year = parent["fields"]?["year"];
            if (year != null)
            {
                defaults["year"] = year.DeepClone();
            }
            if (openNew || selected != null)
            {
                await EditAsync(selected, module, defaults);
            }
        }
    }
}
