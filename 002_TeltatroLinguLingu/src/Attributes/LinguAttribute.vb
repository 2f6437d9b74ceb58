Imports Teltatro.Lingu.Core.Annotations

Namespace Attributes
    ''' <summary>
    ''' LinguAttribute is the abstract base class for all other attributes.
    ''' </summary>
    <CLSCompliant(True)>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public MustInherit Class LinguAttribute
        Inherits Attribute

        ''' <summary>
        ''' Shared so callers can test for any Lingu attribute without calling
        ''' GetType(LinguAttribute) each time; derived attributes see this same field.
        ''' </summary>
        Public Shared ReadOnly Type As Type = GetType(LinguAttribute)

    End Class

    ''' <summary>
    ''' The NotTranslatableAttribute can be set to overrule a parent's Translatable-state.
    ''' </summary>
    <CLSCompliant(True)>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Class)>
    Public Class NotTranslatableAttribute
        Inherits LinguAttribute

        ''' <summary>
        ''' If TranslateChildren is True childs will be processed by default.
        ''' </summary>
        Public ReadOnly TranslateChildren As Boolean

        ''' <summary>
        ''' TranslateChildren default is False and will set the AppliedTo Object NotTranslatable too.
        ''' </summary>
        ''' <param name="TranslateChildren">
        ''' If TranslateChildren is False childs will NOT be processed by default.
        ''' </param>
        Public Sub New(Optional ByVal TranslateChildren As Boolean = False)

            ' Stored as given; with the default False, children are not processed by default
            ' either.
            Me.TranslateChildren = TranslateChildren

        End Sub

    End Class

    ''' <summary>
    ''' The TranslatableAttribute set a textString to a key.
    ''' </summary>
    ''' <remarks>May not be processed if NotTranslatableAttribute is set</remarks>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)>
    <MeansImplicitUse>
    <CLSCompliant(True)>
    Public Class TranslatableAttribute
        Inherits LinguAttribute

        ''' <summary>
        ''' The LanguageKey to translate the DefaultText.
        ''' </summary>
        ''' <remarks>May be Null, see Missing Keys</remarks>
        Public ReadOnly LanguageKey As String

        ''' <summary>
        ''' If a LanguageKey can not be translated to the active Language the DefaultText is set.
        ''' This may be in English (EN-GB).
        ''' </summary>
        ''' <remarks>May not be Null and shall not be an empty string</remarks>
        Public ReadOnly DefaultText As String

        ''' <summary>
        ''' Used to translate a LanguageKey with a DefaultText
        ''' </summary>
        ''' <param name="LanguageKey">The LanguageKey to translate</param>
        ''' <param name="DefaultText">The DefaultText to set if LanguageKey can not be translated</param>
        Public Sub New(ByVal LanguageKey As String, ByVal DefaultText As String)

            ' Neither argument is checked here, so a Nothing or empty DefaultText is stored as
            ' given.
            Me.LanguageKey = LanguageKey
            Me.DefaultText = DefaultText

        End Sub

        ''' <summary>
        ''' This will create a not Translatable Text.
        ''' </summary>
        ''' <param name="DefaultText">The DefaultText to set if LanguageKey can not be translated</param>
        Public Sub New(ByVal DefaultText As String)

            ' A Nothing LanguageKey is what marks this text as not translatable; DefaultText is
            ' then the only text it carries.
            LanguageKey = Nothing
            Me.DefaultText = DefaultText

        End Sub

    End Class

End Namespace
