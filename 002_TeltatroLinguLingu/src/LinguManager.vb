' Keeps the registry of translation targets and the active string table, and pushes strings into
' every target when the language changes. Register wraps a ContainerControl as a
' TranslatableContainerControl and any other object as a TranslatableObject. It then gives the
' wrapper a unique key and applies the current table to it at once. ChangeLanguage copies a new
' table into a case-insensitive dictionary, then walks all targets in priority order: Applying
' callback, strings, Applied callback. RegisteredInstances and RegistedInstanceByKey change
' together under LockObject. Errors from targets and callbacks are gathered into one returned
' Exception.
Imports Teltatro.Lingu.Lingu.Attributes

<CLSCompliant(True)>
Friend NotInheritable Class LinguManager

    ''' <summary>
    ''' Field initializers run before this body, so DefaultControlTypeInclusions is already filled
    ''' when it is copied. The inclusion list is a separate copy that the ContainerControlInclusions
    ''' setter can change.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ControlTypeInclusions = New List(Of Type)
        Me.ControlTypeInclusions.AddRange(Me.DefaultControlTypeInclusions)
        Me.NextKey = 0
        Me.CurrentLanguage = Nothing
        Resources.Load()
    End Sub

    ''' <summary>
    ''' The callbacks run outside the lock, while applying the strings runs inside it. Before any
    ''' ChangeLanguage the table is empty and CurrentLanguage is Nothing. So a new target gets
    ''' default texts, or placeholders when IgnoreDefaultValues is True, and its callbacks receive
    ''' Nothing.
    ''' </summary>
    Public Function Register(ByRef Key As Long, _
                              ByVal Instance As Object, _
                              Optional ByVal OnLanguageAppying As Lingu.procOnLanguageApplication = Nothing, _
                              Optional ByVal OnLanguageApplied As Lingu.procOnLanguageApplication = Nothing, _
                              Optional ByVal IgnoreDefaultValues As Boolean = False, _
                              Optional ByVal Priority As Long = 1000 _
                             ) As Exception
        Dim Result As List(Of Exception) = New List(Of Exception)
        Dim Returns As Exception

        If (Instance Is Nothing) Then
            Result.add(New ArgumentNullException("Instance"))
        Else
            Dim Container As ContainerControl = TryCast(Instance, ContainerControl)
            Dim Translatable As TranslatableBase
            ' Key assignment and insertion into both collections share one lock section, so no
            ' other thread can take the same key in between.
            SyncLock Me.LockObject
                Key = GetNewKey()
                If (Container Is Nothing) Then
                    Translatable = New TranslatableObject(Key, Instance, OnLanguageAppying, OnLanguageApplied, Priority)
                Else
                    Translatable = New TranslatableContainerControl(Key, Container, OnLanguageAppying, OnLanguageApplied, Priority)
                End If

                Me.RegisteredInstances.Add(Translatable)
                Me.RegistedInstanceByKey.Add(Key, Translatable)
            End SyncLock

            Returns = Translatable.SignalLanguageApplying(Me.CurrentLanguage)
            If (Returns IsNot Nothing) Then
                Result.add(Returns)
            End If

            SyncLock Me.LockObject
                Returns = Translatable.ApplyLanguage(Me.LanguageStringByKey, IgnoreDefaultValues)
            End SyncLock
            If (Returns IsNot Nothing) Then
                Result.Add(Returns)
            End If

            Returns = Translatable.SignalLanguageApplied(Me.CurrentLanguage)
            If (Returns IsNot Nothing) Then
                Result.Add(Returns)
            End If
        End If

        ' Zero errors give Nothing, one is returned as it is, and more are wrapped in a
        ' MultiException. ApplyLanguage ends with the same rule.
        Select Case Result.Count
            Case 0
                Return Nothing
            Case 1
                Return Result.Item(0)
            Case Else
                Return New MultiException(Result)
        End Select
    End Function
    ''' <summary>
    ''' The caller must hold LockObject. The method starts at NextKey, steps past keys still in use,
    ''' and leaves NextKey one past the result. Example: with NextKey 3 and keys 3 and 4 taken, it
    ''' returns 5 and sets NextKey to 6. Because NextKey only grows, keys rise in registration
    ''' order.
    ''' </summary>
    Private Function GetNewKey() As Long
        Dim NewKey As Long = Me.NextKey
        Do While Me.RegistedInstanceByKey.ContainsKey(NewKey)
            Me.NextKey += 1
            NewKey = Me.NextKey
        Loop
        Me.NextKey += 1
        Return NewKey
    End Function
    ''' <summary>
    ''' Removes the target from both collections so later language changes skip it. An unknown key
    ''' is ignored, and the result is Nothing in every case.
    ''' </summary>
    Public Function Unregister(ByVal Key As Long) As Exception
        Dim Returns As Exception = Nothing

        Dim Unregistered As TranslatableBase = Nothing
        SyncLock Me.LockObject
            If Me.RegistedInstanceByKey.TryGetValue(Key, Unregistered) Then
                ' List.Remove matches through TranslatableBase's IEquatable Equals, which compares
                ' Priority and Key. Keys are unique, so this removes exactly the entry found
                ' above.
                Me.RegisteredInstances.Remove(Unregistered)
                Me.RegistedInstanceByKey.Remove(Key)
            End If
        End SyncLock

        Return Returns
    End Function

    ''' <summary>
    ''' Get returns a read-only view over the live list, or Nothing when the list is empty. Set with
    ''' Nothing empties the list, and any other value replaces its contents.
    ''' </summary>
    Public Property ContainerControlInclusions() As IList(Of Type)
        Get
            SyncLock Me.LockObject
                If Me.ControlTypeInclusions.Count > 0 Then
                    Return Me.ControlTypeInclusions.AsReadOnly
                Else
                    Return Nothing
                End If
            End SyncLock
        End Get
        Set(value As IList(Of Type))
            If value IsNot Nothing Then
                SyncLock Me.LockObject
                    Me.ControlTypeInclusions.Clear()
                    Me.ControlTypeInclusions.AddRange(value)
                End SyncLock
            Else
                SyncLock Me.LockObject
                    Me.ControlTypeInclusions.Clear()
                End SyncLock
            End If
        End Set
    End Property
    ''' <summary>
    ''' A Nothing table is rejected before any state changes, so the previous strings and
    ''' CurrentLanguage stay in force.
    ''' </summary>
    Public Function ChangeLanguage(ByVal Language As LinguLanguage, ByVal LanguageStringByKey As LinguDictionary, Optional ByVal IgnoreDefaultValues As Boolean = False) As Exception
        If (LanguageStringByKey Is Nothing) Then
            Return New ArgumentNullException("LanguageStringByKey")
        End If

        SyncLock Me.LockObject
            ' Clearing first means keys missing from the new table are gone afterwards rather than
            ' kept from the previous language.
            Me.LanguageStringByKey.Clear()
            If (LanguageStringByKey.Count > 0) Then
                Dim LanguageStringEnum As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = LanguageStringByKey.GetEnumerator()
                LanguageStringEnum.Reset()
                Do While LanguageStringEnum.MoveNext()
                    With LanguageStringEnum.Current
                        ' Only each ILinguString's Value is kept. The local table ignores case, so
                        ' two source keys that differ only in case collide. Add then throws out of
                        ' this method, leaving the table partly filled and CurrentLanguage
                        ' unchanged.
                        Me.LanguageStringByKey.Add(.Key, .Value.Value)
                    End With
                Loop
                LanguageStringEnum.Dispose()
                LanguageStringEnum = Nothing
            End If
        End SyncLock
        ' Set before the pass, so callbacks in ApplyLanguage already see the new language through
        ' GetCurrentLanguage.
        Me.CurrentLanguage = Language
        Return ApplyLanguage(Language, IgnoreDefaultValues)
    End Function
    Public Function GetCurrentLanguage() As LinguLanguage
        Return Me.CurrentLanguage
    End Function

    ''' <summary>
    ''' The whole pass, user callbacks included, holds LockObject. Register, Unregister and
    ''' ChangeLanguage on other threads wait until it ends.
    ''' </summary>
    Private Function ApplyLanguage(ByVal Language As LinguLanguage, ByVal IgnoreDefaultValues As Boolean) As Exception
        Dim UnregisteredInstances As New List(Of TranslatableBase)
        Dim Results As New List(Of Exception)
        Try
            Dim Result As Exception
            SyncLock Me.LockObject
                ' TranslatableBase.Compare orders by lower Priority first, then ascending Key. A
                ' target with Priority 10 runs before those at the default 1000, and equal
                ' priorities run in registration order.
                Me.RegisteredInstances.Sort()
                Dim TranslatableEnumerator As List(Of TranslatableBase).Enumerator = Me.RegisteredInstances.GetEnumerator()
                Dim DoContinue As Boolean
                ' SyncLock is reentrant on the same thread, so a callback that registers or
                ' unregisters changes RegisteredInstances during this loop. The next MoveNext then
                ' throws, the Catch records it, and the remaining targets are skipped.
                Do While (TranslatableEnumerator.MoveNext())

                    DoContinue = True

                    Result = TranslatableEnumerator.Current.SignalLanguageApplying(Language)
                    If (Result IsNot Nothing) Then
                        Results.Add(Result)
                    End If

                    Result = TranslatableEnumerator.Current.ApplyLanguage(Me.LanguageStringByKey, IgnoreDefaultValues)
                    If (Result IsNot Nothing) Then
                        ' A disposed target is dropped from the list and the key map and gets no
                        ' Applied signal. Its error is still reported.
                        If (TypeOf Result Is System.ObjectDisposedException) Then
                            UnregisteredInstances.Add(TranslatableEnumerator.Current)
                            DoContinue = False
                        End If

                        Results.Add(Result)
                    End If

                    If (DoContinue) Then
                        Result = TranslatableEnumerator.Current.SignalLanguageApplied(Language)
                        If (Result IsNot Nothing) Then
                            Results.Add(Result)
                        End If
                    End If
                Loop
                TranslatableEnumerator.Dispose()
                TranslatableEnumerator = Nothing


                ' Removal waits until the loop has ended because changing a List while its
                ' enumerator is in use makes MoveNext throw.
                If (UnregisteredInstances.Count > 0) Then
                    Dim UnregisteredEnumerator As List(Of TranslatableBase).Enumerator = UnregisteredInstances.GetEnumerator
                    Do While UnregisteredEnumerator.MoveNext()
                        Me.RegisteredInstances.Remove(UnregisteredEnumerator.Current)
                        Me.RegistedInstanceByKey.Remove(UnregisteredEnumerator.Current.Key)
                    Loop
                    UnregisteredEnumerator.Dispose()
                    UnregisteredEnumerator = Nothing
                End If
            End SyncLock

        Catch ex As Exception
            ' This catches anything thrown outside the per-target results, such as a failed
            ' enumeration. Disposed targets collected before the throw are then left registered.
            Results.Add(ex)
        End Try
        Select Case Results.Count
            Case 0
                Return Nothing
            Case 1
                Return Results.Item(0)
            Case Else
                Return New MultiException(Results)
        End Select
    End Function

#Region "Fields"
    Private ReadOnly LockObject As Object = Me.GetType.ToString
    Private NextKey As Long
    ''' <summary>
    ''' Keys compare case-insensitively and culture-invariantly: a lookup for Demo.MainForm.Caption
    ''' finds an entry stored as DEMO.MAINFORM.CAPTION.
    ''' </summary>
    Private ReadOnly LanguageStringByKey As IDictionary(Of String, String) = New SortedDictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
    ''' <summary>
    ''' Re-sorted at the start of each ApplyLanguage, and must hold the same targets as
    ''' RegistedInstanceByKey.
    ''' </summary>
    Private ReadOnly RegisteredInstances As List(Of TranslatableBase) = New List(Of TranslatableBase)
    Private ReadOnly RegistedInstanceByKey As IDictionary(Of Long, TranslatableBase) = New SortedDictionary(Of Long, TranslatableBase)
    Private ReadOnly ControlTypeInclusions As List(Of Type)
    Private CurrentLanguage As LinguLanguage
    ''' <summary>
    ''' The constructor copies these eight types into ControlTypeInclusions. Later edits to that
    ''' list leave this array as it is.
    ''' </summary>
    Public ReadOnly DefaultControlTypeInclusions As Type() = {
            GetType(System.Windows.Forms.Label),
            GetType(System.Windows.Forms.Button),
            GetType(System.Windows.Forms.GroupBox),
            GetType(System.Windows.Forms.CheckBox),
            GetType(System.Windows.Forms.RadioButton),
            GetType(System.Windows.Forms.TabPage),
            GetType(System.Windows.Forms.TabControl),
            GetType(System.Windows.Forms.TextBox)
        }
#End Region
End Class
