' Declares the public contracts. ILinguSerializer moves string tables between streams and memory,
' lists known languages and switches language. ILinguString is one keyed translation with its
' group, and LinguManager.ChangeLanguage keeps only its Value.
Imports Teltatro.Lingu.Lingu.Attributes

<CLSCompliant(True)>
Public Interface ILinguSerializer

    Function ToStream(ByVal Language As LinguLanguage, ByVal Dictionary As LinguDictionary, ByVal Stream As IO.Stream) As Exception
    Function FromStream(ByVal Language As LinguLanguage, ByVal Group As String, ByVal Stream As IO.Stream, ByVal OverwriteDuplicates As Boolean) As Exception
    Function ChangeLanguage(ByVal Language As LinguLanguage, Optional ByVal IgnoreDefaultValues As Boolean = False) As Exception

    Property Languages() As IList(Of LinguLanguage)
    Function GetGroupedStringsByLanguage(ByVal Language As LinguLanguage, ByRef Result As IDictionary(Of String, LinguDictionary)) As Exception
End Interface

<CLSCompliant(True)>
Public Interface ILinguString
    ReadOnly Property Key() As String
    Property Value() As String
    Property Group() As String
End Interface
