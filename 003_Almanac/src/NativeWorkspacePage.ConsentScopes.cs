/*
 * Supports the consent workflow with two parts. A new-consent form finds the chosen child/guardian
 * pair among the loaded choices, pages through those choices and stores a SHA-256 checksum of a
 * picked file. A pager appends consent history entries one page at a time. While a request runs,
 * both parts block their trigger from starting another one. Errors are reported on the page or in
 * an InfoBar rather than being thrown to the caller.
 */
using System.Security.Cryptography;
using Windows.Storage.Pickers;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    private sealed partial class NewConsentScope
    {
        /// <summary>Create a consent for the selected child and guardian pair.</summary>
        internal async Task SubmitAsync(JObject values)
        {
            // The row key is built as "childId/guardianId" (child 4, guardian 9 gives "4/9") and
            // compared with the form's "pair" value. If no row matches, the code throws
            // AlmanacValueException. If several rows match, SingleOrDefault throws.
            var row = choices.OfType<JObject>().SingleOrDefault(r => $"{r["childId"]}/{r["guardianId"]}" == form.Value("pair")) ?? throw new AlmanacValueException(false);
            // A null IsChecked, which happens for an indeterminate box, is stored as false.
            values["originalConfirmed"] = ((CheckBox)form.Inputs["originalConfirmed"]).IsChecked.GetValueOrDefault();
            await page._consents.ChangeAsync("create", row, values);
        }

        /// <summary>Show the previous page of choices.</summary>
        internal async void PreviousOptions(object sender, RoutedEventArgs args)
        {
            // IsWorking stops repeated clicks from starting overlapping loads, and the finally
            // block clears it even when loading fails.
            if (form.IsWorking) return;
            form.IsWorking = true;
            try
            {
                // There is no lower bound here. The page can go below zero, and the value is left
                // changed if loadOptions throws.
                optionPage--;
                await loadOptions();
            }
            catch (Exception error)
            {
                page.Error(error);
            }
            finally
            {
                form.IsWorking = false;
            }
        }

        /// <summary>Show the next page of choices.</summary>
        internal async void NextOptions(object sender, RoutedEventArgs args)
        {
            if (form.IsWorking) return;
            form.IsWorking = true;
            try
            {
                // The page index changes before loadOptions runs, so loadOptions reads the new
                // page.
                optionPage++;
                await loadOptions();
            }
            catch (Exception error)
            {
                page.Error(error);
            }
            finally
            {
                form.IsWorking = false;
            }
        }

        /// <summary>Pick the original document and store its SHA-256 checksum in the form.</summary>
        internal async Task PickOriginalAsync()
        {
            var picker = new FileOpenPicker { FileTypeFilter = { "*" } };
            // In a desktop WinUI app, the picker must be tied to the owner window handle before it
            // can be shown.
            WinRT.Interop.InitializeWithWindow.Initialize(picker, page._navigation.OwnerHwnd);
            var picked = await picker.PickSingleFileAsync();
            // If the user cancels the picker, the form keeps its current checksum.
            if (picked is null) return;
            await using var stream = File.OpenRead(picked.Path);
            // The stored checksum covers the whole file and is 64 uppercase hex characters.
            form.Set("originalSha256", Convert.ToHexString(await SHA256.HashDataAsync(stream)));
        }
    }

    /// <summary>
    /// Holds the state for one history list, where page is the next page to request.
    /// </summary>
    private sealed class ConsentHistoryPager
    {
        public Button more;
        public NativeWorkspacePage workspace;
        public JObject row;
        public int page;
        public StackPanel entries;
        public InfoBar error;

        /// <summary>Load the next page of consent history entries.</summary>
        internal async Task LoadMoreAsync()
        {
            more.IsEnabled = false;
            try
            {
                var history = await workspace._consents.HistoryAsync(row, page);
                foreach (var item in ((JArray)history["items"]).OfType<JObject>())
                {
                    var panel = new StackPanel { Spacing = 8 };
                    var record = (JObject)item["record"];
                    // The heading shows the time, the actor id and a translated label. The label
                    // for "create" differs from the label used for any other action.
                    panel.Children.Add(workspace.Text($"{item["at"]} · #{item["actorId"]} · {workspace.T(item.Value<string>("action") == "create" ? "Нова согласност" : "Повлечи согласност")} · {workspace.T("Ревизија")} {item["revision"]}", 15));
                    workspace.ConsentDetails(panel, record);
                    entries.Children.Add(panel);
                }
                // The page only advances after a successful load, so a failed request asks for the
                // same page again on the next click.
                page++;
                // The button hides once the response reports no more pages.
                more.Visibility = history.Value<bool>("hasMore") ? Visibility.Visible : Visibility.Collapsed;
            }
            catch (Exception exception)
            {
                error.Message = workspace.T(exception.Message);
                error.IsOpen = true;
                error.Severity = InfoBarSeverity.Error;
            }
            finally
            {
                more.IsEnabled = true;
            }
        }

        /// <summary>
        /// This handler can safely be async void because LoadMoreAsync catches its own errors.
        /// </summary>
        internal async void MoreClick(object sender, RoutedEventArgs args)
        {
            await LoadMoreAsync();
        }
    }
}
