/*
 * Signs in with Google by opening a helper page in the default browser and waiting on a loopback
 * TCP listener for the browser to hand back an id_token. A random hex nonce links every step: it
 * appears in the callback state, the helper page query, the script nonce allowed by the
 * Content-Security-Policy, and the posted JSON. A GET to the callback serves a small page whose
 * script posts the credential to /complete, and other requests get a 404 while the loop keeps
 * accepting. A three-minute cancellation bounds the whole exchange, and the listener is stopped on
 * every exit.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using TranslateX;
using Windows.System;

namespace Almanac
{
    /// <summary>
    /// Sign-in with the user's already-signed-in browser session. Opens the
    /// helper page, which returns the Google id_token to a one-shot 127.0.0.1
    /// listener; the nonce is checked before the token is handed back.
    /// </summary>
    internal static class GoogleBrowserLogin
    {
        /// <summary>
        /// Recomputed on each access, and no step requires the folder to exist, because both
        /// readers cope with its absence.
        /// </summary>
        private static string MarkerPath => Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Almanac", "google-account.txt");

        /// <summary>Last account completed in this browser profile, if any.</summary>
        internal static string? RememberedAccount
        {
            // Any read failure, such as a missing file or folder, yields null instead of an
            // exception; a file holding only whitespace yields an empty string, not null.
            get { try { return File.ReadAllText(MarkerPath).Trim(); } catch { return null; } }
        }

        /// <summary>
        /// Skipped when the file is absent, so calling it twice is harmless.
        /// </summary>
        internal static void Forget() { if (File.Exists(MarkerPath)) { File.Delete(MarkerPath); } }

        internal static async Task<(string IdToken, string Nonce)> SignInAsync(LanguageX language)
        {
            // 32 random bytes become 64 lowercase hex characters, which need no URL escaping and
            // are compared verbatim against request lines and JSON.
            var nonce = Convert.ToHexString(RandomNumberGenerator.GetBytes(32)).ToLowerInvariant();
            using var cancel = new CancellationTokenSource(TimeSpan.FromMinutes(3));

            // Port 0 lets the OS pick a free port, which is read back for the callback URL.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                var port = ((IPEndPoint)listener.LocalEndpoint).Port;
                var callback = $"http://127.0.0.1:{port}/callback?state={nonce}";

                // Any language not listed falls back to "mk".
                var localeCode = language switch
                {
                    LanguageX.Albanski => "sq",
                    LanguageX.Turski  => "tr",
                    LanguageX.Angliski  => "en",
                    LanguageX.Germanski   => "de",
                    LanguageX.Italijanski  => "it",
                    LanguageX.Francuski   => "fr",
                    LanguageX.Ruski  => "ru",
                    LanguageX.Spanski  => "es",
                    LanguageX.Srpski  => "sr",
                    LanguageX.Grcki    => "el",
                    LanguageX.Kineski  => "zh",
                    LanguageX.Arapski   => "ar",
                    LanguageX.Romanski => "ro",
                    _                  => "mk",
                };

                // The callback is escaped because it contains '?' and '='.
                var uri = "https://sign-in-helper.example/google-desktop.html?callback=" + Uri.EscapeDataString(callback)
                    + "&nonce=" + nonce + "&lang=" + localeCode;
                var opened = await Launcher.LaunchUriAsync(new Uri(uri));
                if (!opened) { throw new InvalidOperationException("Не може да се отвори прелистувачот за Google најава."); }

                // Each iteration serves one connection, and only a valid completion leaves the
                // loop.
                while (true)
                {
                    using var client = await listener.AcceptTcpClientAsync(cancel.Token);
                    client.ReceiveTimeout = 10000;
                    await using var stream = client.GetStream();

                    var received = new List<byte>();
                    var one = new byte[1];
                    // Bytes are read one at a time so reading stops exactly at the blank line
                    // ending the headers, leaving the body in the stream for ReadExactlyAsync.
                    // After 8192 bytes without one, whatever arrived is parsed as the header.
                    while (received.Count < 8192)
                    {
                        if (await stream.ReadAsync(one.AsMemory(), cancel.Token) == 0) { break; }
                        received.Add(one[0]);
                        if (received.Count >= 4 && Encoding.ASCII.GetString(received.GetRange(received.Count - 4, 4).ToArray()) == "\r\n\r\n") { break; }
                    }

                    var header = Encoding.ASCII.GetString(received.ToArray());
                    var line = header.Split("\r\n")[0];
                    // Exact match only: an HTTP/1.0 request or a different query string falls
                    // through to the 404 branch.
                    var isCallback = line == "GET /callback?state=" + nonce + " HTTP/1.1";
                    var isComplete = line == "POST /complete?state=" + nonce + " HTTP/1.1";
                    var contentType = "text/html; charset=utf-8";
                    string? token = null;
                    string response;

                    if (isCallback)
                    {
                        // The script reads the credential and nonce from the URL fragment, which
                        // the browser never sends to the server, and strips the fragment from
                        // history. It then posts them to /complete with the same query so the
                        // state still matches; NONCE is replaced so the script passes the CSP.
                        response = (@"<!doctype html><meta charset=""utf-8""><meta name=""referrer"" content=""no-referrer""><title>Almanac</title><p id=""status"">Се завршува најавата…</p>" + "\n"
                            + @"<script nonce=""NONCE"">const p=new URLSearchParams(location.hash.slice(1));history.replaceState(null,'',location.pathname+location.search);fetch('/complete'+location.search,{method:'POST',headers:{'Content-Type':'application/json'},body:JSON.stringify({token:p.get('credential'),nonce:p.get('nonce')})}).then(r=>{document.getElementById('status').textContent=r.ok?'Врати се во Almanac. Можеш да го затвориш овој таб.':'Најавата не успеа.';});</script>").Replace("NONCE", nonce);
                    }
                    else if (isComplete)
                    {
                        var lengthHeader = header.Split("\r\n")
                            .FirstOrDefault(h => h.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase));
                        // A missing, non-numeric, zero or over-32768 length throws, which ends the
                        // whole sign-in, not just this request.
                        if (!int.TryParse(lengthHeader?.Split(':')[1].Trim(), out var length) || length < 1 || length > 32768)
                        {
                            throw new InvalidOperationException("Невалиден одговор од Google.");
                        }

                        var body = new byte[length];
                        // Throws if the connection closes before the stated number of bytes
                        // arrives.
                        await stream.ReadExactlyAsync(body.AsMemory(), cancel.Token);
                        var json = JObject.Parse(Encoding.UTF8.GetString(body));
                        // The body nonce must match as well as the state in the request line.
                        if (json.Value<string>("nonce") != nonce || string.IsNullOrEmpty(json.Value<string>("token")))
                        {
                            throw new InvalidOperationException("Google најавата не одговара на барањето.");
                        }

                        token = json.Value<string>("token");
                        response = "{}";
                        contentType = "application/json";
                    }
                    else
                    {
                        response = "Not found";
                    }

                    var bytes = Encoding.UTF8.GetBytes(response);
                    // Connection: close tells the browser that each connection carries exactly one
                    // request.
                    var headerBytes = Encoding.ASCII.GetBytes($"HTTP/1.1 {(isCallback | isComplete ? "200 OK" : "404 Not Found")}\r\nContent-Type: {contentType}\r\nContent-Length: {bytes.Length}\r\nCache-Control: no-store\r\nReferrer-Policy: no-referrer\r\nContent-Security-Policy: default-src 'none'; script-src 'nonce-{nonce}'; connect-src 'self'\r\nConnection: close\r\n\r\n");
                    await stream.WriteAsync(headerBytes.AsMemory(), cancel.Token);
                    await stream.WriteAsync(bytes.AsMemory(), cancel.Token);

                    // Returns only after the response is written, so the page's fetch sees a
                    // successful status.
                    if (token != null) { return (token, nonce); }
                }
            }
            catch (OperationCanceledException) { throw new InvalidOperationException("Google најавата е откажана или истече. Обидете се повторно."); }
            finally
            {
                // Frees the port on success, error or cancellation.
                listener.Stop();
            }
        }
    }
}
