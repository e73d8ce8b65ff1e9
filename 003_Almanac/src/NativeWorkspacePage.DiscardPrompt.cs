/*
 * Asks whether unsaved edits may be thrown away, and answers true at once when nothing is dirty.
 */
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

namespace Almanac
{
    public sealed partial class NativeWorkspacePage : Page
    {
        /// <summary>
        /// Only the primary button counts as consent; closing the dialog keeps the edits.
        /// </summary>
        async Task<bool> ConfirmDiscardAsync() => !_dirty || await new ContentDialog
        {
            XamlRoot = XamlRoot,
            RequestedTheme = ActualTheme,
            Title = T("Има незачувани измени. Да ги отфрлам?"),
            PrimaryButtonText = T("Отфрли"),
            CloseButtonText = T("Откажи")
        }.ShowAsync() == ContentDialogResult.Primary;
    }
}
