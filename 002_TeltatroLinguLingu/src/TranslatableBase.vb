' Serves as the base for every registered translation target, holding its registry key, priority
' and two optional callbacks. It also defines the ordering LinguManager sorts by: Priority, then
' Key. That comparison also backs equality, so two targets are equal when both numbers match. The
' Signal methods run the callbacks and hand back any thrown exception as a value, letting the
' manager collect errors and go on. Subclasses supply ApplyLanguage.
Imports Teltatro.Lingu.Lingu.Attributes

<CLSCompliant(True)>
Friend MustInherit Class TranslatableBase
    Implements IComparable
    Implements IComparable(Of TranslatableBase)
    Implements IEquatable(Of TranslatableBase)

    ''' <summary>
    ''' Nothing sorts before any instance, and two Nothings are equal. Example: Priority 500 with
    ''' Key 9 precedes Priority 1000 with Key 2, giving -1. At equal Priority 1000, Key 3 precedes
    ''' Key 5.
    ''' </summary>
    Public Shared Function Compare(ByVal X As TranslatableBase, ByVal Y As TranslatableBase) As Integer

        Dim Result As Integer = 0

        If (X IsNot Nothing) Then
            If (Y IsNot Nothing) Then
                Result = X.Priority.CompareTo(Y.Priority)
                If (Result = 0) Then
                    Result = X.Key.CompareTo(Y.Key)
                End If
            Else
                Result = 1
            End If
        ElseIf (Y IsNot Nothing) Then
            Result = -1
        End If

        Return Result
    End Function

    Public Shared Overloads Function Equals(ByVal X As TranslatableBase, ByVal Y As TranslatableBase) As Boolean
        Return Compare(X, Y) = 0
    End Function

    Public Function CompareTo(ByVal Other As TranslatableBase) As Integer Implements IComparable(Of TranslatableBase).CompareTo
        Return TranslatableBase.Compare(Me, Other)
    End Function

    ''' <summary>
    ''' An Obj that is not a TranslatableBase makes CType throw InvalidCastException. Nothing yields
    ''' 1, because Me sorts after it.
    ''' </summary>
    Private Function CompareTo(ByVal Obj As Object) As Integer Implements IComparable.CompareTo
        Return TranslatableBase.Compare(Me, CType(Obj, TranslatableBase))
    End Function

    Public Overloads Function Equals(ByVal Other As TranslatableBase) As Boolean Implements IEquatable(Of TranslatableBase).Equals
        Return TranslatableBase.Equals(Me, Other)
    End Function

    ''' <summary>
    ''' These defaults match the Priority of 1000 that Lingu.Register uses.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Key = 0
        Me.OnLanguageApplying = Nothing
        Me.OnLanguageApplied = Nothing
        Me.Priority = 1000
    End Sub

    Public Sub New(ByVal Key As Long, _
                   ByVal OnLanguageApplying As Lingu.procOnLanguageApplication, _
                   ByVal OnLanguageApplied As Lingu.procOnLanguageApplication, _
                   ByVal Priority As Long
                   )
        MyBase.New()
        Me.Key = Key
        Me.OnLanguageApplying = OnLanguageApplying
        Me.OnLanguageApplied = OnLanguageApplied
        Me.Priority = Priority
    End Sub

    ''' <summary>
    ''' Returns Nothing when no callback is set or the callback completes. A throw is caught and
    ''' returned instead of escaping.
    ''' </summary>
    Public Function SignalLanguageApplying(ByVal Language As LinguLanguage) As Exception
        Dim Result As Exception = Nothing
        If (Me.OnLanguageApplying IsNot Nothing) Then
            Try
                Me.OnLanguageApplying.Invoke(Language)
            Catch ex As Exception
                Result = ex
            End Try
        End If
        Return Result
    End Function

    Public Function SignalLanguageApplied(ByVal Language As LinguLanguage) As Exception
        Dim Result As Exception = Nothing
        If (Me.OnLanguageApplied IsNot Nothing) Then
            Try
                Me.OnLanguageApplied.Invoke(Language)
            Catch ex As Exception
                Result = ex
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Implementations apply strings to their target and return errors rather than throw. A
    ''' returned ObjectDisposedException makes LinguManager drop the target from its registry.
    ''' </summary>
    Friend MustOverride Function ApplyLanguage(ByVal LanguageStringByKey As IDictionary(Of String, String), ByVal IgnoreDefaultValues As Boolean) As Exception

#Region "Fields"
    Friend ReadOnly Key As Long
    Private ReadOnly OnLanguageApplying As Lingu.procOnLanguageApplication
    Private ReadOnly OnLanguageApplied As Lingu.procOnLanguageApplication
    Private ReadOnly Priority As Long
#End Region
End Class
