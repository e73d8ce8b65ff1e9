using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Almanac;

/// <summary>
/// What the app knows of its own release (its version and the build manifest beside it) and of
/// what the host's checked answers advertised in this session: the last listener and Rooty reply,
/// and per institution the published capability versions and catalog agreement.
/// </summary>
internal static class DesktopRelease
{
    internal const string ManifestFile = "desktop-contract-manifest.json";
    static readonly object Gate = new();
    static JObject? _listener, _rooty;
    static readonly Dictionary<string, JObject> Institutions = new(StringComparer.OrdinalIgnoreCase);

    internal static string AppVersion => typeof(App).Assembly.GetName().Version?.ToString() ?? "0.0.0.0";

    /// <summary>Throws IOException or JsonException when the manifest is missing or unreadable.</summary>
    internal static JObject LocalManifest() =>
        JObject.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, ManifestFile)));

    internal static JObject Facts(string company)
    {
        lock (Gate)
            return new JObject
            {
                ["listener"] = _listener?.DeepClone(),
                ["rooty"] = _rooty?.DeepClone(),
                ["institution"] = company is not null && Institutions.TryGetValue(Key(company), out var institution) ? institution.DeepClone() : null
            };
    }

    /// <summary>
    /// Records one answer that passed its contract checks. A result that publishes capability
    /// versions is kept for its institution, with the catalog agreement of its modules; an
    /// envelope that offers a newer desktop release makes it available for download.
    /// </summary>
    internal static void Observe(bool rooty, JObject request, JObject envelope, JObject result)
    {
        var reply = new JObject
        {
            ["observedAtUtc"] = DateTimeOffset.UtcNow.ToString("O"),
            ["endpoint"] = rooty ? null : AlmanacApiClient.Endpoint,
            ["operation"] = envelope[rooty ? "capability" : "operation"]?.DeepClone(),
            ["schemaVersion"] = envelope[rooty ? "contractVersion" : "schemaVersion"]?.DeepClone()
        };
        JObject? institution = null;
        var capabilities = DiagnosticPrivacy.CapabilityFacts(result);
        if (request.Value<string>("companyGuid") is { Length: > 0 } company && capabilities.Count > 0)
        {
            institution = new JObject { ["company"] = Key(company), ["capabilities"] = capabilities };
            try
            {
                if (result["modules"] is JArray) institution["catalogs"] = CatalogCompatibility.Summary(result);
            }
            catch (Exception ex) when (ex is IOException or JsonException or UnauthorizedAccessException) { }
        }
        lock (Gate)
        {
            if (rooty) _rooty = reply; else _listener = reply;
            if (institution is not null) Institutions[institution.Value<string>("company")!] = institution;
        }
        if (envelope["desktopRelease"] is JObject offer) DesktopUpdate.Offer(offer);
    }

    internal static void Clear()
    {
        lock (Gate)
        {
            _listener = _rooty = null;
            Institutions.Clear();
        }
    }

    static string Key(string company) => Guid.TryParse(company, out var guid) ? guid.ToString("D") : company;
}

/// <summary>
/// The release a host answer offered (a version above this app's, an https installer and its
/// SHA-256), and the download of that installer, which DesktopUpdateNotice then starts.
/// </summary>
internal static class DesktopUpdate
{
    internal sealed record Release(Version Version, Uri Installer, string Sha256);

    static readonly TaskCompletionSource<Release?> Offered = new(TaskCreationOptions.RunContinuationsAsynchronously);
    static readonly HttpClient Http = new(new HttpClientHandler { AllowAutoRedirect = false }) { Timeout = TimeSpan.FromMinutes(10) };

    /// <summary>Completes once an answer offers a newer release.</summary>
    internal static Task<Release?> Available => Offered.Task;

    /// <summary>
    /// An offer that is not newer than this app, not four-part (the installer's silent update
    /// takes only that), not https or without a 64-digit hash is ignored.
    /// </summary>
    internal static void Offer(JObject offer)
    {
        if (Version.TryParse(offer.Value<string>("version"), out var version) && version.Revision >= 0 &&
            Version.TryParse(DesktopRelease.AppVersion, out var current) && version > current &&
            Uri.TryCreate(offer.Value<string>("installer"), UriKind.Absolute, out var installer) && installer.Scheme == Uri.UriSchemeHttps &&
            offer.Value<string>("sha256") is { Length: 64 } sha256 && sha256.All(Uri.IsHexDigit))
            Offered.TrySetResult(new Release(version, installer, sha256));
    }

    /// <summary>
    /// Downloads the installer to the temporary folder, reporting percent done, and returns its
    /// path once its SHA-256 matches the offer; a mismatching file is deleted.
    /// </summary>
    internal static async Task<string> DownloadAsync(Release release, IProgress<double> progress, CancellationToken cancellationToken)
    {
        var folder = Path.Combine(Path.GetTempPath(), "Almanac");
        Directory.CreateDirectory(folder);
        var path = Path.Combine(folder, $"Almanac_Installer-{release.Version}.exe");
        using (var response = await Http.GetAsync(release.Installer, HttpCompletionOption.ResponseHeadersRead, cancellationToken))
        {
            response.EnsureSuccessStatusCode();
            long? total = response.Content.Headers.ContentLength;
            await using var source = await response.Content.ReadAsStreamAsync(cancellationToken);
            await using var target = File.Create(path);
            var buffer = new byte[81920];
            long done = 0;
            int read;
            while ((read = await source.ReadAsync(buffer, cancellationToken)) > 0)
            {
                await target.WriteAsync(buffer.AsMemory(0, read), cancellationToken);
                done += read;
                if (total > 0) progress.Report(100.0 * done / total.Value);
            }
        }
        await using (var written = File.OpenRead(path))
            if (!Convert.ToHexString(await SHA256.HashDataAsync(written, cancellationToken)).Equals(release.Sha256, StringComparison.OrdinalIgnoreCase))
            {
                written.Close();
                File.Delete(path);
                throw new InvalidDataException("Преземениот инсталер не е валиден.");
            }
        return path;
    }
}
