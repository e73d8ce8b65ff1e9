''' <summary>
''' Event data holding the LanguageX chosen when a language changes; the constructor fixes the
''' value, and a read-only property exposes it.
''' </summary>
Public Class LanguageChangedEventArgs
    Inherits EventArgs

    ' Variables
    ' --------------------------------------------------
    Private _Language As LanguageX
    ' --------------------------------------------------

    ' Constructor
    ' --------------------------------------------------
    Public Sub New(language As LanguageX)
        ' Any LanguageX value is accepted without a check.
        _Language = language
    End Sub
    ' --------------------------------------------------

    ' Properties
    ' --------------------------------------------------
    Public ReadOnly Property Language As LanguageX
        Get
            Return _Language
        End Get
    End Property
    ' --------------------------------------------------
End Class
