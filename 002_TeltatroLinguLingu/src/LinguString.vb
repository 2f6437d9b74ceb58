''' <summary>Represents a language string.</summary>
Friend Class LinguString : Implements ILinguString

    ''' <summary>The value.</summary>
    Public Value As String

    ''' <summary>The String key (UI-Name).</summary>
    Public ReadOnly Key As String

    ''' <summary>The Group of this ressource (UI-Panel / DLL).</summary>
    Public Group As String

    ''' <summary>Creates a new instance of a language string value.</summary>
    ''' <param name="Group">The Group.</param>
    ''' <param name="Key">The Key.</param>
    ''' <param name="Value">The Value.</param>
    Public Sub New(Group As String, Key As String, Value As String)
        Me.Group = Group
        Me.Key = Key
        Me.Value = Value
    End Sub

#Region "ILinguString"

    ''' <summary>
    ''' The interface members are private and read and write the public fields, so changes through
    ''' either path are seen by both.
    ''' </summary>
    Private Property Value1 As String Implements ILinguString.Value
        Get
            Return Value
        End Get
        Set(value As String)
            Me.Value = value
        End Set
    End Property

    Private Property Group1 As String Implements ILinguString.Group
        Get
            Return Group
        End Get
        Set(value As String)
            Me.Group = value
        End Set
    End Property

    ''' <summary>
    ''' Key has no setter through the interface either; it is fixed at construction.
    ''' </summary>
    Private ReadOnly Property Key1 As String Implements ILinguString.Key
        Get
            Return Key
        End Get
    End Property

#End Region

End Class
