/*
 * Builds a button that shows the chosen staff member and opens a flyout for picking one from a
 * searchable list or creating one through a form generated from a field definition. All state
 * lives in locals that the nested functions share: rows holds the staff JSON objects, the button's
 * Tag holds the selected id, and the busy and uncertain flags gate every action. Root draws the
 * search-and-pick view and Form replaces it with the creation form. Both end in Choose, which
 * stores the id, redraws the button and closes the flyout. One error TextBlock is moved between
 * the two views.
 */
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using TranslateX;

namespace Almanac
{
    static class TeacherSelector
    {
        internal static Button Create(KindergartenService service, IReadOnlyList<JObject> teachers,
            JObject definition, JArray periods, string value, string period, LanguageX language)
        {
            // Copied into a new list so that a refresh can replace it and a save can append to it
            // without changing the caller's collection.
            var rows = teachers.ToList();
            // Tag starts as the given value and afterwards holds the selected id as a string; the
            // selection is exposed only through Tag.
            var button = new Button { Tag = value, MinHeight = 72, HorizontalAlignment = HorizontalAlignment.Stretch, HorizontalContentAlignment = HorizontalAlignment.Stretch };
            var body = new StackPanel { Spacing = 14, MinWidth = 340, MaxWidth = 460 };
            var flyout = new Flyout { Content = body, Placement = FlyoutPlacementMode.Full, LightDismissOverlayMode = LightDismissOverlayMode.On };
            button.Flyout = flyout;
            // busy is true while a network call runs. uncertain is set when a save fails, because
            // the record may exist on the server, and it blocks adding and saving until a
            // successful refresh clears it.
            var busy = false;
            var uncertain = false;
            // Shared by both views, so its text stays in place across view switches until it is
            // overwritten.
            var error = new TextBlock { TextWrapping = TextWrapping.Wrap };
            string Tx(string s) => KindergartenService.Translate(s, language);
            // Uses fields.full_name, then fields.title, otherwise an empty string.
            string TName(JObject p) => p["fields"]?.Value<string>("full_name") ?? p["fields"]?.Value<string>("title") ?? "";

            void Render()
            {
                var panel = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 14 };
                panel.Children.Add(new FontIcon { Glyph = "\uE716", VerticalAlignment = VerticalAlignment.Center });
                var text = new StackPanel { Spacing = 4 };
                text.Children.Add(new TextBlock { Text = Tx("Одговорен наставник") });
                // Compares ids as strings against Tag. If nothing matches, for example when value
                // is null or unknown, only the label is shown.
                var row = rows.FirstOrDefault(r => r["id"].ToString() == button.Tag?.ToString());
                if (row != null) text.Children.Add(new TextBlock { Text = TName(row), FontWeight = FontWeights.SemiBold, Foreground = (Brush)Application.Current.Resources["AccentTextFillColorPrimaryBrush"] });
                panel.Children.Add(text);
                button.Content = panel;
            }

            void Choose(JObject row)
            {
                // The id is stored as a string so that the lookup in Render matches whether the
                // JSON id is a number or a string.
                button.Tag = row["id"].ToString();
                Render();
                flyout.Hide();
            }

            void Root()
            {
                // Each call rebuilds the view from new controls, so handlers attached in earlier
                // passes stay on discarded controls.
                body.Children.Clear();
                var search = new TextBox { PlaceholderText = Tx("Пребарај наставник") };
                body.Children.Add(search);
                var commands = new FlowPanel { Spacing = 8 };
                body.Children.Add(commands);
                var add = new Button { Content = Tx("Додај наставник"), MinHeight = 44 };
                commands.Children.Add(add);
                add.Click += (_, _) => { if (!busy && !uncertain) Form(); };
                var refresh = new Button { Content = Tx("Освежи"), MinHeight = 44 };
                commands.Children.Add(refresh);
                refresh.Click += async (_, _) =>
                {
                    if (busy) return;
                    busy = true;
                    try
                    {
                        var response = await service.PortalAsync("references", new JObject { ["modules"] = new JArray("ec_staff") });
                        // The server list replaces the local one. It settles whether a failed save
                        // was stored, so uncertain can be cleared. Root then rebuilds the view and
                        // drops the search text.
                        rows = [.. response["references"]["ec_staff"].OfType<JObject>()];
                        uncertain = false;
                        Root();
                    }
                    catch (Exception err) { error.Text = Tx(err.Message); }
                    finally { busy = false; }
                };
                var list = new ListView { MaxHeight = 320, SelectionMode = ListViewSelectionMode.Single, IsItemClickEnabled = true };
                body.Children.Add(list);
                // After Form, the error block still sits inside the form panel, and an element can
                // have only one parent, so it is detached first.
                if (error.Parent is Panel owner) owner.Children.Remove(error);
                body.Children.Add(error);
                var confirm = new Button { Content = Tx("Избери"), IsEnabled = false, MinHeight = 44 };
                AutomationProperties.SetAutomationId(confirm, "TeacherConfirmSelection");
                // Selection is possible only when a row is selected and no call is running.
                list.SelectionChanged += (_, _) => confirm.IsEnabled = !busy && list.SelectedItem is ListViewItem { Tag: JObject };
                confirm.Click += (_, _) => { if (!busy && list.SelectedItem is ListViewItem { Tag: JObject row }) Choose(row); };
                body.Children.Add(confirm);
                void Fill()
                {
                    list.Items.Clear();
                    // The filter is a case-insensitive substring match on the trimmed search text,
                    // so an empty search lists every row.
                    foreach (var row in rows.Where(r => TName(r).Contains(search.Text.Trim(), StringComparison.OrdinalIgnoreCase)))
                        list.Items.Add(new ListViewItem { Content = TName(row), Tag = row, MinHeight = 48 });
                }
                search.TextChanged += (_, _) => Fill();
                // A click picks the row at once; the confirm button offers the same result through
                // selection.
                list.ItemClick += (_, e) => { if (!busy && e.ClickedItem is ListViewItem { Tag: JObject row }) Choose(row); };
                Fill();
            }

            void Form()
            {
                body.Children.Clear();
                var fields = new Dictionary<string, Control>();
                var form = new StackPanel { Spacing = 10 };
                body.Children.Add(new ScrollViewer { Content = form, MaxHeight = 380 });
                // title is skipped because it is derived from full_name when saving. year gets the
                // period selector, fields with options get a ComboBox whose items carry the option
                // value in Tag, and all other fields get a TextBox.
                foreach (var meta in definition["fields"].OfType<JObject>().Where(f => f.Value<string>("key") != "title"))
                {
                    var key = meta.Value<string>("key");
                    // Required fields are only marked with an asterisk; no check is made here.
                    var header = Tx(meta.Value<string>("mk")) + (meta.Value<bool>("required") ? " *" : "");
                    Control input;
                    if (key == "year") input = CenterPeriodDialogs.Selector(periods, period, header, false, true, false, service.SelectionScope);
                    else if (meta["options"] is JArray options)
                    {
                        var combo = new ComboBox { Header = header, HorizontalAlignment = HorizontalAlignment.Stretch };
                        foreach (var option in options.OfType<JObject>())
                            combo.Items.Add(new ComboBoxItem { Content = Tx(option.Value<string>("mk")), Tag = option.Value<string>("value") });
                        input = combo;
                    }
                    else input = new TextBox { Header = header, MaxLength = 12000 };
                    fields[key] = input;
                    form.Children.Add(input);
                }
                form.Children.Add(error);
                var save = new Button { Content = Tx("Зачувај и избери"), MinHeight = 48, HorizontalAlignment = HorizontalAlignment.Stretch, Style = (Style)Application.Current.Resources["AccentButtonStyle"] };
                body.Children.Add(save);
                save.Click += async (_, _) =>
                {
                    if (busy || uncertain) return;
                    busy = true;
                    save.IsEnabled = false;
                    try
                    {
                        var values = new JObject();
                        foreach (var (key, input) in fields)
                            values[key] = input is TextBox text ? text.Text.Trim() : (((input as ComboBox)?.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "");
                        // Copies full_name, or stores "" when the definition has no full_name
                        // field.
                        values["title"] = values["full_name"]?.ToString() ?? "";
                        var row = await service.SendAsync("save", "ec_staff", values, 0, 0, "", 0, "", "", null);
                        // Appended locally so that Render can find the new row by id without a
                        // refresh.
                        rows.Add(row);
                        Choose(row);
                    }
                    catch (Exception err)
                    {
                        error.Text = Tx(err.Message) + " " + Tx("Освежи пред повторен обид.");
                        // The request may have reached the server, so further saves are blocked
                        // until the list is refreshed.
                        uncertain = true;
                    }
                    finally
                    {
                        busy = false;
                        // After a failure the button stays disabled; the way out is Cancel, then a
                        // refresh.
                        save.IsEnabled = !uncertain;
                    }
                };
                var back = new Button { Content = Tx("Откажи") };
                // Ignored while a save is running, so the form cannot be swapped out mid-request.
                back.Click += (_, _) => { if (!busy) Root(); };
                body.Children.Add(back);
            }

            // Builds the flyout content before first use, then sets the button's initial content
            // from value.
            Root();
            Render();
            return button;
        }
    }
}
