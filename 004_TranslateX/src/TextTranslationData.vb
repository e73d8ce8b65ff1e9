' Resolves a source string to its text in a chosen language by trying several lookup tables in a
' fixed order. It returns the input unchanged when no table gives a non-blank entry. Translate
' drives the search: an exact-match catalog first, then trimmed and canonicalised keys against the
' almanac, roster, academic-period, student-lifecycle and general tables. After those come a
' mojibake-repaired key and then the Arabic and English fallback tables. The tables are
' module-level dictionaries shared by every caller; T builds one language-to-text row for them.
Imports System.Text

Partial Public Module TextTranslationData
    Private ReadOnly AlmanacTextsBySource As New Dictionary(Of String, Dictionary(Of LanguageX, String))
    Private ReadOnly TextsBySource As New Dictionary(Of String, Dictionary(Of LanguageX, String))
    Private ReadOnly RosterTextsBySource As New Dictionary(Of String, Dictionary(Of LanguageX, String))
    Private ReadOnly AcademicPeriodTextsBySource As New Dictionary(Of String, Dictionary(Of LanguageX, String))
    Private ReadOnly StudentLifecycleTextsBySource As New Dictionary(Of String, Dictionary(Of LanguageX, String))
    Private ReadOnly EnglishFallbackBySource As New Dictionary(Of String, String)
    Private ReadOnly AlmanacPresentationEnglishBySource As New Dictionary(Of String, String)
    Private ReadOnly ArabicFallbackBySource As New Dictionary(Of String, String)
    ''' <summary>
    ''' Rewrites a trimmed key to the key the tables are filed under; the Lazy builds the dictionary
    ''' on first use.
    ''' </summary>
    Private ReadOnly CanonicalSourceKeys As New Lazy(Of Dictionary(Of String, String))(Function() New Dictionary(Of String, String)())

    Public Function Translate(sourceText As String, language As LanguageX) As String
        ' Null, empty and whitespace-only input is returned exactly as passed.
        If String.IsNullOrWhiteSpace(sourceText) Then Return sourceText

        Dim exactTranslation As String = Nothing
        ' The catalog is checked with the untrimmed text, before any trimming or key rewriting.
        If ApplicationTextCatalog.TryTranslate(sourceText, language, exactTranslation) Then
            Return exactTranslation
        End If

        ' Every later table is keyed by trimmed text, so input with leading or trailing spaces
        ' still finds its entry.
        Dim key = sourceText.Trim()

        Dim canonicalKey As String = Nothing
        If CanonicalSourceKeys.Value.TryGetValue(key, canonicalKey) Then
            key = canonicalKey
        End If

        Dim localized As Dictionary(Of LanguageX, String) = Nothing
        ' Specialised tables are tried before the general one, so a key present in several
        ' resolves from the first that has a non-blank text for the language; a blank entry does
        ' not stop the search.
        If AlmanacTextsBySource.TryGetValue(key, localized) Then
            Dim translatedText As String = Nothing
            If localized.TryGetValue(language, translatedText) AndAlso Not String.IsNullOrWhiteSpace(translatedText) Then
                Return translatedText
            End If
        End If

        If RosterTextsBySource.TryGetValue(key, localized) Then
            Dim translatedText As String = Nothing
            If localized.TryGetValue(language, translatedText) AndAlso Not String.IsNullOrWhiteSpace(translatedText) Then
                Return translatedText
            End If
        End If

        If AcademicPeriodTextsBySource.TryGetValue(key, localized) Then
            Dim translatedText As String = Nothing
            If localized.TryGetValue(language, translatedText) AndAlso Not String.IsNullOrWhiteSpace(translatedText) Then
                Return translatedText
            End If
        End If

        If StudentLifecycleTextsBySource.TryGetValue(key, localized) Then
            Dim translatedText As String = Nothing
            If localized.TryGetValue(language, translatedText) AndAlso Not String.IsNullOrWhiteSpace(translatedText) Then
                Return translatedText
            End If
        End If

        If TextsBySource.TryGetValue(key, localized) Then
            Dim translatedText As String = Nothing
            If localized.TryGetValue(language, translatedText) AndAlso Not String.IsNullOrWhiteSpace(translatedText) Then
                Return translatedText
            End If
        End If

        ' Retries only the general table, with the key re-read as UTF-8 bytes that had been shown
        ' as Windows-1251; the retry runs only when the repair actually changed the key.
        Dim normalizedKey = NormalizeMojibakeSource(key)
        If Not String.Equals(normalizedKey, key, StringComparison.Ordinal) AndAlso TextsBySource.TryGetValue(normalizedKey, localized) Then
            Dim translatedText As String = Nothing
            If localized.TryGetValue(language, translatedText) AndAlso Not String.IsNullOrWhiteSpace(translatedText) Then
                Return translatedText
            End If
        End If

        ' Arabic has its own fallback table, tried with the key and then with the repaired key,
        ' before the English fallbacks below.
        If language = LanguageX.Arapski Then
            Dim arabicText As String = Nothing
            If ArabicFallbackBySource.TryGetValue(key, arabicText) AndAlso Not String.IsNullOrWhiteSpace(arabicText) Then
                Return arabicText
            End If
            If Not String.Equals(normalizedKey, key, StringComparison.Ordinal) AndAlso ArabicFallbackBySource.TryGetValue(normalizedKey, arabicText) AndAlso Not String.IsNullOrWhiteSpace(arabicText) Then
                Return arabicText
            End If
        End If

        ' Every language except Makedonski, Arabic included, may fall back to English; the
        ' presentation table is consulted with the unrepaired key only, while Makedonski goes
        ' straight to returning the input.
        If language <> LanguageX.Makedonski Then
            Dim englishText As String = Nothing
            If AlmanacPresentationEnglishBySource.TryGetValue(key, englishText) AndAlso Not String.IsNullOrWhiteSpace(englishText) Then
                Return englishText
            End If
            If EnglishFallbackBySource.TryGetValue(key, englishText) AndAlso Not String.IsNullOrWhiteSpace(englishText) Then
                Return englishText
            End If
            If Not String.Equals(normalizedKey, key, StringComparison.Ordinal) AndAlso EnglishFallbackBySource.TryGetValue(normalizedKey, englishText) AndAlso Not String.IsNullOrWhiteSpace(englishText) Then
                Return englishText
            End If
        End If

        ' The original, untrimmed text comes back when nothing matched.
        Return sourceText
    End Function

    ''' <summary>
    ''' Re-encodes the text with code page 1251 and decodes the bytes as UTF-8, undoing UTF-8 text
    ''' that was mis-read as Windows-1251. Only text containing the Cyrillic capital Er is
    ''' attempted; a blank result or any exception returns the input untouched.
    ''' </summary>
    Private Function NormalizeMojibakeSource(sourceText As String) As String
        If String.IsNullOrWhiteSpace(sourceText) OrElse sourceText.IndexOf("Р"c) < 0 Then Return sourceText

        Try
            ' On .NET Core and later, code page 1251 is available only through this provider, so
            ' it must be registered before GetEncoding; a failure there lands in the Catch.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Dim bytes = Encoding.GetEncoding(1251).GetBytes(sourceText)
            Dim decoded = Encoding.UTF8.GetString(bytes)
            Return If(String.IsNullOrWhiteSpace(decoded), sourceText, decoded)
        Catch ex As Exception
            Return sourceText
        End Try
    End Function

    ''' <summary>
    ''' Builds one row of per-language texts from positional arguments in the order shown; when ro
    ''' is Nothing the Romanian entry reuses the English text, but an empty string is kept as given.
    ''' </summary>
    Private Function T(mk As String, sq As String, tr As String, en As String, de As String, it As String, fr As String, ru As String, es As String, sr As String, el As String, zh As String, ar As String, Optional ro As String = Nothing) As Dictionary(Of LanguageX, String)
        Return New Dictionary(Of LanguageX, String) From {
            {LanguageX.Makedonski, mk},
            {LanguageX.Albanski, sq},
            {LanguageX.Turski, tr},
            {LanguageX.Angliski, en},
            {LanguageX.Germanski, de},
            {LanguageX.Italijanski, it},
            {LanguageX.Francuski, fr},
            {LanguageX.Ruski, ru},
            {LanguageX.Spanski, es},
            {LanguageX.Srpski, sr},
            {LanguageX.Grcki, el},
            {LanguageX.Kineski, zh},
            {LanguageX.Arapski, ar},
            {LanguageX.Romanski, If(ro, en)}
        }
    End Function
End Module
