' Forwards each lookup to a private LangData instance created once per Language object.
Option Infer On
Option Strict On
Option Explicit On

Public Class Language

    Private ReadOnly DataX As New LangData

    Public Function Load(language As LanguageX, key As TranslateID) As String
        Return DataX.GetText(language, key)
    End Function
End Class
