/*
 * Bundles into one immutable, value-compared record a user, a school connection, a language, a
 * context key and title, an optional route and an optional form snapshot.
 */
using System.Net.Http.Headers;
using Windows.Foundation;
using Windows.Storage;
using Windows.Storage.Pickers;
using root;
using TranslateX;
#nullable enable
#pragma warning disable CS0162

namespace Almanac;

public sealed record FeedbackNavigation(
    User User,
    User_Connection School,
    LanguageX Language,
    string ContextKey,
    string ContextTitle,
    string? ContextRoute,
    IReadOnlyDictionary<string, object?>? FormSnapshot);
#pragma warning restore CS0162
