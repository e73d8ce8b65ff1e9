''' <summary>
''' Fourteen enumeration members, numbered from zero in declared order, Makedonski being zero.
''' </summary>
Public Enum LanguageX
    Makedonski
    Albanski
    Turski
    Angliski
    Germanski
    Italijanski
    Francuski
    Ruski
    Spanski
    Srpski
    Grcki
    Kineski
    Arapski
    Romanski
End Enum
