/*
 * Small holder classes capture the page together with controls, keys and delegates, so that their
 * methods can serve as event handlers and async callbacks for the admission case list, the Rooty
 * chat panel, embedded printing and back navigation. Most of them keep a page reference and call
 * back into it (_service, Run, SwitchAsync, LoadSectionAsync) instead of holding logic of their
 * own. The state they share lives on the page: forward history, the back-action map, the chat
 * history and its preferences. Their fields are public and set by whoever creates them, so they
 * must be filled before any method runs.
 */
using Microsoft.UI.Text;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Animation;
using Microsoft.UI.Xaml.Printing;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Markup;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using System.Diagnostics;
using TranslateX;

namespace Almanac;

public sealed partial class NativeWorkspacePage : IComponentConnector
{
    private sealed partial class ShowAdmissionCases
    {
        public async Task OpenAdmissionAsync()
        {
            // The record is fetched by id first, and only then is AdmissionDetailAsync called,
            // with the scope's back callback.
            var admission = await admissionScope.page._service.PortalAsync("admission_get", new JObject { ["id"] = id });
            await admissionScope.page.AdmissionDetailAsync(admission, admissionScope.back);
        }
    }
    private sealed class AdmissionCasesScope
    {
        public Dictionary<string, FlowPanel> groups;
        public NativeWorkspacePage page;
        public Func<Task> refreshAction;
        public Func<Task> logoutAction;
        /// <summary>
        /// Returns the cached panel for name. On first use it builds a translated size-20 semibold
        /// heading above a new FlowPanel, appends that block to _records and caches the panel.
        /// Groups therefore appear in the order their names are first requested, and a repeated
        /// name adds nothing.
        /// </summary>
        internal FlowPanel GetGroup(string name)
        {
            if (groups.TryGetValue(name, out var value))
            {
                return value;
            }

            var stackPanel = new StackPanel { Spacing = 12, Margin = new Thickness(0, 16, 0, 0) };
            var textBlock = page.Text(page.T(name), 20);
            textBlock.FontWeight = FontWeights.SemiBold;
            stackPanel.Children.Add(textBlock);
            var flowPanel = new FlowPanel { Spacing = 12 };
            stackPanel.Children.Add(flowPanel);
            page._records.Children.Add(stackPanel);
            groups.Add(name, flowPanel);
            return flowPanel;
        }

        internal Task List()
        {
            return page.Run(LoadPeriods, true);
        }

        internal Task LoadPeriods()
        {
            return page.CenterPeriodsAsync(null, false);
        }

        internal async Task LogoutClicked()
        {
            // Only the primary button confirms; closing or cancelling leaves the session alone.
            // LogoutRequested is raised only after SignOutAsync has completed.
            if (await new ContentDialog { XamlRoot = page.XamlRoot, RequestedTheme = page.ActualTheme, Title = page.T("Дали сакаш да се одјавиш?"), PrimaryButtonText = page.T("Одјави се"), CloseButtonText = page.T("Откажи") }.ShowAsync() == ContentDialogResult.Primary)
            {
                await AlmanacApiClient.SignOutAsync(page._navigation.User);
                page.LogoutRequested?.Invoke(page, EventArgs.Empty);
            }
        }
    }
    private sealed class OpenCasesSwitch
    {
        public string key;
        public AdmissionCasesScope scope;
        /// <summary>
        /// Compares the item's Tag text with key, so an item without a Tag never matches.
        /// </summary>
        internal bool MatchesKey(ComboBoxItem i)
        {
            return i.Tag?.ToString() == key;
        }

        internal Task Switch()
        {
            return scope.page.SwitchAsync(key, true);
        }
    }
    private sealed class OpenCasesRequest
    {
        public string key;
        public AdmissionCasesScope scope;
        internal Task Open()
        {
            // Raises OpenRequested with the key instead of switching in place, then completes at
            // once to fit Func<Task> callers.
            scope.page.OpenRequested?.Invoke(scope.page, key);
            return Task.CompletedTask;
        }
    }
    private sealed class LinkLauncher
    {
        public string address;
        public async Task LaunchAsync()
        {
            // new Uri throws UriFormatException when address is not an absolute URI, and the
            // exception reaches whoever awaits this.
            await Windows.System.Launcher.LaunchUriAsync(new Uri(address));
        }
    }
    private sealed class NewAsyncAction
    {
        public Button button;
        public NativeWorkspacePage page;
        public Func<Task> action;
        public async Task RunAsync()
        {
            // The button stays disabled while a run is awaiting, so clicks that arrive during that
            // time are dropped rather than starting the action twice.
            if (!button.IsEnabled) return;
            if (!page._restoringHistory)
            {
                // A new action discards forward history, except while _restoringHistory is set.
                page._forwardHistory.Clear();
            }
            button.IsEnabled = false;
            try
            {
                await action();
            }
            catch (Exception exception)
            {
                // Errors are reported through the page instead of escaping. This matters because
                // OnNewAsyncActionEvent is async void, where an unhandled exception would be
                // rethrown on the UI context.
                page.Error(exception);
            }
            finally
            {
                // Runs on success and on failure alike, so an error never leaves the button
                // disabled.
                button.IsEnabled = true;
            }
        }
        public async void OnNewAsyncActionEvent(object s, RoutedEventArgs e)
        {
            await RunAsync();
        }
    }
    private sealed class ChatbotScope
    {
        public StackPanel log;
        public NativeWorkspacePage page;
        public TextBox input;
        public StackPanel panel;
        public CheckBox sound;
        public CheckBox motion;
        public Func<Task> onSent;
        internal void ShowRootyMessages()
        {
            // Rebuilds the log from scratch. Entries that are not JObjects are skipped, and every
            // role other than assistant gets the translated user label.
            log.Children.Clear();
            foreach (JObject message in page._rootyMessages.OfType<JObject>())
            {
                log.Children.Add(page.Text((message.Value<string>("role") == "assistant" ? "Rooty" : page.T("Ти")) + ": " + message.Value<string>("content"), 15));
            }
        }
        internal Task SendRootyMessage()
        {
            // The delegate is built once and cached in onSent by ??=, so later sends reuse it.
            return page.Run(onSent ??= async () =>
            {
                var value = input.Text.Trim();
                // Whitespace-only input sends nothing and leaves the box as typed.
                if (value == "")
                {
                    return;
                }
                // Only the last nine messages, the new one included, are sent. For example, with
                // 12 stored messages the newest 8 plus the new one go out.
                var text = page._rootyMessages.Concat(new[]
                {
                    new JObject { ["role"] = "user", ["content"] = value }
                }).TakeLast(9);
                var messages = new JArray(text.Select(message => message.DeepClone()));
                var result = await page._rooty.SendAsync("ask", page.RootyLanguage(), messages);
                // If the page was disposed while waiting for the reply, the answer is dropped and
                // no UI is touched.
                if (page._disposed)
                {
                    return;
                }
                messages.Add(new JObject { ["role"] = "assistant", ["content"] = result.Value<string>("answer") });
                // History becomes the sent window plus the answer, so after a send it holds at
                // most ten messages. The input is cleared only here, which keeps the text if
                // SendAsync throws.
                page._rootyMessages = messages;
                input.Text = "";
                ShowRootyMessages();
                if (result["usage"] is JObject usage)
                {
                    // A new line is appended on every send. total_tokens is preferred and
                    // totalTokens is the fallback; when both are missing, nothing follows the
                    // colon.
                    panel.Children.Add(page.Text(page.T("Потрошувачка на токени") + ": " + (usage["total_tokens"] ?? usage["totalTokens"]), 15));
                }
            }, true);
        }
        internal Task ResetRooty()
        {
            // The new service gets its own deep copy of the profile, separate from page._profile,
            // and the history, log and input are then reset.
            page._rooty = new NativeRootyService(page._navigation.User, page._navigation.School.Company_ID, page._navigation.School.Role, (JObject)page._profile.DeepClone());
            page._rootyMessages = [];
            ShowRootyMessages();
            input.Text = "";
            return Task.CompletedTask;
        }
        internal void SavePreferences()
        {
            // Both boxes are written whenever either one toggles, and an indeterminate (null)
            // state is saved as false.
            page._rootyPreferences["sound"] = sound.IsChecked.GetValueOrDefault();
            page._rootyPreferences["motion"] = motion.IsChecked.GetValueOrDefault();
            page.SaveRootyPreferences();
        }
        internal void sound_Checked(object s, RoutedEventArgs a)
        {
            SavePreferences();
        }
        internal void motion_Checked(object s, RoutedEventArgs a)
        {
            SavePreferences();
        }
        internal void sound_Unchecked(object s, RoutedEventArgs a)
        {
            SavePreferences();
        }
        internal void motion_Unchecked(object s, RoutedEventArgs a)
        {
            SavePreferences();
        }
    }
    private sealed class EmbeddedPrintScope
    {
        public NativeWorkspacePage page;
        public LanguageX printLanguage;
        public HashSet<string> permitted;
        public Func<JProperty, bool> notPermittedFilter;
        internal string TranslateForPrint(string value)
        {
            return KindergartenService.Translate(value, printLanguage);
        }

        /// <summary>
        /// True when the property name is absent from permitted, matched with that set's comparer.
        /// </summary>
        internal bool IsNotPermitted(JProperty p)
        {
            return !permitted.Contains(p.Name);
        }
    }
    private sealed class EmbeddedPrintTemplate
    {
        public JObject snapshot;
        public JObject selected;
        public JObject printValues;
        public EmbeddedPrintScope print;

        internal async Task SelectTemplateAsync(JObject values)
        {
            // "saved" reuses snapshot. Any other value must parse as a long id: long.Parse throws
            // FormatException on text, or ArgumentNullException when the key is missing.
            selected = values.Value<string>("template") == "saved"
                ? snapshot
                : await print.page._service.PortalAsync("admission_template_get", new JObject { ["id"] = long.Parse(values.Value<string>("template")) });
        }

        internal Task MergeValues(JObject values)
        {
            // This mutates the caller's object, so _requestId never lands in printValues.
            values.Remove("_requestId");
            printValues.Merge(values);
            return Task.CompletedTask;
        }
    }
    private sealed class BackActionScope
    {
        public NativeWorkspacePage page;
        public string previousMode;
        /// <summary>
        /// Depth-first search for the first Button registered in _backActions. A collapsed element
        /// cuts off its whole subtree, so back actions on hidden screens are never found, and the
        /// result is null when nothing matches.
        /// </summary>
        internal Func<Task> FindBackAction(DependencyObject element)
        {
            if (element is UIElement visible && visible.Visibility == Visibility.Collapsed)
            {
                return null;
            }

            if (element is Button button && page._backActions.TryGetValue(button, out var value))
            {
                return value;
            }

            for (var i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {
                if (FindBackAction(VisualTreeHelper.GetChild(element, i)) is { } result)
                {
                    return result;
                }
            }

            return null;
        }

        internal Task LoadPrevious()
        {
            return page.LoadSectionAsync(previousMode);
        }
    }
    private sealed class RefreshAppData
    {
        public string mode;
        internal bool MatchesMode(ComboBoxItem i)
        {
            // Compares the item's Tag text with mode, so an item without a Tag never matches.
            return i.Tag?.ToString() == mode;
        }
    }
    private sealed partial class RunPageAction
    {
        public string title;
        public NativeWorkspacePage page;
        public Panel parent;
        public Button button;
        public Func<Task> action;
    }
}
