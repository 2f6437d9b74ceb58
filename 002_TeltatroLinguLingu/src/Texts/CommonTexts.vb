' Holds a single shared set of common words such as yes/no, on/off and true/false as public string
' fields. Each field carries a Translatable attribute with two texts. The private constructor runs
' once, when the shared Instance is first created, and registers that instance with Lingu.
Imports Teltatro.Lingu.Lingu.Attributes

Namespace Texts

''' <summary>Represents commonly used texts.</summary>
Public NotInheritable Class CommonTexts

    ''' <summary>The Lingu instance key.</summary>
    Private ReadOnly LinguInstanceKey As Long

    ''' <summary>Yes.</summary>
    <Translatable("Yes",
                  "Ja")>
    Public Yes As String

    ''' <summary>No.</summary>
    <Translatable("No",
                  "Nein")>
    Public No As String

    ''' <summary>Aktiviert.</summary>
    <Translatable("Activated",
                  "Aktiviert")>
    Public Activated As String

    ''' <summary>Deaktiviert.</summary>
    <Translatable("Deactivated",
                  "Deaktiviert")>
    Public Deaktiviert As String

    ''' <summary>An.</summary>
    <Translatable("On",
                  "An")>
    Public [On] As String

    ''' <summary>Aus.</summary>
    <Translatable("Off",
                  "Aus")>
    Public Off As String

    ''' <summary>Wahr.</summary>
    <Translatable("True",
                  "Wahr")>
    Public [True] As String

    ''' <summary>Unwahr.</summary>
    <Translatable("False",
                  "Unwahr")>
    Public [False] As String

    ''' <summary>The singleton instance.</summary>
    Public Shared ReadOnly Instance As New CommonTexts

    ''' <summary>Creates a new instance of commonly used texts.</summary>
    Private Sub New()
        ' Registers this object with Lingu, so registration happens exactly once per process, at
        ' the moment the type is first used through Instance; the fields are not assigned anywhere
        ' in this class.
        Lingu.Register(LinguInstanceKey, Me, Nothing, Nothing, 1000L)
    End Sub

End Class

End Namespace
