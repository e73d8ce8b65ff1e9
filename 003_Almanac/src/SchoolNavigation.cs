using root;
using TranslateX;

namespace Almanac
{
    /// <summary>
    /// Immutable payload for navigating to a school.
    /// Created as a record — automatic equality, GetHashCode, ToString.
    ///
    /// - LoginResult: the result of the login
    /// - School: the selected school connection
    /// - Language: the display language
    /// - OwnerHwnd: the owner window handle for dialogs
    /// </summary>
    public sealed record SchoolNavigation(
        Data_Out_Login LoginResult,
        User_Connection School,
        LanguageX Language,
        nint OwnerHwnd);
}
