/*
 * Shows and edits kindergarten periods: a period picker built from a JSON period list, and a
 * management dialog that loops until the user closes it without choosing anything. In ManageAsync,
 * each card button records the chosen period and action in local variables, then hides the dialog.
 * The loop passes them to ChangeAsync, which asks for any needed input or confirmation, posts the
 * action through PortalAsync and returns the refreshed "items" array. That array becomes the list
 * for the next pass. If a change fails, the error is shown and the list is reloaded from the
 * portal before the dialog reopens.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using System.Threading.Tasks;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using TranslateX;

namespace Almanac
{
    internal static class CenterPeriodDialogs
    {
        /// <summary>
        /// Builds a period picker whose item tags hold period names, with an empty tag for the
        /// leading entry. With all, the leading entry reads as the label itself; with optional, it
        /// reads "—". Archived periods are left out unless all is set, or existing is set and the
        /// period's name equals value. For example, with value "A", existing true and all false, an
        /// archived period "A" is still listed and selected.
        /// </summary>
        internal static ComboBox Selector(JArray periods, string value, string label, bool all = false, bool optional = false,
            bool existing = false, IdentityScope scope = null, bool compact = false)
        {
            var box = new ComboBox { Header = compact ? null : label, HorizontalAlignment = HorizontalAlignment.Stretch, MinHeight = compact ? 0 : 48 };
            // With a scope, the period references are registered first and IdentitySelection
            // builds each item below instead of a plain ComboBoxItem.
            if (scope != null) { PeriodReference.List(scope, periods.OfType<JObject>()); IdentitySelection.ExpectPeriod(box, scope); }
            if (all || optional) box.Items.Add(new ComboBoxItem { Content = all ? label : "—", Tag = "" });
            foreach (var p in periods.OfType<JObject>().Where(p => all || !p.Value<bool>("archived")
                || existing && p.Value<string>("name") == value))
            {
                var name = p.Value<string>("name")!;
                object content = name;
                // Compact items show only the name; full items add a smaller date range line when
                // a start date exists.
                if (!compact) {
                    var content_stack = new StackPanel { Spacing = 3 };
                    content_stack.Children.Add(new TextBlock { Text = name, FontWeight = FontWeights.SemiBold });
                    if (!string.IsNullOrEmpty(p.Value<string>("start")))
                        content_stack.Children.Add(new TextBlock { Text = $"{p["start"]} – {p["end"]}", FontSize = 12 });
                    content = content_stack;
                }
                ComboBoxItem item = scope == null ? new ComboBoxItem { Content = content, Tag = name }
                    : IdentitySelection.Period(box, scope, p, content);
                box.Items.Add(item);
                // Selection matches by name, so if names repeat, the last match wins.
                if (name == value) box.SelectedItem = item;
            }
            // An empty value selects the leading all or "—" entry, which is only present when all
            // or optional is set.
            if (value == "" && (all || optional)) box.SelectedIndex = 0;
            // A saved value that matched no listed period still gets a disabled item, so the box
            // shows it instead of appearing blank.
            if (existing && value != "" && box.SelectedItem == null) {
                ComboBoxItem item = scope == null ? new ComboBoxItem { Content = value, Tag = value, IsEnabled = false }
                    : IdentitySelection.HistoricalPeriod(box, scope, value);
                box.Items.Add(item);
                box.SelectedItem = item;
            }
            // Existing records are shown read-only; the box only displays the stored period.
            if (existing) box.IsEnabled = false;
            return box;
        }

        /// <summary>
        /// Returns the latest period list once the user closes the dialog without taking an action.
        /// </summary>
        internal static async Task<JArray?> ManageAsync(KindergartenService service, XamlRoot root, ElementTheme theme, LanguageX language)
        {
            string Translate(string s) => KindergartenService.Translate(s, language);
            JArray periods = (JArray)(await service.PortalAsync("periods"))["items"]!;
            // Each pass builds a new dialog from the current periods, so changes from the previous
            // pass appear.
            while (true)
            {
                var content = new StackPanel { Spacing = 12 };
                // Set by the card buttons; both stay null when the user simply closes the dialog.
                JObject? selected = null; string? action = null;
                var dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = Translate("Периоди"),
                    Content = new ScrollViewer { Content = content, MaxHeight = 480 }, PrimaryButtonText = Translate("Нов период"), CloseButtonText = Translate("Затвори") };
                var archived = new CheckBox { Content = Translate("Прикажи и архивирани записи"), VerticalAlignment = VerticalAlignment.Center };
                var list = new StackPanel { Spacing = 12 };
                void Refill()
                {
                    list.Children.Clear();
                    foreach (var p in periods.OfType<JObject>().Where(p => archived.IsChecked == true || !p.Value<bool>("archived")))
                    {
                        var card = new StackPanel { Spacing = 8 };
                        card.Children.Add(new TextBlock { Text = p.Value<string>("name"), FontSize = 18, FontWeight = FontWeights.SemiBold });
                        card.Children.Add(new TextBlock { Text = !string.IsNullOrEmpty(p.Value<string>("start")) ? $"{p["start"]} – {p["end"]}" : Translate("Дополнете ги датумите") });
                        if (p.Value<bool>("current")) card.Children.Add(new TextBlock { Text = Translate("Тековен"), Foreground = (Brush)Application.Current.Resources["AccentTextFillColorPrimaryBrush"] });
                        if (p.Value<bool>("archived")) card.Children.Add(new TextBlock { Text = Translate("Архивиран") });
                        var tools = new FlowPanel { Spacing = 8 };
                        card.Children.Add(tools);
                        void Tool(string text, string op)
                        {
                            var button = new Button { Content = Translate(text), MinHeight = 40 };
                            // Hiding makes ShowAsync return without the primary result, so action
                            // alone tells the loop what was chosen.
                            button.Click += (_, _) => { selected = p; action = op; dialog.Hide(); };
                            tools.Children.Add(button);
                        }
                        // Archived periods get only the restore button, the current period gets
                        // only dates, and all others get dates, make current and archive.
                        if (!p.Value<bool>("archived")) Tool("Датуми", "period_save");
                        if (!p.Value<bool>("current"))
                        {
                            if (!p.Value<bool>("archived")) Tool("Тековен", "period_current");
                            // Archiving and restoring send the same action; the portal decides
                            // which way to toggle.
                            Tool(p.Value<bool>("archived") ? "Врати" : "Архивирај", "period_archive");
                        }
                        list.Children.Add(new Border { Style = (Style)Application.Current.Resources["AlmanacCardStyle"], Padding = new Thickness(16), Child = card });
                    }
                    // Shown when nothing passes the archived filter, including an empty list.
                    if (list.Children.Count == 0) list.Children.Add(new TextBlock { Text = Translate("Нема периоди. Додај го првиот период."), TextWrapping = TextWrapping.Wrap });
                }
                content.Children.Add(archived); content.Children.Add(list);
                archived.Checked += (_, _) => Refill(); archived.Unchecked += (_, _) => Refill(); Refill();
                // The primary button creates a new period: selected stays null, so ChangeAsync
                // opens an empty form.
                if (await dialog.ShowAsync() == ContentDialogResult.Primary) action = "period_save";
                if (action == null) return periods;
                // A null result means the user cancelled the inner dialog, so the current list is
                // kept.
                try { JArray? next = await ChangeAsync(service, root, theme, language, action, selected); periods = next ?? periods; }
                catch (Exception ex) { await new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = Translate("Периоди"), Content = Translate(ex.Message), CloseButtonText = Translate("Затвори") }.ShowAsync(); periods = (JArray)(await service.PortalAsync("periods"))["items"]!; }
            }
        }

        /// <summary>
        /// Returns the portal's updated period list, or null when the user cancels. The id and
        /// revision are sent as 0 for a new period.
        /// </summary>
        internal static async Task<JArray?> ChangeAsync(KindergartenService service, XamlRoot root, ElementTheme theme, LanguageX language,
            string action, JObject? selected)
        {
            string Translate(string s) => KindergartenService.Translate(s, language);
            var data = new JObject { ["id"] = selected?.Value<long>("id") ?? 0, ["revision"] = selected?.Value<int>("revision") ?? 0 };
            if (action == "period_save")
            {
                // An existing period's name is read-only; only new periods get a name here.
                var name = new TextBox { Header = Translate("Назив"), Text = selected?.Value<string>("name") ?? "", MaxLength = 30,
                    IsReadOnly = selected != null };
                var start = new CalendarDatePicker { Header = Translate("Почеток"), HorizontalAlignment = HorizontalAlignment.Stretch };
                var end = new CalendarDatePicker { Header = Translate("Крај"), HorizontalAlignment = HorizontalAlignment.Stretch };
                ValueControls.Apply(start, language); ValueControls.Apply(end, language);
                start.Date = AlmanacValues.PickerDate(selected?.Value<string>("start"));
                end.Date = AlmanacValues.PickerDate(selected?.Value<string>("end"));
                // A period that is already current cannot be unset here, so its box stays checked
                // and disabled.
                var current = new CheckBox { Content = Translate("Постави како тековен"), IsChecked = selected?.Value<bool>("current") ?? false,
                    IsEnabled = selected?.Value<bool>("current") != true };
                var stack = new StackPanel { Spacing = 14 };
                stack.Children.Add(name); stack.Children.Add(start); stack.Children.Add(end); stack.Children.Add(current);
                var error = new TextBlock { TextWrapping = TextWrapping.Wrap };
                stack.Children.Add(error);
                var dialog = new ContentDialog { XamlRoot = root, RequestedTheme = theme,
                    Title = Translate(selected == null ? "Нов период" : "Датуми на периодот"), Content = stack,
                    PrimaryButtonText = Translate("Зачувај"), CloseButtonText = Translate("Откажи") };
                // Cancelling the click keeps the dialog open with an error. For example, start
                // 2024-09-01 and end 2024-08-31 fail because end < start; equal dates pass.
                dialog.PrimaryButtonClick += (_, args) => { if (string.IsNullOrWhiteSpace(name.Text) || start.Date == null || end.Date == null || end.Date < start.Date) { args.Cancel = true; error.Text = Translate("Внесете валиден почеток и крај на периодот."); } };
                if (await dialog.ShowAsync() != ContentDialogResult.Primary) return null;
                // Dates are sent as invariant yyyy-MM-dd strings, whatever the UI language.
                data["name"] = name.Text.Trim(); data["start"] = start.Date!.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                data["end"] = end.Date!.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture); data["current"] = current.IsChecked == true;
            }
            // Archive and restore ask for confirmation with the period's name; declining returns
            // null and nothing is sent.
            if (action == "period_archive" && await new ContentDialog { XamlRoot = root, RequestedTheme = theme, Title = Translate("Потврди"), Content = selected!.Value<string>("name"),
                PrimaryButtonText = Translate("Потврди"), CloseButtonText = Translate("Откажи") }.ShowAsync() != ContentDialogResult.Primary) return null;
            // Making a period current skips every prompt and sends only its id and revision.
            return (JArray?)(await service.PortalAsync(action, data))["items"];
        }
    }
}
