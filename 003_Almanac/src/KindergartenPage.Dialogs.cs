/*
 * Shows a read-only, scrollable text dialog over the kindergarten page, first clearing the loading
 * state so the records stay visible behind it.
 */
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;

namespace Almanac;

public sealed partial class KindergartenPage
{
    /// <summary>A read-only text dialog over the page, such as a record's history.</summary>
    private async Task Dialog(string title, string text)
    {
        // Reset before opening, because ShowAsync does not return until the user closes the
        // dialog.
        _loading.IsLoading = false; _records.Visibility = Visibility.Visible;
        // Only the title goes through T; the text is shown exactly as passed.
        await new ContentDialog { XamlRoot = XamlRoot, RequestedTheme = ActualTheme, Title = T(title), Content = new ScrollViewer { Content = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap }, MaxHeight = 560 }, CloseButtonText = T("Затвори") }.ShowAsync();
    }
}
