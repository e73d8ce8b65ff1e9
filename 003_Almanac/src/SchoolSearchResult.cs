/*
 * Holds one institution from a search response, as built by DashboardPage.SearchSchool_Click.
 */
using System;
using System.Net.Http;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using root;
using Root.WinUI;
using TranslateX;
using Windows.Security.Credentials;

namespace Almanac;

public sealed record SchoolSearchResult(string Guid, string Name, string City, string Status)
{
    /// <summary>
    /// The picker's ListView shows this text, so each row reads name, city and status.
    /// </summary>
    public override string ToString() => $"{Name} · {City} · {Status}";
}
