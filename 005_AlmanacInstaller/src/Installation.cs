/*
 * Installs, upgrades and removes a per-user application under local app data. Install extracts the
 * embedded zip into a uniquely named staging folder and checks it, then swaps it into the program
 * directory while the old tree waits in "previous". After the swap it caches the running setup,
 * writes an uninstall registry entry and creates shortcuts. Install and Remove each hold an
 * exclusive lock file and call EnsureCanModify first; that call restores an interrupted swap and
 * throws while the installed executable runs. Installed depends only on the marker file, so a
 * directory without it is treated as not ours.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace AlmanacInstaller;

internal static class Installation
{
    private const string UninstallKey = @"Software\Microsoft\Windows\CurrentVersion\Uninstall\ROOT.Almanac";
    private const string Marker = ".almanac-installation";
    private static readonly string Home = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Programs", "ROOT", "Almanac");
    internal static readonly string ProgramDirectory = Path.Combine(Home, "Application");
    internal static readonly string ProgramExe = Path.Combine(ProgramDirectory, "Almanac.exe");
    private static readonly string CachedSetup = Path.Combine(Home, "Almanac_Installer.exe");
    private static readonly Environment.SpecialFolder[] ShortcutFolders = [
        Environment.SpecialFolder.Programs,
        Environment.SpecialFolder.DesktopDirectory];

    internal static bool Installed => File.Exists(Path.Combine(ProgramDirectory, Marker));

    internal static bool RunningFromCache =>
        string.Equals(Environment.ProcessPath, CachedSetup, StringComparison.OrdinalIgnoreCase);

    internal static void Install() => Install(updateVersion: null);

    internal static void Install(Version? updateVersion)
    {
        // The stream is held with FileShare.None until the method returns, so a second setup
        // instance fails when it opens the same lock file.
        using var _ = AcquireLock();
        EnsureCanModify();
        if (updateVersion is not null) ValidateUpgrade(updateVersion);
        // A fresh name per run keeps leftovers from a failed run from clashing with
        // ExtractToDirectory, which does not overwrite existing files.
        var stage = Path.Combine(Home, $"stage-{Guid.NewGuid():N}");
        var previous = Path.Combine(Home, "previous");
        try
        {
            using var payload = typeof(Installation).Assembly.GetManifestResourceStream("Almanac.payload.zip") ?? throw new InvalidDataException("Almanac.payload.zip");
            ExtractPayload(payload, stage);
            if (updateVersion is not null && ReadVersion(Path.Combine(stage, "Almanac.exe")) != updateVersion)
                throw new InvalidDataException("The staged Almanac version does not match the requested update.");
            // The marker goes in only after extraction and the checks succeed, so only a complete
            // tree counts as Installed once it is moved.
            File.WriteAllText(Path.Combine(stage, Marker), "ROOT.Almanac");
            if (Installed) Directory.Move(ProgramDirectory, previous);
            // If the swap fails, the old tree is moved back before the exception goes on, leaving
            // the previous install in place.
            try { Directory.Move(stage, ProgramDirectory); }
            catch { if (Directory.Exists(previous)) Directory.Move(previous, ProgramDirectory); throw; }
            // Skipped when this process is the cached copy, since source and destination would be
            // the same file.
            if (!RunningFromCache)
            {
                var copy = Path.Combine(Home, $"setup-{Guid.NewGuid():N}.exe");
                // The copy goes to a temporary name first and is then moved over CachedSetup, so
                // the cached setup is not left half written; File.Delete does not throw once the
                // move has taken the temporary file away.
                try { File.Copy(Environment.ProcessPath!, copy); File.Move(copy, CachedSetup, true); }
                finally { File.Delete(copy); }
            }
            using var key = Registry.CurrentUser.CreateSubKey(UninstallKey)!;
            key.SetValue("DisplayName", "Almanac");
            // Falls back to "1.0.0" when the executable carries no file version.
            key.SetValue("DisplayVersion", FileVersionInfo.GetVersionInfo(ProgramExe).FileVersion ?? "1.0.0");
            key.SetValue("Publisher", "ROOT");
            key.SetValue("DisplayIcon", ProgramExe);
            key.SetValue("InstallLocation", ProgramDirectory);
            key.SetValue("UninstallString", $"\"{CachedSetup}\" --uninstall");
            key.SetValue("NoModify", 1, RegistryValueKind.DWord);
            key.SetValue("NoRepair", 1, RegistryValueKind.DWord);
            UpdateShortcuts(install: true);
        }
        finally
        {
            DeleteDirectory(stage);
            // "previous" is kept when the new tree lacks its marker, so EnsureCanModify can
            // restore it on the next run.
            if (Installed) DeleteDirectory(previous);
        }
    }

    internal static void ExtractPayload(Stream payload, string stage)
    {
        using var archive = new ZipArchive(payload);
        archive.ExtractToDirectory(stage);
        // The first missing required file is named in the exception.
        foreach (var required in new[] { "Almanac.exe", "Almanac.dll", "Almanac.pri", "desktop-contract-manifest.json" })
            if (!File.Exists(Path.Combine(stage, required))) throw new InvalidDataException(required);
    }

    internal static void Remove()
    {
        using var _ = AcquireLock();
        EnsureCanModify();
        if (Installed) Directory.Delete(ProgramDirectory, true);
        UpdateShortcuts(install: false);
        File.Delete(CachedSetup);
        Registry.CurrentUser.DeleteSubKeyTree(UninstallKey, throwOnMissingSubKey: false);
    }

    /// <summary>
    /// An existing Almanac.lnk whose target is not ProgramExe is left untouched in both modes;
    /// opening an existing path with CreateShortcut loads it so its target can be compared.
    /// </summary>
    private static void UpdateShortcuts(bool install)
    {
        dynamic shell = Activator.CreateInstance(Type.GetTypeFromProgID("WScript.Shell", throwOnError: true)!)!;
        foreach (var folderId in ShortcutFolders)
        {
            var folder = Environment.GetFolderPath(folderId);
            if (string.IsNullOrEmpty(folder)) continue;
            var path = Path.Combine(folder, "Almanac.lnk");
            if (!install && !File.Exists(path)) continue;
            dynamic shortcut = shell.CreateShortcut(path);
            if (File.Exists(path) && !string.Equals((string)shortcut.TargetPath, ProgramExe, StringComparison.OrdinalIgnoreCase)) continue;
            if (!install) { File.Delete(path); continue; }
            shortcut.TargetPath = ProgramExe;
            shortcut.WorkingDirectory = ProgramDirectory;
            shortcut.IconLocation = ProgramExe + ",0";
            shortcut.Save();
        }
    }

    /// <summary>
    /// Remove runs from a temporary copy so it can delete CachedSetup, which Windows refuses while
    /// that file is the running image.
    /// </summary>
    internal static void OpenRemovalCopy()
    {
        var copy = Path.Combine(Path.GetTempPath(), $"Almanac-Removal-{Guid.NewGuid():N}.exe");
        File.Copy(CachedSetup, copy);
        Launch(copy, "--uninstall", Path.GetTempPath());
    }

    internal static void OpenProgram() => Launch(ProgramExe, string.Empty, ProgramDirectory);

    internal static void ValidateUpgrade(Version target)
    {
        if (!Installed || !File.Exists(ProgramExe) || ReadVersion(ProgramExe) is not { } current || target <= current)
            throw new InvalidOperationException("A silent update requires an older installed version of Almanac.");
    }

    private static Version? ReadVersion(string path) =>
        Version.TryParse(FileVersionInfo.GetVersionInfo(path).FileVersion, out var version) ? version : null;

    private static FileStream AcquireLock()
    {
        Directory.CreateDirectory(Home);
        return new FileStream(Path.Combine(Home, ".setup.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
    }

    private static void EnsureCanModify()
    {
        var previous = Path.Combine(Home, "previous");
        // A leftover "previous" is deleted when a marked install exists, or moved back when the
        // program directory is missing after an interrupted swap.
        if (Directory.Exists(previous))
        {
            if (Installed) Directory.Delete(previous, true);
            else if (!Directory.Exists(ProgramDirectory)) Directory.Move(previous, ProgramDirectory);
        }
        // A program directory without the marker is refused rather than overwritten or deleted.
        if (Directory.Exists(ProgramDirectory) && !Installed) throw new IOException(ProgramDirectory);
        foreach (var process in System.Diagnostics.Process.GetProcessesByName("Almanac"))
        {
            using (process)
            {
                // Only processes whose image path matches ProgramExe block; processes that exited
                // meanwhile or whose module cannot be read are skipped.
                try { if (string.Equals(process.MainModule?.FileName, ProgramExe, StringComparison.OrdinalIgnoreCase)) throw new AlmanacRunningException(); }
                catch (InvalidOperationException) when (process.HasExited) { }
                catch (System.ComponentModel.Win32Exception) { }
            }
        }
    }

    private static void DeleteDirectory(string path)
    {
        if (!Directory.Exists(path)) return;
        // Cleanup is best effort: a locked or protected folder is left behind instead of failing
        // the caller.
        try { Directory.Delete(path, true); }
        catch (IOException) { }
        catch (UnauthorizedAccessException) { }
    }

    private static void Launch(string executable, string arguments, string directory)
    {
        // Finds an Explorer shell window through ShellWindows.FindWindowSW and runs the file
        // through that window's ShellExecute, so Explorer starts the process; throws COMException
        // when no window is found.
        dynamic shell = Activator.CreateInstance(Type.GetTypeFromProgID("Shell.Application", throwOnError: true)!)!;
        dynamic windows = shell.Windows();
        object nothing = 0, desktop = 0;
        int hwnd;
        object window = windows.FindWindowSW(ref nothing, ref desktop, 8, out hwnd, 1);
        if (window is null) throw new COMException("Windows Explorer");
        ((dynamic)window).Document.Application.ShellExecute(executable, arguments, directory, "open", 1);
    }
}

/// <summary>
/// Thrown by EnsureCanModify when the installed executable is running.
/// </summary>
internal sealed class AlmanacRunningException : Exception;
