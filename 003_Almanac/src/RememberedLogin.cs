/*
 * Keeps at most one remembered username and password in the Windows credential vault under a fixed
 * resource name. Save clears all stored entries before adding, and Read and Clear swallow every
 * error.
 */
using Windows.Security.Credentials;

namespace Almanac;

internal static class RememberedLogin
{
    private const string Resource = "Almanac.Desktop.Login";
    internal static (string Username, string Password)? Read()
    {
        try
        {
            // Only the first entry is used, and any failure, including none stored, yields null.
            var item = new PasswordVault().FindAllByResource(Resource).FirstOrDefault();
            if (item is null) return null;
            item.RetrievePassword();
            return (item.UserName, item.Password);
        }
        catch { return null; }
    }

    internal static void Save(string username, string password)
    {
        var vault = new PasswordVault();
        // Entries are cleared before the add, so a failed add leaves no login saved.
        Clear();
        vault.Add(new PasswordCredential(Resource, username, password));
    }

    internal static void Clear()
    {
        var vault = new PasswordVault();
        try
        {
            foreach (var item in vault.FindAllByResource(Resource))
                vault.Remove(item);
        }
        catch
        {
            // No saved credential is consistent with the requested state.
        }
    }
}
