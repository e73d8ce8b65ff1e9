/*
 * Builds and shows a modal dialog for editing an institution's ownership type and its list of
 * languages, backed by a portal service. The dialog loads its options once up front, and again
 * after each language add or delete, which redraws the language rows. Every server action goes
 * through the shared Do helper. Do lets only one action run at a time and, after an edit conflict,
 * blocks all further actions. Only a successful ownership save closes the dialog through the
 * primary button.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace Almanac
{
    // Institution settings: ownership plus the languages used.
    internal static class NativeGroupSettings
    {
        internal static async Task ShowAsync(
            KindergartenService service, XamlRoot root, ElementTheme theme,
            Func<string, string> t)
        {
            var data = await service.PortalAsync("group_options", null);
            var panel = new StackPanel { Spacing = 12 };
            var languages = new StackPanel { Spacing = 8 };

            var ownership = new ComboBox { Header = t("Јавна / приватна установа"), HorizontalAlignment = HorizontalAlignment.Stretch };
            foreach (var (key, label) in new[]
            {
                ("public", "Јавна"),
                ("private", "Приватна"),
            })
            {
                var item = new ComboBoxItem { Content = t(label), Tag = key };
                ownership.Items.Add(item);
                // The stored ownership is preselected by matching its tag. If the settings are
                // missing or hold another value, nothing is selected and a save fails the
                // required-fields check.
                if (data["settings"]?.Value<string>("ownership") == key)
                {
                    ownership.SelectedItem = item;
                }
            }
            panel.Children.Add(ownership);

            // Rebuilds the language rows from the current data each time. Because the local
            // function captures the variable, it sees any reload assigned later.
            void Render()
            {
                languages.Children.Clear();
                foreach (var language in (data["languages"] as JArray ?? new JArray())
                    .OfType<JObject>())
                {
                    var row = new FlowPanel { Spacing = 8 };
                    row.Children.Add(new TextBlock { Text = language.Value<string>("name") });

                    var delete = new Button { Content = t("Избриши") };
                    delete.Click += async (_, __) => await Do(async () =>
                    {
                        // Sends the id and revision from the snapshot that built this row, so the
                        // server can refuse a delete made against a changed record.
                        await service.PortalAsync("language_delete", new JObject
                        {
                            ["id"] = language["id"],
                            ["revision"] = language["revision"],
                        });
                        data = await service.PortalAsync("group_options", null);
                        Render();
                    });
                    row.Children.Add(delete);
                    languages.Children.Add(row);
                }
            }

            // A language is added by name.
            panel.Children.Add(languages);
            var name = new TextBox { Header = t("Јазик") };
            var add = new Button { Content = t("Додај јазик") };
            panel.Children.Add(name);
            panel.Children.Add(add);
            var error = new InfoBar { IsClosable = true };
            panel.Children.Add(error);


            // Shared by every action. busy prevents overlapping requests, and conflicted
            // permanently stops new ones once an edit conflict is detected.
            bool busy = false;
            bool conflicted = false;
            // A revised institution refuses the save and the edit
            // waits for a reload.
            ContentDialog dialog = null;

            add.Click += async (_, __) =>
            {
                await Do(async () =>
                {
                    // Blank or whitespace names are refused before any request is made. The name
                    // is trimmed before it is sent.
                    if (string.IsNullOrWhiteSpace(name.Text)) throw new InvalidOperationException(t("Пополнете ги задолжителните полиња."));
                    await service.PortalAsync("language_add", new JObject
                    {
                        ["name"] = name.Text.Trim(),
                    });
                    name.Text = "";
                    data = await service.PortalAsync("group_options", null);
                    Render();
                });
            };

            // Runs one action at a time and reports its outcome in the info bar. A call made while
            // busy or conflicted returns silently without running.
            async Task Do(Func<Task> action)
            {
                if (busy || conflicted) return;
                // Disabling hit testing blocks further clicks in the panel while the request is
                // pending. The finally block restores it.
                busy = true; panel.IsHitTestVisible = false;
                try
                {
                    await action();
                    error.IsOpen = false;
                }
                catch (Exception ex)
                {
                    if (EditConflicts.IsConflict(ex))
                    {
                        conflicted = true;
                        EditConflictPresentation.Freeze(panel);
                        // The dialog is created after the first Render, so it can still be null
                        // here. On a conflict, saving is disabled and the close button invites
                        // going back to reload.
                        if (dialog != null)
                        {
                            dialog.IsPrimaryButtonEnabled = false;
                            dialog.CloseButtonText = t("Назад и освежи");
                        }
                    }
                    error.Message = t(ex.Message);
                    error.IsOpen = true;
                    error.Severity = InfoBarSeverity.Error;
                }
                finally { busy = false; panel.IsHitTestVisible = true; }
            }

            Render();
            dialog = new ContentDialog
            {
                XamlRoot = root, RequestedTheme = theme,
                Title = t("Поставки на установата"),
                Content = new ScrollViewer { Content = panel, MaxHeight = 560 },
                PrimaryButtonText = t("Зачувај"), CloseButtonText = t("Затвори"),
            };
            // Prevents the dialog from closing in the middle of a request.
            dialog.Closing += (_, e) => { if (busy) e.Cancel = true; };
            dialog.PrimaryButtonClick += async (_, e) =>
            {
                // The dialog stays open by default. It closes only if the save below completes,
                // and the deferral holds the decision until then.
                e.Cancel = true;
                if (busy) return;
                var deferral = e.GetDeferral();
                try
                {
                    bool saved = false;
                    await Do(async () =>
                    {
                        var key = (ownership.SelectedItem as ComboBoxItem)?.Tag?.ToString();
                        // An ownership choice is required. With nothing selected, the save is
                        // refused and its message is shown in the info bar.
                        if (string.IsNullOrEmpty(key)) throw new InvalidOperationException(t("Пополнете ги задолжителните полиња."));
                        await service.PortalAsync("institution_save", new JObject
                        {
                            ["ownership"] = key,
                            ["revision"] = data["settings"]?["revision"],
                        });
                        saved = true;
                    });
                    // saved stays false when Do skipped the action or it threw, so the dialog
                    // remains open.
                    e.Cancel = !saved;
                }
                finally { deferral.Complete(); }
            };
            await dialog.ShowAsync();
        }
    }
}
