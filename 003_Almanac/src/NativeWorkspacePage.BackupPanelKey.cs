using Microsoft.UI.Xaml.Controls;
using System.Net.Http;
using Windows.Storage.Pickers;
using TranslateX;

namespace Almanac;

public sealed partial class NativeWorkspacePage
{
    private sealed partial record BackupPanelKey;
}
