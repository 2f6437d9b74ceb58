Imports System.Globalization

''' <summary>An ISO language description.</summary>
<CLSCompliant(True)>
Public NotInheritable Class LinguLanguage : Implements IEquatable(Of LinguLanguage), IComparable(Of LinguLanguage)

    ''' <summary>The Mnemonic (ISO 639-1 (de/en/ru); ISO 639-3 (deu/eng...)).</summary>
    ''' <remarks>Culture Info Compatible.</remarks>
    Public ReadOnly Mnemonic As String

    ''' <summary>Die Notation (German, English, Русский).</summary>
    ''' <remarks>As Language in Language.</remarks>
    Public ReadOnly Notation As String

    ''' <summary>The Culture Info object.</summary>
    ''' <remarks>Language, Number Formats...</remarks>
    Public ReadOnly CultureInfo As CultureInfo

    ''' <summary>Creates a new Lingu Language object.</summary>
    ''' <param name="Mnemonic">The ISO mnemonic (639-1, 639-3...).</param>
    ''' <param name="Notation">The International Notation. (Deutsch, English, Русский...).</param>
    ''' <param name="Culture">Optional: Culture Info. (Default: CultureInfo(Mnemonic)</param>
    Public Sub New(Mnemonic As String, Notation As String, Optional Culture As CultureInfo = Nothing)
        Me.Mnemonic = Mnemonic
        Me.Notation = Notation
        Try
            If Culture IsNot Nothing Then
                Me.CultureInfo = Culture
            Else
                ' GetCultureInfo throws for unknown or Nothing names; those fall back to the
                ' invariant culture instead of failing construction.
                Me.CultureInfo = CultureInfo.GetCultureInfo(Mnemonic)
            End If
        Catch
            Me.CultureInfo = CultureInfo.InvariantCulture
        End Try
    End Sub

    ''' <summary>Equality.</summary>
    ''' <param name="Other">The second Lingu Language object.</param>
    ''' <returns>True on success, otherwise False.</returns>
    Private Overloads Function Equals(Other As LinguLanguage) As Boolean Implements IEquatable(Of LinguLanguage).Equals
        ' Only Mnemonic counts, ignoring case; Notation and CultureInfo are ignored. Reached only
        ' through IEquatable(Of LinguLanguage).
        Return String.Equals(Mnemonic, Other.Mnemonic, StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>Comparism.</summary>
    ''' <param name="Other">The second Lingu Language object.</param>
    ''' <returns>-1, 0, 1.</returns>
    Private Overloads Function CompareTo(Other As LinguLanguage) As Integer Implements IComparable(Of LinguLanguage).CompareTo
        ' This order keys the serializer's sorted dictionary, so instances with "de" and "DE" are
        ' one language.
        Return String.Compare(Mnemonic, Other.Mnemonic, StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>The language strings.</summary>
    ''' <remarks>This object is linked to the serializer's storage…</remarks>
    Private m_Strings As LinguDictionary

    ''' <summary>Refreshes the dictionary object pointer.</summary>
    ''' <param name="Strings">The new dictionary.</param>
    Friend Sub Update(Strings As LinguDictionary)
        ' Called by the serializer to point at its stored dictionary; until then Strings is
        ' Nothing and StringCount is 0.
        Me.m_Strings = Strings
    End Sub

    ''' <summary>Represents this object as string.</summary>
    ''' <returns>A string.</returns>
    Public Overrides Function ToString() As String
        ' E.g. "Deutsch (de)".
        Return String.Format("{0} ({1})", Notation, Mnemonic)
    End Function

    ''' <summary>Returns the string count of this language.</summary>
    Public ReadOnly Property StringCount As Integer
        Get
            If m_Strings Is Nothing Then
                Return 0
            Else
                Return m_Strings.Count
            End If
        End Get
    End Property

    ''' <summary>Gets the strings of this language.</summary>
    Public ReadOnly Property Strings As LinguDictionary
        Get
            Return m_Strings
        End Get
    End Property

End Class
