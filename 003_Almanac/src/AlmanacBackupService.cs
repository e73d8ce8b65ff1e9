using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using root;

namespace Almanac;

/// <summary>
/// Checksums for backup packages and chunks, and the check of a legacy school package: one the
/// earlier desktop sealed for the signed-in Windows account (DPAPI, bound to the username and the
/// institution) rather than with a recovery password.
/// </summary>
internal static class AlmanacBackupService
{
    /// <summary>The SHA-256 of the bytes as 64 lowercase hex characters.</summary>
    internal static string Checksum(byte[] bytes) => Convert.ToHexStringLower(SHA256.HashData(bytes));

    /// <summary>
    /// Opens a legacy package under the current login and returns its school data. A package of
    /// another account or institution does not open; data naming another institution is refused.
    /// </summary>
    internal static Almanac_Structure_Data_Out Verify(byte[] package, User user, User_Connection school)
    {
        string company = InstitutionId.Read(school.Company_ID).WireValue;
        byte[] scope = Encoding.UTF8.GetBytes("almanac-backup\n" + user.Username.ToLowerInvariant() + "\n" + company.ToLowerInvariant());
        try
        {
            var data = JsonConvert.DeserializeObject<Almanac_Structure_Data_Out>(
                Encoding.UTF8.GetString(ProtectedData.Unprotect(package, scope, DataProtectionScope.CurrentUser)))
                ?? throw new InvalidDataException("Legacy пакетот е празен.");
            AlmanacIdentityContract.RequireSameInstitution(data.Company_GUID, company);
            return data;
        }
        catch (Exception ex) when (ex is CryptographicException or JsonException)
        {
            throw new InvalidDataException("Legacy пакетот не може да се отвори со тековната најава.");
        }
    }
}
