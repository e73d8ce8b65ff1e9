/*
 * Immutable record with value equality, grouping a user, connection, language and module name.
 */
using System;
using root;
using TranslateX;

namespace Almanac;

public sealed record class DiagnosticSessionNavigation(
    User User,
    User_Connection School,
    LanguageX Language,
    String Module
);
