/*
 * Holds one institution connection as a bindable card whose name, location and role are fixed at
 * construction. The logo is decoded later by LoadLogoAsync, which raises PropertyChanged for both
 * logo properties so a bound card switches from its fallback icon to the image.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Imaging;
using Microsoft.UI.Xaml.Navigation;
using root;
using Root.WinUI;
using Root.WinUI.Support;
using TranslateX;
using Windows.Graphics;
using Windows.Security.Credentials;

namespace Almanac;

public sealed class SchoolCardItem : System.ComponentModel.INotifyPropertyChanged
{
    public SchoolCardItem(User_Connection connection, string name, string location, string role)
    {
        Connection = connection;
        Name = name;
        Location = location;
        Role = role;
    }
    public User_Connection Connection { get; }
    public string Name { get; }
    public string Location { get; }
    public string Role { get; }
    /// <summary>
    /// Null until a logo decodes successfully.
    /// </summary>
    public ImageSource? LogoSource { get; private set; }
    /// <summary>
    /// Starts visible and becomes collapsed only when a logo has loaded.
    /// </summary>
    public Visibility LogoFallbackVisibility { get; private set; } = Visibility.Visible;
    public event System.ComponentModel.PropertyChangedEventHandler? PropertyChanged;
    /// <summary>
    /// An empty logo or a decoding failure leaves the fallback visible and raises no change
    /// notification.
    /// </summary>
    public async Task LoadLogoAsync()
    {
        if (string.IsNullOrWhiteSpace(Connection.Logo))
            return;
        try
        {
            var value = Connection.Logo!;
            var separator = value.IndexOf(',');
            // A "data:" prefix up to the first comma is removed; plain base64 is decoded
            // unchanged.
            if (value.StartsWith("data:", StringComparison.OrdinalIgnoreCase) && separator >= 0)
                value = value[(separator + 1)..];
            var bytes = Convert.FromBase64String(value);
            using var stream = new Windows.Storage.Streams.InMemoryRandomAccessStream();

            using (var writer = new Windows.Storage.Streams.DataWriter(stream))
            {
                writer.WriteBytes(bytes);
                await writer.StoreAsync();
                await writer.FlushAsync();
                // Detaching keeps the stream usable after the writer is disposed.
                writer.DetachStream();
            }
            // Rewinds so the image decoder reads from the first byte.
            stream.Seek(0);
            var image = new BitmapImage();
            await image.SetSourceAsync(stream);
            LogoSource = image;
            LogoFallbackVisibility = Visibility.Collapsed;
            // Both properties are announced so bindings pick up the image and hide the fallback
            // together.
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(LogoSource)));
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(LogoFallbackVisibility)));
        }
        catch
        {
        }
    }
}
