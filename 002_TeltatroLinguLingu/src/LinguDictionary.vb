''' <summary>
''' Wraps a sorted dictionary of ILinguString values whose keys are matched and ordered
''' case-insensitively with the invariant culture, so 'Title' and 'TITLE' name one entry and
''' enumeration runs alphabetically regardless of case. Every member forwards straight to that inner
''' dictionary and keeps its rules: Add throws on an existing key, a Nothing key is rejected, and
''' the indexer's getter throws for a missing key while its setter adds or replaces.
''' </summary>
<CLSCompliant(True)>
Public Class LinguDictionary
    Implements IDictionary(Of String, ILinguString)

#Region "Variables and Contants"

    ''' <summary>
    ''' The Dictionary of strings.
    ''' </summary>
    Private ReadOnly m_StringDictionary As IDictionary(Of String, ILinguString)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a new LinguDictionary.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' The comparer is fixed here and used by every lookup below, so ContainsKey, Remove and
        ' TryGetValue all ignore case.
        m_StringDictionary = New SortedDictionary(Of String, ILinguString)(StringComparer.InvariantCultureIgnoreCase)

    End Sub

#End Region

#Region "Add"

    Public Sub Add(Key As String, Value As ILinguString) Implements IDictionary(Of String, ILinguString).Add
        m_StringDictionary.Add(Key, Value)
    End Sub

    ''' <summary>
    ''' This private interface form routes through the public Add, so adding by pair follows the
    ''' same duplicate-key rule.
    ''' </summary>
    Private Sub Add(Item As KeyValuePair(Of String, ILinguString)) Implements ICollection(Of KeyValuePair(Of String, ILinguString)).Add
        Me.Add(Item.Key, Item.Value)
    End Sub

#End Region

#Region "Clear"

    Sub Clear() Implements ICollection(Of KeyValuePair(Of String, ILinguString)).Clear
        Me.m_StringDictionary.Clear()
    End Sub

#End Region

#Region "Contains"

    ''' <summary>
    ''' A pair matches only when its key exists and the stored value equals the pair's value under
    ''' default equality; a matching key alone is not enough.
    ''' </summary>
    Public Function Contains(Item As KeyValuePair(Of String, ILinguString)) As Boolean Implements ICollection(Of KeyValuePair(Of String, ILinguString)).Contains
        Return Me.m_StringDictionary.Contains(Item)
    End Function

#End Region

#Region "CopyTo"

    Public Sub CopyTo(Array() As KeyValuePair(Of String, ILinguString), ArrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of String, ILinguString)).CopyTo
        Me.m_StringDictionary.CopyTo(Array, ArrayIndex)
    End Sub

#End Region

#Region "Count"

    ''' <summary>
    ''' Count of Textstrings
    ''' </summary>
    ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of String, ILinguString)).Count
        Get
            Return m_StringDictionary.Count
        End Get
    End Property

#End Region

#Region "IsReadOnly"

    ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of String, ILinguString)).IsReadOnly
        Get
            Return m_StringDictionary.IsReadOnly
        End Get
    End Property

#End Region

#Region "Remove"

    ''' <summary>
    ''' This follows the same pair rule as Contains: the entry is removed only when both key and
    ''' value match, and False is returned otherwise.
    ''' </summary>
    Public Function Remove(Item As KeyValuePair(Of String, ILinguString)) As Boolean Implements ICollection(Of KeyValuePair(Of String, ILinguString)).Remove
        Return Me.m_StringDictionary.Remove(Item)
    End Function

#End Region

#Region "ContainsKey"

    Public Function ContainsKey(Key As String) As Boolean Implements IDictionary(Of String, ILinguString).ContainsKey
        Return Me.m_StringDictionary.ContainsKey(Key)
    End Function

#End Region

#Region "Item"

    Default Property Item(Key As String) As ILinguString Implements IDictionary(Of String, ILinguString).Item
        Get
            ' A missing key throws KeyNotFoundException, so TryGetValue is the call to use when
            ' absence is expected.
            Return m_StringDictionary.Item(Key)
        End Get
        Set(Value As ILinguString)
            m_StringDictionary.Item(Key) = Value
        End Set
    End Property

#End Region

#Region "Keys"

    ReadOnly Property Keys As ICollection(Of String) Implements IDictionary(Of String, ILinguString).Keys
        Get
            ' Keys and Values return the inner dictionary's live collections in sorted order, not
            ' copies.
            Return m_StringDictionary.Keys
        End Get
    End Property

#End Region

#Region "Remove"

    Public Function Remove(Key As String) As Boolean Implements IDictionary(Of String, ILinguString).Remove
        Return m_StringDictionary.Remove(Key)
    End Function

#End Region

#Region "TryGetValue"

    ''' <summary>
    ''' Returns False and sets Value to Nothing when the key is absent.
    ''' </summary>
    Public Function TryGetValue(Key As String, ByRef Value As ILinguString) As Boolean Implements IDictionary(Of String, ILinguString).TryGetValue

        Return Me.m_StringDictionary.TryGetValue(Key, Value)

    End Function

#End Region

#Region "Values"

    ReadOnly Property Values As ICollection(Of ILinguString) Implements IDictionary(Of String, ILinguString).Values
        Get
            Return Me.m_StringDictionary.Values
        End Get
    End Property

#End Region

#Region "GetEnumerator"

    Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of String, ILinguString)) Implements IEnumerable(Of KeyValuePair(Of String, ILinguString)).GetEnumerator
        Return Me.m_StringDictionary.GetEnumerator()
    End Function

    ''' <summary>
    ''' The non-generic enumerator is the same sorted enumerator, so both enumeration paths see the
    ''' entries in one order.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.m_StringDictionary.GetEnumerator()
    End Function

#End Region

End Class
