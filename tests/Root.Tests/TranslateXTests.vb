Public Class TranslateXTests
    <Fact>
    Public Sub LoadGivesTheLoginTextInTheChosenLanguage()
        Dim texts = New Language()
        Assert.Equal("Username", texts.Load(LanguageX.Angliski, TranslateID.Username))
        Assert.Equal("Корисничко име", texts.Load(LanguageX.Makedonski, TranslateID.Username))
    End Sub

    <Fact>
    Public Sub LoadFallsBackToMacedonianThenToTheKeyName()
        Dim texts = New Language()
        ' A value outside the fourteen languages has no text of its own.
        Assert.Equal("Лозинка", texts.Load(CType(99, LanguageX), TranslateID.Password))
        ' A key that has no row at all comes back as its name.
        Assert.Equal("99", texts.Load(LanguageX.Angliski, CType(99, TranslateID)))
    End Sub

    <Fact>
    Public Sub TranslateAnswersARegisteredPhraseFromTheCatalog()
        FeedbackReadReceiptText.EnsureRegistered()
        Assert.Equal("Read", TextTranslationData.Translate("Прочитано", LanguageX.Angliski))
        Assert.Equal("مقروءة", TextTranslationData.Translate("Прочитано", LanguageX.Arapski))
        ' Any of the phrase's texts finds the same entry.
        Assert.Equal("Прочитано", TextTranslationData.Translate("Read", LanguageX.Makedonski))
        ' The catalog holds thirteen texts, so Romanian falls through the tables to the source text.
        Assert.Equal("Прочитано", TextTranslationData.Translate("Прочитано", LanguageX.Romanski))
    End Sub

    <Fact>
    Public Sub TranslateGivesAnUnknownTextBackUnchanged()
        Assert.Equal("  Непознат текст ", TextTranslationData.Translate("  Непознат текст ", LanguageX.Angliski))
        Assert.Equal("Непознат текст", TextTranslationData.Translate("Непознат текст", LanguageX.Arapski))
    End Sub
End Class
