''' <summary>
''' Const is a Visual Basic keyword, so the class name needs brackets. Each field is one shared
''' instance reused by every caller.
''' </summary>
Public NotInheritable Class [Const]

    ''' <summary>
    ''' The LanguageDeDe
    ''' </summary>
    Public Shared ReadOnly LanguageDeDe As LinguLanguage = _
        New LinguLanguage("de-DE", "Deutsch", Nothing)

    ''' <summary>
    ''' The LanguageEnGb
    ''' </summary>
    Public Shared ReadOnly LanguageEnGb As LinguLanguage = _
        New LinguLanguage("en-GB", "English", Nothing)

    ''' <summary>
    ''' The LanguageUzUz
    ''' </summary>
    Public Shared ReadOnly LanguageUzUz As LinguLanguage = _
        New LinguLanguage("uz-UZ", "Uzbek", Nothing)

    ''' <summary>
    ''' The LanguageRuRu
    ''' </summary>
    Public Shared ReadOnly LanguageRuRu As LinguLanguage = _
        New LinguLanguage("ru-RU", "русский", Nothing)

End Class
