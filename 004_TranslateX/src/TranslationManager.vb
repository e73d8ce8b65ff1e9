''' <summary>
''' Holds the application's current language, English at start, and raises LanguageChanged with a
''' Nothing sender only when a different value is assigned.
''' </summary>
Public Module TranslationManager
    Private CurrentLanguageValue As LanguageX = LanguageX.Angliski

    Public Event LanguageChanged As EventHandler(Of LanguageChangedEventArgs)

    Public Property CurrentLanguage As LanguageX
        Get
            Return CurrentLanguageValue
        End Get
        Set(value As LanguageX)
            If CurrentLanguageValue = value Then Return

            CurrentLanguageValue = value
            RaiseEvent LanguageChanged(Nothing, New LanguageChangedEventArgs(value))
        End Set
    End Property
End Module
