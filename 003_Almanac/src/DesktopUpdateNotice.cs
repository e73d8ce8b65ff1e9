/*
 * Shows an update notice once a newer release is known, through an InfoBar and a separate label
 * button. Clicks on either button go through `Action_Click`, which does one of three things:
 * cancel a running download, reveal an already downloaded installer, or download and then start
 * the installer. The fields `_download`, `_file` and `_failed` hold that state. `Refresh` rebuilds
 * every text, severity and visibility from them. `_closed` is checked after each await, because
 * the window may close while a step is still pending.
 */
using System.Runtime.InteropServices;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Windows.Graphics;
using Windows.System;
using TranslateX;
using WinRT.Interop;
using static Microsoft.UI.Input.NonClientRegionKind;

namespace Almanac;

internal sealed class DesktopUpdateNotice
{
    private readonly InfoBar _bar;
    private readonly Button _label;
    private readonly Button _action = new();
    private readonly ProgressBar _progress = new() { Minimum = 0, Maximum = 100, Visibility = Visibility.Collapsed };
    private readonly TextBlock _labelTitle;
    private readonly TextBlock _labelVersion;
    private readonly Window _window;
    private DesktopUpdate.Release? _release;
    /// <summary>
    /// Non-null exactly while a download runs; `Refresh` and `Action_Click` both treat it as the
    /// busy flag.
    /// </summary>
    private CancellationTokenSource? _download;
    private string? _file;
    private LanguageX? _language;
    private bool _failed;
    private bool _closed;
    /// <summary>
    /// Last passthrough rectangle sent to the window, kept so unchanged layouts skip the native
    /// call.
    /// </summary>
    private RectInt32? _labelRegion;
    /// <summary>
    /// Static, so once the user closes the bar, no notice in this process opens it again.
    /// </summary>
    private static bool _dismissed;

    internal DesktopUpdateNotice(Window window, InfoBar bar, Button label,
        TextBlock labelTitle, TextBlock labelVersion)
    {
        _window = window;
        _bar = bar;
        _label = label;
        _labelTitle = labelTitle;
        _labelVersion = labelVersion;
        bar.Content = _progress;
        bar.ActionButton = _action;
        _action.Click += Action_Click;
        _label.Click += Action_Click;
        // Closing hides the label as well and suppresses any later `ShowAvailable`.
        bar.CloseButtonClick += (_, _) =>
        {
            _dismissed = true;
            _label.Visibility = Visibility.Collapsed;
        };
        bar.Loaded += ShowAvailable;
        // Stops region tracking and cancels a running download; pending awaits see `_closed` and
        // stop touching the UI.
        window.Closed += (_, _) =>
        {
            _closed = true;
            _label.LayoutUpdated -= UpdateLabelInputRegion;
            _download?.Cancel();
        };
    }

    internal static string GetIconPath() => Path.Combine(AppContext.BaseDirectory, "Assets", "AppIcon.ico");

    /// <summary>
    /// Starts the release check (ShowAvailable) at once rather than when the bar loads.
    /// </summary>
    internal Task CheckAsync()
    {
        // `ShowAvailable` unsubscribes itself from `Loaded` first, so the bar's later load does
        // not start a second check. The returned task completes at once, while the check continues
        // in the async void handler.
        ShowAvailable(_bar, new RoutedEventArgs());
        return Task.CompletedTask;
    }

    internal void ApplyLanguage(LanguageX language)
    {
        _language = language;
        Refresh();
    }

    private async void ShowAvailable(object sender, RoutedEventArgs args)
    {
        _bar.Loaded -= ShowAvailable;
        _release = await DesktopUpdate.Available;
        // Nothing is shown if the window closed or the bar was dismissed during the await, or if
        // no release exists.
        if (_closed || _dismissed || _release is null)
        {
            return;
        }

        Refresh();
        _bar.IsOpen = true;
        _label.Visibility = Visibility.Visible;
        // Keeps the label's passthrough region in step with its size and position from now on.
        _label.LayoutUpdated += UpdateLabelInputRegion;
    }

    private void UpdateLabelInputRegion(object? sender, object args)
    {
        RectInt32? region = null;
        if (_label.Visibility == Visibility.Visible
            && _label.XamlRoot is { } xamlRoot
            && _label.ActualWidth > 0
            && _label.ActualHeight > 0)
        {
            // Bounds are mapped to window coordinates in device-independent units, then scaled to
            // physical pixels. For example, at scale 1.5, a label at x=100 with width 80 becomes
            // X=150 and width 120.
            var bounds = _label.TransformToVisual(null).TransformBounds(
                new Windows.Foundation.Rect(0, 0, _label.ActualWidth, _label.ActualHeight));
            var scale = xamlRoot.RasterizationScale;
            region = new RectInt32(
                (int)Math.Round(bounds.X * scale),
                (int)Math.Round(bounds.Y * scale),
                (int)Math.Round(bounds.Width * scale),
                (int)Math.Round(bounds.Height * scale));
        }
        // Nullable equality also treats two nulls as equal, so a label that stays hidden triggers
        // no call.
        if (region == _labelRegion)
        {
            return;
        }

        var pointerSource = Microsoft.UI.Input.InputNonClientPointerSource.GetForWindowId(_window.AppWindow.Id);
        // An empty array clears the passthrough area when the label is hidden or has no size.
        pointerSource.SetRegionRects(Passthrough, region is { } value ? [value] : []);
        _labelRegion = region;
    }

    private async void Action_Click(object sender, RoutedEventArgs args)
    {
        // While a download runs, either button cancels it.
        if (_download is not null)
        {
            _download.Cancel();
            return;
        }

        // If revealing the file fails or returns false, the file is forgotten and a warning shown,
        // so the next click downloads again.
        if (_file is not null)
        {
            try
            {
                if (await ShowInExplorerAsync(_file))
                {
                    return;
                }
            }
            catch (Exception)
            {
            }

            if (_closed)
            {
                return;
            }

            _file = null;
            _failed = true;
            Refresh();
            return;
        }

        if (_release is null)
        {
            return;
        }

        // The source is disposed when the method returns, after `finally` has already cleared
        // `_download`.
        using var download = new CancellationTokenSource();
        _download = download;
        _failed = false;
        _progress.Value = 0;
        Refresh();
        _bar.IsOpen = true;
        try
        {
            var progress = new Progress<double>(value =>
            {
                // `ReferenceEquals` stops late progress reports from an earlier download from
                // moving the bar of a newer one.
                if (!_closed && ReferenceEquals(_download, download))
                {
                    _progress.Value = value;
                }
            });
            _file = await DesktopUpdate.DownloadAsync(_release, progress, download.Token);
            if (_closed)
            {
                return;
            }

            try
            {
                // The window closes only when the installer signaled readiness and the window is
                // still open.
                if (await StartInstallerAsync(_file, _release.Version, download.Token) && !_closed)
                {
                    _window.Close();
                }
            }
            catch (Exception)
            {
                // Any failure to start the installer falls back to revealing the downloaded file.
                try
                {
                    await ShowInExplorerAsync(_file);
                }
                catch (Exception)
                {
                }
            }
        }
        catch (OperationCanceledException) when (download.IsCancellationRequested)
        {
        }
        catch (Exception)
        {
            _failed = true;
        }
        finally
        {
            // Cleared on every path, so `Refresh` shows the Download or Explorer state again.
            _download = null;
            if (!_closed)
            {
                Refresh();
            }
        }
    }

    /// <summary>
    /// When the running executable is not the per-user install path, this only opens the installer
    /// and returns false. Otherwise it creates a named event keyed by process id and a random
    /// nonce, passes both to the installer, and waits up to 60 seconds. `WaitAny` returns 0 only
    /// when the event fires; cancellation yields 1 and a timeout yields `WaitTimeout`.
    /// </summary>
    private static async Task<bool> StartInstallerAsync(string path, Version version, CancellationToken cancellationToken)
    {
        var executable = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Programs",
            "ROOT",
            "Almanac",
            "Application",
            "Almanac.exe");
        if (!string.Equals(Environment.ProcessPath, executable, StringComparison.OrdinalIgnoreCase))
        {
            OpenInstallerFromExplorer(path, string.Empty);
            return false;
        }

        using var caller = System.Diagnostics.Process.GetCurrentProcess();
        var nonce = Guid.NewGuid();
        using var ready = new EventWaitHandle(
            false,
            EventResetMode.AutoReset,
            $"Local\\Almanac.Update.{caller.Id}.{nonce:N}");
        // Checked before launching, so a cancel that arrives after the download finished starts no
        // installer.
        cancellationToken.ThrowIfCancellationRequested();
        OpenInstallerFromExplorer(path, SilentUpdateArguments(caller, nonce, version));
        return await Task.Run(() => WaitHandle.WaitAny(
            [ready, cancellationToken.WaitHandle],
            TimeSpan.FromSeconds(60)) == 0) && !cancellationToken.IsCancellationRequested;
    }

    /// <summary>
    /// `Invariant` formats the ticks and version independently of the current culture.
    /// </summary>
    internal static string SilentUpdateArguments(System.Diagnostics.Process caller, Guid nonce, Version version) =>
        FormattableString.Invariant(
            $"--silent-update {caller.Id} {caller.StartTime.ToUniversalTime().Ticks} {nonce:N} {version} --restart");

    /// <summary>
    /// The installer is started through the desktop shell window's `ShellExecute`, with its own
    /// folder as the working directory.
    /// </summary>
    private static void OpenInstallerFromExplorer(string path, string arguments)
    {
        dynamic shell = Activator.CreateInstance(Type.GetTypeFromProgID("Shell.Application", true)!)!;
        dynamic desktop = shell.Windows();
        object location = 0;
        object root = 0;
        int hwnd = 0;
        dynamic? view = desktop.FindWindowSW(ref location, ref root, 8, out hwnd, 1);
        if (view is null)
        {
            // Callers catch this and fall back to revealing the file.
            throw new InvalidOperationException("Windows Explorer desktop is unavailable.");
        }

        dynamic explorer = view.Document.Application;
        explorer.ShellExecute(
            path,
            arguments,
            Path.GetDirectoryName(path),
            "open",
            1);
    }

    /// <summary>
    /// Both lookups throw when the folder or file no longer exists. The launcher options need the
    /// window handle to be usable from a desktop app. The result is false if the window closed or
    /// the launch did not succeed.
    /// </summary>
    private async Task<bool> ShowInExplorerAsync(string path)
    {
        var folder = await Windows.Storage.StorageFolder.GetFolderFromPathAsync(
            Path.GetDirectoryName(path));
        var file = await Windows.Storage.StorageFile.GetFileFromPathAsync(path);
        if (_closed)
        {
            return false;
        }

        var options = new FolderLauncherOptions();
        InitializeWithWindow.Initialize(
            options,
            WindowNative.GetWindowHandle(_window));
        options.ItemsToSelect.Add(file);
        return await Launcher.LaunchFolderAsync(folder, options);
    }

    private void Refresh()
    {
        // Does nothing until a release is known.
        if (_release is null)
        {
            return;
        }

        var labels = DesktopUpdateText.Get(_language);
        _bar.Title = $"Almanac {_release.Version}";
        // Removes a trailing ASCII or ideographic full stop for the short label.
        _labelTitle.Text = labels.Available.TrimEnd('.', '。');
        _labelVersion.Text = _release.Version.ToString();
        _label.IsEnabled = _download is null;
        ToolTipService.SetToolTip(
            _label,
            _file is null ? labels.Download : labels.Explorer);
        // A failure takes priority, then a downloaded file. For example, after a failed reveal,
        // `_failed` is true and `_file` is null, giving a Warning with the Failed text and a
        // Download button.
        _bar.Severity = _failed
            ? InfoBarSeverity.Warning
            : _file is null
                ? InfoBarSeverity.Informational
                : InfoBarSeverity.Success;
        _bar.Message = _failed
            ? labels.Failed
            : _file is null
                ? labels.Available
                : labels.Ready;
        _bar.IsClosable = _download is null;
        _progress.Visibility = _download is null ? Visibility.Collapsed : Visibility.Visible;
        _action.Content = _download is not null
            ? labels.Cancel
            : _file is null ? labels.Download : labels.Explorer;
    }
}

/// <summary>Texts of the update notice in the chosen language (Macedonian when none is chosen).</summary>
internal sealed record DesktopUpdateText(string Available, string Download, string Explorer, string Failed, string Ready, string Cancel)
{
    internal static DesktopUpdateText Get(LanguageX? language)
    {
        // Falls back to `Makedonski` when no language has been applied.
        string T(string text) => KindergartenService.Translate(text, language ?? LanguageX.Makedonski);
        return new(
            T("Достапна е нова верзија на Almanac."),
            T("Преземи"),
            T("Прикажи во Explorer"),
            T("Преземањето или стартувањето на инсталерот не успеа."),
            T("Инсталерот е преземен."),
            T("Откажи"));
    }
}
