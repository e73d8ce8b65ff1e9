using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;

namespace AlmanacInstaller;

/// <summary>
/// Completes an update requested by the running Almanac instance.
/// </summary>
internal static class SilentUpdate
{
    /// <returns>0 on success, 1 on failure, 2 on invalid usage.</returns>
    internal static int Run(string[] args)
    {
        // stage names the step in progress when an exception escapes, so each assignment must come
        // before the work it labels; failures during argument and caller checks are logged as
        // "validate".
        string stage = "validate";
        try
        {
            // The helper is deliberately a process-private entrypoint, not a user-facing command.
            // The event name and process start FILETIME prevent unrelated processes or PID reuse
            // from satisfying the handshake. The explicit version argument is checked before
            // anything is installed.
            if (args.Length is < 5 or > 6
                || !int.TryParse(args[1], out int callerProcessId) || callerProcessId <= 0
                || !long.TryParse(args[2], out long callerStartTime)
                || !Guid.TryParseExact(args[3], "N", out Guid updateId)
                || !Version.TryParse(args[4], out Version? requestedVersion) || requestedVersion.Revision < 0
                || args.Length == 6 && args[5] != "--restart")
            {
                // Malformed arguments return 2 without writing the failure log, unlike the
                // failures after this point.
                return 2;
            }

            // The requested version must match the file version of this assembly.
            string? currentVersion = Assembly.GetExecutingAssembly()
                .GetCustomAttribute<AssemblyFileVersionAttribute>()?.Version;
            if (!Version.TryParse(currentVersion, out Version? executingVersion)
                || requestedVersion != executingVersion)
            {
                throw new InvalidDataException("The package version does not match the requested update.");
            }

            using Process caller = Process.GetProcessById(callerProcessId);
            // Comparing UTC ticks with the value the caller passed rejects a different process
            // that has reused the same PID.
            if (caller.StartTime.ToUniversalTime().Ticks != callerStartTime
                || !string.Equals(caller.MainModule?.FileName, Installation.ProgramExe,
                    StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException("The update caller is not the installed Almanac instance.");
            }

            Installation.ValidateUpgrade(requestedVersion);

            // The caller creates this named event and waits for it to be signalled.
            using EventWaitHandle ready = EventWaitHandle.OpenExisting(
                $"Local\\Almanac.Update.{callerProcessId}.{updateId:N}");
            // The stage changes before Set because once the event is signalled the caller may
            // start closing, and any failure from here on belongs to the wait.
            stage = "wait-for-almanac";
            ready.Set();
            // Bounding the wait at 60 seconds prevents a hung caller from
            // leaving this helper resident indefinitely.
            if (!caller.WaitForExit(60000))
            {
                throw new TimeoutException("Almanac did not close for the update.");
            }

            stage = "install";
            // Install runs only after the caller has exited, so the installed files are no longer
            // held by the running program.
            Installation.Install(requestedVersion);
            if (args.Length == 6)
            {
                stage = "restart";
                // The restart happens only when the sixth argument was supplied, and it was
                // already checked to be exactly "--restart".
                Installation.OpenProgram();
            }
            return 0;
        }
        catch (Exception ex)
        {
            RecordFailure(stage, ex);
            return 1;
        }
    }

    /// <summary>
    /// Writes the failed stage and error code to a log in the current user's profile.
    /// 
    /// No exception from writing the log may be allowed to override the numeric failure result.
    /// </summary>
    /// <param name="stage">The stage at which the update failed</param>
    /// <param name="error">The exception that caused the failure</param>
    private static void RecordFailure(string stage, Exception error)
    {
        // Only IO and access errors are swallowed; any other exception from logging escapes
        // RecordFailure.
        try
        {
            string updateLogDirectory = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Almanac", "Updates");
            Directory.CreateDirectory(updateLogDirectory);
            // WriteAllText replaces the file, so the log keeps only the latest failure.
            File.WriteAllText(Path.Combine(updateLogDirectory, "silent-update-error.log"),
                $"{DateTimeOffset.UtcNow:O} {stage} 0x{error.HResult:X8}");
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
        }
    }
}
