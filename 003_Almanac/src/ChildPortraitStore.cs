using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace Almanac;

/// <summary>
/// Reads child images encrypted in local application data, keyed separately for actor, company,
/// module, and child; another Windows profile cannot unwrap them.
/// </summary>
internal static class ChildPortraitStore
{

	/// <summary>Derives the user/company/module/child DPAPI files without storing request-derived names.</summary>
	private static (String Path,Byte[] Scope) Locate(SchoolModuleNavigation navigation,String module,Int64 childId)
	{
		// Only the two child modules and positive ids get a file; anything else throws.
		if (navigation.User.ID<=0||childId<=0||module!="children"&&module!="ec_children")
		{
			throw new DesktopAccessException();
		}
		var guid=InstitutionId.Read(navigation.School.Company_ID).WireValue;
		// The user id, institution, module and child id all feed the hash, so each combination
		// maps to its own file name and entropy; changing the format string orphans existing
		// files.
		var scope=SHA256.HashData(Encoding.UTF8.GetBytes(FormattableString.Invariant($"Almanac.ChildPortrait/v1/{navigation.User.ID}/{guid}/{module}/{childId}")));
		return (Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
"Almanac","ChildPortraits"),Convert.ToHexString(scope)+".dpapi"),scope);
	}

	/// <summary>Returns null when encrypted data are missing, corrupt, or belong to another user/scope.</summary>
	internal static async Task<String?> ReadAsync(SchoolModuleNavigation navigation,String module,Int64 childId)
	{
		var (path,scope)=Locate(navigation,module,childId);
		try
		{
			var bytes=await File.ReadAllBytesAsync(path);
			// The scope hash is also DPAPI entropy, so a file copied under another child's name
			// fails to decrypt and yields null.
			return Encoding.UTF8.GetString(ProtectedData.Unprotect(bytes,scope,DataProtectionScope.CurrentUser));
		}
		catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or CryptographicException)
		{
			return null;
		}
	}
}
