using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using root;

namespace Almanac;

/// <summary>
/// The partial school archive the security centre exports (.almanac-backup): a JSON header naming
/// the institution and time, and the school data read from the server, encrypted with AES-GCM
/// under a key derived from the separate recovery password. The header is bound into the
/// encryption, so a package cannot be moved to another institution or re-dated. Checking a
/// package restores nothing.
/// </summary>
internal static class PortableSchoolArchive
{
    internal const string Format = "almanac-portable-school";
    internal const long MaxBytes = 64L * 1024 * 1024;
    private const int Iterations = 600_000;
    private const string Damaged = "Архивскиот пакет не може да се отвори: погрешна recovery лозинка или оштетен пакет.";

    internal sealed record Summary(DateTimeOffset CreatedAtUtc, Almanac_Structure_Data_Out Data);

    internal static byte[] Create(Almanac_Structure_Data_Out data, User_Connection school, string password)
    {
        string company = InstitutionId.Read(school.Company_ID).WireValue;
        string created = DateTimeOffset.UtcNow.ToString("O");
        byte[] salt = RandomNumberGenerator.GetBytes(16), nonce = RandomNumberGenerator.GetBytes(12), tag = new byte[16];
        byte[] plain = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(data));
        byte[] cipher = new byte[plain.Length];
        using (var aes = new AesGcm(Key(password, salt), tag.Length))
            aes.Encrypt(nonce, plain, cipher, tag, Header(company, created));
        return Encoding.UTF8.GetBytes(new JObject
        {
            ["format"] = Format,
            ["version"] = 1,
            ["companyGuid"] = company,
            ["createdAtUtc"] = created,
            ["salt"] = Convert.ToBase64String(salt),
            ["nonce"] = Convert.ToBase64String(nonce),
            ["tag"] = Convert.ToBase64String(tag),
            ["data"] = Convert.ToBase64String(cipher)
        }.ToString(Formatting.None));
    }

    /// <summary>A package is portable when it opens as this format's JSON header; anything else is legacy.</summary>
    internal static bool IsPortable(byte[] package) => Open(package) is not null;

    internal static Summary Verify(byte[] package, User_Connection school, string password)
    {
        var header = Open(package) ?? throw new InvalidDataException(Damaged);
        string company = header.Value<string>("companyGuid")!, created = header.Value<string>("createdAtUtc")!;
        // A package of another institution is refused before the password is tried.
        AlmanacIdentityContract.RequireSameInstitution(company, school.Company_ID);
        try
        {
            byte[] salt = Convert.FromBase64String(header.Value<string>("salt")!), nonce = Convert.FromBase64String(header.Value<string>("nonce")!);
            byte[] tag = Convert.FromBase64String(header.Value<string>("tag")!), cipher = Convert.FromBase64String(header.Value<string>("data")!);
            byte[] plain = new byte[cipher.Length];
            using (var aes = new AesGcm(Key(password, salt), tag.Length))
                aes.Decrypt(nonce, cipher, tag, plain, Header(company, created));
            var data = JsonConvert.DeserializeObject<Almanac_Structure_Data_Out>(Encoding.UTF8.GetString(plain)) ?? throw new InvalidDataException(Damaged);
            return new Summary(DateTimeOffset.Parse(created, System.Globalization.CultureInfo.InvariantCulture), data);
        }
        catch (Exception ex) when (ex is CryptographicException or FormatException or ArgumentException or JsonException)
        {
            throw new InvalidDataException(Damaged);
        }
    }

    /// <summary>Refuses a file larger than MaxBytes before reading it.</summary>
    internal static async Task<byte[]> ReadBoundedAsync(string path)
    {
        if (new FileInfo(path).Length > MaxBytes) throw new InvalidDataException(Damaged);
        return await File.ReadAllBytesAsync(path);
    }

    /// <summary>Writes the package, reads it back and opens it again with the same school and password.</summary>
    internal static async Task WriteVerifiedAsync(string path, byte[] bytes, User_Connection school, string password)
    {
        await File.WriteAllBytesAsync(path, bytes);
        byte[] written = await ReadBoundedAsync(path);
        if (!written.AsSpan().SequenceEqual(bytes)) throw new InvalidDataException(Damaged);
        await Task.Run(() => Verify(written, school, password));
    }

    private static JObject? Open(byte[] package)
    {
        try
        {
            // Dates stay text: the header's exact createdAtUtc is part of the encryption.
            using var reader = new JsonTextReader(new StringReader(Encoding.UTF8.GetString(package))) { DateParseHandling = DateParseHandling.None };
            return JToken.ReadFrom(reader) is JObject header && header.Value<string>("format") == Format
                && header["version"]?.Type == JTokenType.Integer && header.Value<int>("version") == 1
                && header["companyGuid"]?.Type == JTokenType.String && header["createdAtUtc"]?.Type == JTokenType.String ? header : null;
        }
        catch (JsonException) { return null; }
    }

    private static byte[] Key(string password, byte[] salt) =>
        Rfc2898DeriveBytes.Pbkdf2(password, salt, Iterations, HashAlgorithmName.SHA256, 32);

    private static byte[] Header(string company, string created) => Encoding.UTF8.GetBytes(Format + "\n1\n" + company + "\n" + created);
}
