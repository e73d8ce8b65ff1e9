/*
 * Keeps one remembered Google session token in the Windows credential vault under a fixed resource
 * name. Read returns the first stored entry, or null on any failure. Save validates the token,
 * adds it, then removes entries stored under other usernames. Clear removes every entry.
 */
using System;
using System.IO;
using System.Linq;
using Windows.Security.Credentials;

namespace Almanac;

internal static class RememberedGoogleSession
{
    private const string Resource = "Almanac.Desktop.GoogleSession";
    internal static (string Username, string Session)? Read()
    {
        try
        {
            // FindAllByResource can throw when nothing is stored. The catch below turns that, and
            // any other error, into null.
            var item = new PasswordVault().FindAllByResource(Resource).FirstOrDefault();
            if (item is null) return null;
            // The password is filled only after RetrievePassword.
            item.RetrievePassword();
            return (item.UserName, item.Password);
        }
        catch { return null; }
    }

    internal static void Save(string username, string token)
    {
        // The token must be exactly 64 hex digits in either case, and the username must not be
        // blank.
        if (string.IsNullOrWhiteSpace(username) || token.Length != 64 || token.Any(c => !Uri.IsHexDigit(c)))
            throw new InvalidDataException("Запаметената најава не е валидна. Најавете се повторно.");
        var vault = new PasswordVault();
        vault.Add(new PasswordCredential(Resource, username, token));
        // Removal runs after the add, so a failed add leaves earlier entries in place.
        foreach (var item in vault.FindAllByResource(Resource))
            if (!string.Equals(item.UserName, username, StringComparison.Ordinal)) vault.Remove(item);
    }

    internal static void Clear()
    {
        var vault = new PasswordVault();
        IReadOnlyList<PasswordCredential> items;
        try { items = vault.FindAllByResource(Resource); }
        catch (Exception ex) when (ex.HResult == unchecked((int)0x80070490)) { return; }

        foreach (var item in items)
            vault.Remove(item);
    }
}
