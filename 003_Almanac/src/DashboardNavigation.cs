/*
 * Carries the login result and chosen language that DashboardPage.OnNavigatedTo reads from the
 * navigation parameter.
 */
using System.Net.Http;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using root;
using Root.WinUI;
using Root.WinUI.Support;
using TranslateX;

namespace Almanac;

public sealed record DashboardNavigation(
    Data_Out_Login LoginResult,
    LanguageX Language);
