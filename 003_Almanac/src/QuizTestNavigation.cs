/*
 * Carries a user, school connection, language and module string together as one value-equal record
 * with init-only properties.
 */
using root;
using TranslateX;

namespace Almanac;

public sealed record QuizTestNavigation(User User, User_Connection School, LanguageX Language, string Module) { }
