/*
 * Tests the installer's silent update and upgrade rules. The command line comes from
 * DesktopUpdateNotice.SilentUpdateArguments and is fed to SilentUpdate.Run, whose exit code and
 * error log show which check stopped it. Installation.ValidateUpgrade is checked against a fake
 * installation created under the real program directory. Tests that create one first require that
 * no real installation exists there, and they delete the whole directory afterwards.
 * ExtractPayload must refuse an archive that lacks a required file.
 */
using System.Diagnostics;
using System.IO.Compression;
using System.Reflection;
using System.Reflection.Emit;
using AlmanacInstaller;
using Xunit;

namespace Almanac.Tests;

public class InstallerTests
{
    /// <summary>
    /// The installer's version is read from the file version attribute of the assembly that holds
    /// Installation.
    /// </summary>
    private static readonly Version InstallerVersion = Version.Parse(typeof(Installation).Assembly
        .GetCustomAttribute<AssemblyFileVersionAttribute>()!.Version);

    /// <summary>The line 003's DesktopUpdateNotice hands the installer, built by its own code.</summary>
    private static string[] UpdateLine(Version version)
    {
        using var caller = Process.GetCurrentProcess();
        // The line is split on spaces into the argument array that Run takes, so single arguments
        // can be swapped by index.
        return DesktopUpdateNotice.SilentUpdateArguments(caller, Guid.NewGuid(), version).Split(' ');
    }

    [Fact]
    public void SilentUpdateAcceptsTheLineAlmanacBuildsAndStopsAtTheCallerCheck()
    {
        // home is the parent of the program directory. The finally block deletes all of it, which
        // is why an existing installation stops the test.
        var home = Path.GetDirectoryName(Installation.ProgramDirectory)!;
        Assert.False(Directory.Exists(home), "a real installation is in the way: " + home);
        try
        {
            // An older Almanac is installed, so the upgrade check would pass: the run fails only
            // because the test host is not that Almanac.exe.
            Directory.CreateDirectory(Installation.ProgramDirectory);
            File.WriteAllText(Path.Combine(Installation.ProgramDirectory, ".almanac-installation"), "ROOT.Almanac");
            var older = new PersistedAssemblyBuilder(new AssemblyName("Almanac"), typeof(object).Assembly);
            older.SetCustomAttribute(new CustomAttributeBuilder(typeof(AssemblyFileVersionAttribute).GetConstructor([typeof(string)])!, ["0.9.0.0"]));
            older.DefineDynamicModule("Almanac");
            older.Save(Installation.ProgramExe);
            // Exit code 1 means a check failed. The log's last line names the validate step and
            // the HResult of InvalidOperationException in eight hex digits.
            Assert.Equal(1, SilentUpdate.Run(UpdateLine(InstallerVersion)));
            var log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Almanac", "Updates", "silent-update-error.log");
            Assert.EndsWith($" validate 0x{new InvalidOperationException().HResult:X8}", File.ReadAllText(log));
        }
        finally
        {
            Directory.Delete(home, true);
        }
    }

    /// <summary>
    /// Each case replaces one argument of a well-formed line. Exit code 2 marks a malformed line,
    /// as opposed to 1 for a failed check.
    /// </summary>
    [Theory]
    [InlineData(4, "1.0.0")]
    [InlineData(4, "latest")]
    [InlineData(5, "--reboot")]
    [InlineData(3, "not-a-guid")]
    public void SilentUpdateRefusesAMalformedLine(int index, string value)
    {
        var line = UpdateLine(InstallerVersion);
        line[index] = value;
        Assert.Equal(2, SilentUpdate.Run(line));
    }

    [Fact]
    public void SilentUpdateRefusesAnotherVersionThanItsOwn()
    {
        // Raising only the revision makes a version that differs from the installer's own. This
        // fails with InvalidDataException, unlike the earlier case.
        var other = new Version(InstallerVersion.Major, InstallerVersion.Minor, InstallerVersion.Build, InstallerVersion.Revision + 1);
        Assert.Equal(1, SilentUpdate.Run(UpdateLine(other)));
        var log = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Almanac", "Updates", "silent-update-error.log");
        Assert.EndsWith($" validate 0x{new InvalidDataException().HResult:X8}", File.ReadAllText(log));
    }

    [Fact]
    public void UpgradeIsAllowedOnlyOverAnOlderInstalledVersion()
    {
        var home = Path.GetDirectoryName(Installation.ProgramDirectory)!;
        Assert.False(Directory.Exists(home), "a real installation is in the way: " + home);
        try
        {
            // Nothing installed: install, never update.
            Assert.Throws<InvalidOperationException>(() => Installation.ValidateUpgrade(new Version(9, 0, 0, 0)));
            Directory.CreateDirectory(Installation.ProgramDirectory);
            File.WriteAllText(Path.Combine(Installation.ProgramDirectory, ".almanac-installation"), "ROOT.Almanac");
            // The installed Almanac.exe carries the installer's own file version.
            File.Copy(typeof(Installation).Assembly.Location, Installation.ProgramExe);
            Assert.True(Installation.Installed);
            var newer = new Version(InstallerVersion.Major, InstallerVersion.Minor, InstallerVersion.Build, InstallerVersion.Revision + 1);
            Installation.ValidateUpgrade(newer);
            // The same version is a repair, an older one a downgrade: neither is an update.
            Assert.Throws<InvalidOperationException>(() => Installation.ValidateUpgrade(InstallerVersion));
            Assert.Throws<InvalidOperationException>(() => Installation.ValidateUpgrade(new Version(0, 9, 0, 0)));
        }
        finally
        {
            Directory.Delete(home, true);
        }
    }

    [Fact]
    public void PayloadWithoutARequiredFileIsRefused()
    {
        // Each entry holds its own name as content. leaveOpen keeps the stream usable after the
        // archive is disposed, and the position is rewound so ExtractPayload reads from the start.
        static MemoryStream Zip(params string[] names)
        {
            var stream = new MemoryStream();
            using (var archive = new ZipArchive(stream, ZipArchiveMode.Create, leaveOpen: true))
                foreach (var name in names)
                    using (var writer = new StreamWriter(archive.CreateEntry(name).Open())) writer.Write(name);
            stream.Position = 0;
            return stream;
        }

        var stage = Path.Combine(Path.GetTempPath(), $"almanac-stage-{Guid.NewGuid():N}");
        try
        {
            // With all four files present, extraction succeeds and the manifest lands in the stage
            // directory.
            Installation.ExtractPayload(Zip("Almanac.exe", "Almanac.dll", "Almanac.pri", "desktop-contract-manifest.json"), stage);
            Assert.True(File.Exists(Path.Combine(stage, "desktop-contract-manifest.json")));
            var refused = Assert.Throws<InvalidDataException>(() =>
                Installation.ExtractPayload(Zip("Almanac.exe", "Almanac.dll", "desktop-contract-manifest.json"), stage + "-2"));
            // The exception message is the name of the missing file.
            Assert.Equal("Almanac.pri", refused.Message);
        }
        finally
        {
            foreach (var directory in new[] { stage, stage + "-2" })
                if (Directory.Exists(directory)) Directory.Delete(directory, true);
        }
    }
}
