/*
 * Moves lesson attachments to and from the portal in fixed 2 MiB base64 chunks, pausing 750 ms
 * between requests. The attachment id doubles as the expected SHA-256 hex digest of the whole
 * content. Preview collects every chunk into an in-memory stream, hashing as it goes. Download
 * writes chunks to a temporary file beside the target, hashes it once complete, and only then
 * moves it over the target. Upload opens a session in a begin phase, sends chunks tagged with the
 * returned uploadId, then finishes with a complete phase.
 */
using Windows.Storage.Streams;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;

namespace Almanac;

internal sealed record LessonMediaPreview(IRandomAccessStream Stream, string ContentType);

internal static class LessonMediaService
{
    /// <summary>
    /// The server must report exactly this size (2,097,152 bytes), or the transfer is rejected.
    /// </summary>
    const int Chunk = 2 * 1024 * 1024;

    /// <summary>
    /// Adapts the portal call into an offset-to-response delegate, so the core routine works with
    /// any fetch function.
    /// </summary>
    internal static Task<LessonMediaPreview> PreviewAsync(KindergartenService service, string id) => PreviewAsync(id, offset => service.PortalAsync("center_material_download", new JObject { ["attachmentId"] = id, ["chunked"] = true, ["offset"] = offset }));

    internal static async Task<LessonMediaPreview> PreviewAsync(string id, Func<long, Task<JObject>> fetch)
    {
        // A hex SHA-256 digest is 64 characters, so any other id is rejected before any request is
        // made.
        if (id.Length != 64 || !id.All(Uri.IsHexDigit)) throw new InvalidDataException("Невалиден отпечаток на датотеката.");
        var first = await fetch(0);
        var total = first.Value<long>("totalBytes");
        // The first response fixes the total, bounded to 1 byte through 100 MiB, and that total
        // drives the loop.
        if (total <= 0 || total > 100 * 1024 * 1024) throw new InvalidDataException("Невалиден одговор за преземањето.");
        var stream = new InMemoryRandomAccessStream();
        // On failure the stream is disposed and the exception rethrown; on success the caller owns
        // it.
        try
        {
            using var writer = new DataWriter(stream);
            using var hash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256);
            // For example, a total of 5,000,000 gives offsets 0, 2,097,152 and 4,194,304, and the
            // last chunk must be 805,696 bytes.
            for (long offset = 0; offset < total; offset += Chunk)
            {
                // Offset 0 reuses the first response instead of fetching it twice.
                var result = offset == 0 ? first : await fetch(offset);
                var bytes = Convert.FromBase64String(result.Value<string>("base64") ?? "");
                // Each chunk must agree with the first on total and digest, and its length and
                // nextOffset must match the position exactly, so any gap or overlap aborts.
                if (result.Value<long>("totalBytes") != total || result.Value<int>("chunkSize") != Chunk || !string.Equals(result.Value<string>("sha256"), id, StringComparison.OrdinalIgnoreCase) || bytes.Length != Math.Min(Chunk, total - offset) || result.Value<long>("nextOffset") != offset + bytes.Length) throw new InvalidDataException("Невалиден одговор за преземањето.");
                hash.AppendData(bytes);
                writer.WriteBytes(bytes);
                if (await writer.StoreAsync() != bytes.Length) throw new InvalidDataException("Невалиден одговор за преземањето.");
                // No delay follows the last chunk.
                if (offset + bytes.Length < total) await Task.Delay(750);
            }
            if (!Convert.ToHexString(hash.GetHashAndReset()).Equals(id, StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("Преземената датотека не одговара на отпечатокот.");
            // Detaching keeps the returned stream open when the writer is disposed.
            writer.DetachStream();
            // Rewinds so the consumer reads from the start.
            stream.Seek(0);
            // The content type comes only from the first response's file-name extension.
            var contentType = Path.GetExtension(first.Value<string>("fileName") ?? "").ToLowerInvariant() switch
            {
                ".mp4" => "video/mp4",
                ".webm" => "video/webm",
                ".ogg" => "video/ogg",
                _ => "application/octet-stream"
            };
            return new LessonMediaPreview(stream, contentType);
        }
        catch { stream.Dispose(); throw; }
    }

    internal static async Task<JObject> UploadAsync(KindergartenService service, string path, IProgress<int>? progress = null)
    {
        var file = new FileInfo(path);
        var extension = file.Extension.ToLowerInvariant();
        string[] limits = [".png", ".jpg", ".jpeg", ".webp", ".gif"];
        string[] video = [".mp4", ".webm", ".ogg"];
        // Images may be up to 10 MiB and videos up to 100 MiB; any other extension is capped at
        // 512 KiB, so a 600,000-byte .txt fails before the portal is contacted.
        var limit = limits.Contains(extension) ? 10 * 1024 * 1024 : video.Contains(extension) ? 100 * 1024 * 1024 : 512 * 1024;
        if (file.Length <= 0 || file.Length > limit) throw new InvalidOperationException("Лимит: слики 10 MB, видеа 100 MB, други датотеки 512 KB.");
        var session = await service.PortalAsync("center_material_upload", new JObject { ["module"] = "ec_materials", ["phase"] = "begin", ["fileName"] = file.Name, ["fileSize"] = file.Length });
        if (session.Value<int>("chunkSize") != Chunk) throw new InvalidDataException("Невалиден одговор за преносот.");
        await using var input = file.OpenRead();
        var buffer = new byte[Chunk];
        long offset = 0;
        while (offset < file.Length)
        {
            // Reads at most the remaining bytes; a short read sends a smaller chunk, and the
            // offset advances by count.
            var count = await input.ReadAsync(buffer.AsMemory(0, (int) Math.Min(Chunk, file.Length - offset)));
            if (count == 0) throw new EndOfStreamException();
            await Task.Delay(750);
            var result = await service.PortalAsync("center_material_upload", new JObject { ["module"] = "ec_materials", ["phase"] = "chunk", ["uploadId"] = session["uploadId"], ["offset"] = offset, ["base64"] = Convert.ToBase64String(buffer, 0, count) });
            offset += count;
            // The server acknowledges each chunk by returning the total number of bytes received
            // so far.
            if (result.Value<long>("nextOffset") != offset) throw new InvalidDataException("Невалиден одговор за преносот.");
            // Integer percent, floored: 3,000,000 of 5,000,000 bytes reports 60.
            progress?.Report((int) ((offset * 100) / file.Length));
        }
        await Task.Delay(750);
        return await service.PortalAsync("center_material_upload", new JObject { ["module"] = "ec_materials", ["phase"] = "complete", ["uploadId"] = session["uploadId"] });
    }

    internal static async Task DownloadAsync(KindergartenService service, string id, string path)
    {
        var temporary = path + ".almanac-download";
        try
        {
            await using (var output = new FileStream(temporary, FileMode.Create, FileAccess.Write, FileShare.None))
            {
                long offset = 0, total = 0;
                do
                {
                    var result = await service.PortalAsync("center_material_download", new JObject { ["attachmentId"] = id, ["chunked"] = true, ["offset"] = offset });
                    var bytes = Convert.FromBase64String(result.Value<string>("base64"));
                    // Later responses are checked against the total taken from the first.
                    if (offset == 0) total = result.Value<long>("totalBytes");
                    if (total <= 0 || total > 100 * 1024 * 1024 || result.Value<long>("totalBytes") != total || result.Value<int>("chunkSize") != Chunk || result.Value<string>("sha256") != id || bytes.Length != Math.Min(Chunk, total - offset) || result.Value<long>("nextOffset") != offset + bytes.Length) throw new InvalidDataException("Невалиден одговор за преземањето.");
                    await output.WriteAsync(bytes);
                    offset += bytes.Length;
                    if (offset < total) await Task.Delay(750);
                } while (offset < total);
            }
            // The whole file is hashed only after the writer is closed, then moved over the
            // target.
            await using (var input = File.OpenRead(temporary))
                if (!Convert.ToHexString(await SHA256.HashDataAsync(input)).Equals(id, StringComparison.OrdinalIgnoreCase)) throw new InvalidDataException("Преземената датотека не одговара на отпечатокот.");
            File.Move(temporary, path, true);
        }
        finally
        {
            // After a successful move the temporary file is already gone; otherwise the partial
            // file is removed.
            if (File.Exists(temporary)) File.Delete(temporary);
        }
    }
}
