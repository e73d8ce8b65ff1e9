' Maps trimmed text, ignoring case, to a shared row of exactly thirteen translations, and returns
' the row entry whose index equals the integer value of a LanguageX. Register indexes each row
' under every one of its strings, so TryTranslate accepts the text in any language. It returns
' False for Nothing, unknown text or an index outside the thirteen entries.
Option Infer On
Option Strict On
Option Explicit On

Imports System.Collections.Concurrent

Public Module ApplicationTextCatalog
    Private ReadOnly Entries As New ConcurrentDictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

    Public Sub Register(ParamArray translations As String())
        If translations Is Nothing OrElse translations.Length <> 13 OrElse translations.Any(Function(t) String.IsNullOrWhiteSpace(t)) Then
            Throw New ArgumentException("All 13 language translations are required.", NameOf(translations))
        End If

        Dim values = CType(translations.Clone(), String())
        Entries(translations(0).Trim()) = values

        For Each translation In values
            ' TryAdd keeps the first row registered for a shared string, unlike the overwrite just
            ' above it.
            Entries.TryAdd(translation.Trim(), values)
        Next
    End Sub

    Public Function TryTranslate(source As String, language As LanguageX, ByRef translated As String) As Boolean
        translated = Nothing

        If source Is Nothing Then
            Return False
        End If

        Dim values As String() = Nothing
        If Not Entries.TryGetValue(source.Trim(), values) Then
            Return False
        End If

        Dim index = CInt(language)
        If index < 0 OrElse index >= values.Length Then
            Return False
        End If

        translated = values(index)
        Return True
    End Function
End Module
