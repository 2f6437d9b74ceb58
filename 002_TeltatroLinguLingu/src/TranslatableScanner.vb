' Collects translatable keys from .NET assemblies by reflection and compares them with language
' dictionaries to produce a plain-text report. TestAssemblyFull drives the run. It loads the root
' assembly and its whole reference graph, then scans the selected assemblies through ScanAssembly
' and GetTranslatables into one case-insensitive key dictionary. It then uses MatchDictionaryByKey
' and MatchDictionaryValueByKey to list keys missing on either side and strings that look
' untranslated. A temporary AssemblyResolve handler, backed by OnResolve and the public-key-token
' helpers, is attached around each load and removed afterwards. Where the code catches errors, it
' returns them as Exception values or writes them into the report instead of throwing.
Option Explicit On
Option Infer Off
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Teltatro.Lingu.Lingu.Attributes

<CLSCompliant(True)>
Public Module TranslatableScanner
    ''' <summary>
    ''' Captures the run of hex digits that follows the literal "PublicKeyToken=" in an assembly
    ''' display name. The prefix match is case-sensitive, and the pattern is compiled once for the
    ''' module's lifetime.
    ''' </summary>
    Private ReadOnly PublicKeyTokenRegEx As New System.Text.RegularExpressions.Regex("(PublicKeyToken=)([A-Fa-f0-9]*)", RegexOptions.Compiled)

    ''' <summary>
    ''' Builds the whole report as one string rather than throwing. PossiblyUntranslated is always
    ''' replaced by a new list, even when the run fails early, so callers never see a previous run's
    ''' list.
    ''' </summary>
    Public Function TestAssemblyFull(ReferenceLanguage As LinguLanguage, WorkingDirectory As String, RootAssembly As Assembly, ListIdenticalStrings As Boolean, ByRef PossiblyUntranslated As IList(Of LinguLanguage)) As String

        Dim ReturnValue As StringBuilder = New StringBuilder()

        Try

            Dim LanguageStringByKey As IDictionary(Of String, ILinguString)
            ' Holds every key found by scanning, ordered and compared case-insensitively, so the
            ' report lists keys alphabetically and keys that differ only by case count once.
            Dim ExpectedGroupTranslatables As New SortedDictionary(Of String, ILinguString)(StringComparer.InvariantCultureIgnoreCase)

            Dim OrphanedStringsTotal As Long = 0
            Dim PossibileProblemsTotal As Long = 0

            Dim ex As Exception
            Dim Matched As IDictionary(Of String, ILinguString) = Nothing
            Dim Unmatched As IDictionary(Of String, ILinguString) = Nothing

            ' The alias shares the same dictionary object, so keys that scanning adds through
            ' LanguageStringByKey are the ones later counted as ExpectedGroupTranslatables.
            LanguageStringByKey = ExpectedGroupTranslatables

            PossiblyUntranslated = New List(Of LinguLanguage)
            ' Maps a fresh copy of each language that has suspect strings to the dictionary
            ' holding only those strings. It is filled during the language loop and moved into
            ' PossiblyUntranslated at the end.
            Dim PossiblyUntranslatedByReference As IDictionary(Of LinguLanguage, LinguDictionary) = New SortedDictionary(Of LinguLanguage, LinguDictionary)()

            ' Load referenced Assemblies.
            Dim LoadedAssemblies As New SortedDictionary(Of String, Assembly)(StringComparer.InvariantCultureIgnoreCase)
            ' The resolve handler is attached only while references are loaded, and removed in
            ' Finally even when a load throws. It resolves by name and public key token against
            ' assemblies already in the domain.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnResolve
            Try
                ' The root is registered before the walk, so a reference cycle leading back to it
                ' is not loaded a second time.
                LoadedAssemblies.Add(RootAssembly.FullName, RootAssembly)
                ' If any referenced assembly fails to load, the exception skips all scanning and
                ' is caught by the outer Catch, which writes it into the report.
                LoadReferencedAssemblies(RootAssembly, LoadedAssemblies)
            Finally
                RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnResolve
            End Try

            Dim LoadedAssemblyEntry As KeyValuePair(Of String, Assembly)

            ' Scanning.
            For Each LoadedAssemblyEntry In LoadedAssemblies
                ' Only assemblies whose full name starts with "DH" are scanned, using a
                ' culture-sensitive, case-sensitive StartsWith. Keys are added under group "*",
                ' and a scan error is reported while the loop moves on to the next assembly.
                If LoadedAssemblyEntry.Key.StartsWith("DH") Then
                    ex = ScanAssembly(LoadedAssemblyEntry.Value, "*", LanguageStringByKey, Lingu.ContainerControlInclusions)
                    If ex IsNot Nothing Then
                        ReturnValue.AppendLine(ex.ToString())
                    End If
                End If
            Next

            ' Assembly Strings by Name.
            ex = MatchDictionaryByKey(LanguageStringByKey, ReferenceLanguage.Strings, Matched, Unmatched, False)

            ' The call above passes scanned keys as A and reference strings as B without
            ' inversion. Unmatched therefore holds keys the code declares but the reference
            ' language lacks.
            ReturnValue.AppendLine("Untranslated Strings in Assemblies")
            If ex IsNot Nothing Then
                ReturnValue.AppendLine(ex.ToString())
            Else
                Dim UnmatchedAssemblyStrings As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Unmatched.GetEnumerator()
                UnmatchedAssemblyStrings.Reset()
                While UnmatchedAssemblyStrings.MoveNext()
                    ReturnValue.AppendLine(UnmatchedAssemblyStrings.Current.Key)
                End While
                UnmatchedAssemblyStrings.Dispose()
                UnmatchedAssemblyStrings = Nothing
                ReturnValue.AppendLine("Matched: " & Matched.Count.ToString("N0"))
                ReturnValue.AppendLine("Unmatched: " & Unmatched.Count.ToString("N0"))
                ' Keys missing from the language, reference keys unknown to the code, and keys
                ' missing from other languages are all summed into this one total.
                OrphanedStringsTotal += Unmatched.Count
            End If


            'Language Strings by Name. Inverted on purpose.
            ex = MatchDictionaryByKey(ReferenceLanguage.Strings, LanguageStringByKey, Matched, Unmatched, False)

            ReturnValue.AppendLine("")
            ReturnValue.AppendLine("")
            ' With the arguments swapped, Unmatched holds reference-language keys that no scanned
            ' member produces. For example, a reference key "App.Old.Title" with no matching field
            ' or property is listed here.
            ReturnValue.AppendLine("Orphaned Language Strings")

            If ex IsNot Nothing Then
                ReturnValue.AppendLine(ex.ToString())
            Else
                Dim UnmatchedLanguageStrings As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Unmatched.GetEnumerator()
                UnmatchedLanguageStrings.Reset()
                While UnmatchedLanguageStrings.MoveNext()
                    ReturnValue.AppendLine(UnmatchedLanguageStrings.Current.Key)
                End While
                UnmatchedLanguageStrings.Dispose()
                UnmatchedLanguageStrings = Nothing
                ReturnValue.AppendLine("Matched: " & Matched.Count.ToString("N0"))
                ReturnValue.AppendLine("Unmatched: " & Unmatched.Count.ToString("N0"))
                OrphanedStringsTotal += Unmatched.Count
            End If

            ' All languages with their Keys against the reference language.
            Dim Languages As IEnumerator(Of LinguLanguage) = Lingu.GetLanguages().GetEnumerator()
            Languages.Reset()
            While Languages.MoveNext()
                ' Languages are compared by object identity, so only the very instance passed in
                ' as ReferenceLanguage is skipped.
                If Languages.Current IsNot ReferenceLanguage Then
                    ReturnValue.AppendLine("")
                    ReturnValue.AppendLine("")
                    ReturnValue.AppendLine("Language Key Compare: " & ReferenceLanguage.Mnemonic & " vs " & Languages.Current.Mnemonic)

                    ' Without inversion, only reference keys absent from the current language are
                    ' listed. Keys that exist only in the current language are not reported.
                    ex = MatchDictionaryByKey(ReferenceLanguage.Strings, Languages.Current.Strings, Matched, Unmatched, False)

                    If ex IsNot Nothing Then
                        ReturnValue.AppendLine(ex.ToString())
                    Else
                        Dim UnmatchedKeys As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Unmatched.GetEnumerator()
                        UnmatchedKeys.Reset()
                        While UnmatchedKeys.MoveNext()
                            ReturnValue.AppendLine(UnmatchedKeys.Current.Key)
                        End While
                        UnmatchedKeys.Dispose()
                        UnmatchedKeys = Nothing
                        ReturnValue.AppendLine("Matched: " & Matched.Count.ToString("N0"))
                        ReturnValue.AppendLine("Unmatched: " & Unmatched.Count.ToString("N0"))
                        OrphanedStringsTotal += Unmatched.Count
                    End If

                    ReturnValue.AppendLine("")
                    ReturnValue.AppendLine("")
                    ReturnValue.AppendLine("Possible non-translated Strings: " & ReferenceLanguage.Mnemonic & " vs " & Languages.Current.Mnemonic)

                    ' Matched receives keys whose texts are equal ignoring case (only when
                    ' ListIdenticalStrings is True) plus reference keys absent from the current
                    ' language. It is the list of possible problems for this language.
                    ex = MatchDictionaryValueByKey(ReferenceLanguage.Strings, Languages.Current.Strings, ListIdenticalStrings, Matched, Unmatched)

                    If ex IsNot Nothing Then
                        ReturnValue.AppendLine(ex.ToString())
                    Else
                        If Matched.Count > 0 Then
                            Dim NewDictionary As LinguDictionary = Nothing
                            If Not PossiblyUntranslatedByReference.TryGetValue(Languages.Current, NewDictionary) Then
                                ' The copy keeps the mnemonic and notation but starts with an
                                ' empty dictionary, so it carries only the suspect strings added
                                ' below.
                                Dim NewLanguage As LinguLanguage = New LinguLanguage(Languages.Current.Mnemonic, Languages.Current.Notation, Nothing)
                                NewLanguage.Update(New LinguDictionary())
                                PossiblyUntranslatedByReference.Add(NewLanguage, NewLanguage.Strings)
                                NewDictionary = NewLanguage.Strings
                            End If

                            Dim MatchedEntries As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Matched.GetEnumerator()
                            MatchedEntries.Reset()
                            While MatchedEntries.MoveNext()
                                NewDictionary.Add(MatchedEntries.Current.Key, MatchedEntries.Current.Value)
                                ' For a key present in both languages, the printed text is the
                                ' current language's value. For a key missing from it, the text is
                                ' the reference value.
                                ReturnValue.AppendLine(MatchedEntries.Current.Key & ": " & MatchedEntries.Current.Value.Value)
                            End While
                            MatchedEntries.Dispose()
                            MatchedEntries = Nothing
                        End If
                        ReturnValue.AppendLine("Matched: " & Matched.Count.ToString("N0"))
                        ReturnValue.AppendLine("Unmatched: " & Unmatched.Count.ToString("N0"))
                        ' Possible problems are counted separately from the missing-key total
                        ' reported as Total Problems.
                        PossibileProblemsTotal += Matched.Count
                    End If
                End If
            End While
            Languages.Dispose()
            Languages = Nothing

            Dim PossiblyUntranslatedEntries As IEnumerator(Of KeyValuePair(Of LinguLanguage, LinguDictionary)) = PossiblyUntranslatedByReference.GetEnumerator()
            PossiblyUntranslatedEntries.Reset()
            While PossiblyUntranslatedEntries.MoveNext()
                ' Update is applied again with the dictionary the copy already holds before the
                ' copy is exposed through the ByRef list.
                PossiblyUntranslatedEntries.Current.Key.Update(PossiblyUntranslatedEntries.Current.Value)
                PossiblyUntranslated.Add(PossiblyUntranslatedEntries.Current.Key)
            End While
            PossiblyUntranslatedEntries.Dispose()
            PossiblyUntranslatedEntries = Nothing

            ReturnValue.AppendLine("")
            ReturnValue.AppendLine("")
            ReturnValue.AppendLine("Language Strings: " & ReferenceLanguage.Strings.Count.ToString("N0"))
            ' Counts distinct scanned keys, including component-field keys whose value is Nothing.
            ReturnValue.AppendLine("Translatables: " & ExpectedGroupTranslatables.Count.ToString("N0"))
            ReturnValue.AppendLine("Total Possible Problems: " & PossibileProblemsTotal.ToString("N0"))
            ReturnValue.AppendLine("Total Problems: " & OrphanedStringsTotal.ToString("N0"))
        Catch ex As Exception
            ' An exception here ends every remaining step, but the text gathered so far stays in
            ' the report ahead of the exception.
            ReturnValue.AppendLine(ex.ToString())
        End Try

        Return ReturnValue.ToString()
    End Function

    ' Load referenced Assemblies.
    Private Sub LoadReferencedAssemblies(Assembly As Assembly, ByRef LoadedAssemblies As SortedDictionary(Of String, Assembly))
        ' Walks the reference graph depth-first and recursively, adding each assembly under the
        ' full name it was requested by.
        Dim AssemblyNames As AssemblyName() = Assembly.GetReferencedAssemblies()

        For i As Int32 = 0 To AssemblyNames.Length - 1
            Dim RefAssemblyName As AssemblyName = AssemblyNames(i)

            ' The check against requested full names stops an assembly reached along several paths
            ' from being loaded or walked twice. Load failures propagate to the caller.
            If Not LoadedAssemblies.ContainsKey(RefAssemblyName.FullName) Then
                Dim RefAssembly As Assembly = System.Reflection.Assembly.Load(RefAssemblyName.FullName)

                LoadedAssemblies.Add(RefAssemblyName.FullName, RefAssembly)
                LoadReferencedAssemblies(RefAssembly, LoadedAssemblies)
            End If

            RefAssemblyName = Nothing
        Next
    End Sub

    ''' <param name="A">The base dictionary.</param>
    ''' <param name="B">The dictionary to match against.</param>
    Public Function MatchDictionaryByKey(A As IDictionary(Of String, ILinguString), B As IDictionary(Of String, ILinguString), <Out()> ByRef Matched As IDictionary(Of String, ILinguString), <Out()> ByRef Unmatched As IDictionary(Of String, ILinguString), Optional ByVal AlsoInvert As Boolean = True) As Exception
        Matched = Nothing
        Unmatched = Nothing

        Dim ReturnValue As Exception = Nothing

        If A Is Nothing Then
            ReturnValue = New ArgumentNullException("A")
        ElseIf B Is Nothing Then
            ReturnValue = New ArgumentNullException("B")
        Else
            ' The outputs ignore case, while lookups in A and B use those dictionaries' own
            ' comparers. If B holds two keys that differ only by case, the second Add throws
            ' ArgumentException to the caller.
            Matched = New SortedDictionary(Of String, ILinguString)(StringComparer.InvariantCultureIgnoreCase)
            Unmatched = New SortedDictionary(Of String, ILinguString)(StringComparer.InvariantCultureIgnoreCase)

            If AlsoInvert Then
                Dim EntriesB As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = B.GetEnumerator()
                EntriesB.Reset()
                While EntriesB.MoveNext()
                    If A.ContainsKey(EntriesB.Current.Key) Then
                        Matched.Add(EntriesB.Current.Key, EntriesB.Current.Value)
                    Else
                        Unmatched.Add(EntriesB.Current.Key, EntriesB.Current.Value)
                    End If
                End While
                EntriesB.Dispose()
                EntriesB = Nothing
            End If

            Dim EntriesA As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = A.GetEnumerator()
            EntriesA.Reset()
            While EntriesA.MoveNext()
                If B.ContainsKey(EntriesA.Current.Key) Then
                    If Not Matched.ContainsKey(EntriesA.Current.Key) Then
                        ' When a key already came from B, the existing entry is kept, so a key in
                        ' both dictionaries keeps B's value under inversion.
                        Matched.Add(EntriesA.Current.Key, EntriesA.Current.Value)
                    End If
                Else
                    If Not Unmatched.ContainsKey(EntriesA.Current.Key) Then
                        Unmatched.Add(EntriesA.Current.Key, EntriesA.Current.Value)
                    End If
                End If
            End While
            EntriesA.Dispose()
            EntriesA = Nothing
        End If

        Return ReturnValue
    End Function

    ''' <param name="A">The base dictionary.</param>
    ''' <param name="B">The dictionary to match against.</param>
    Public Function MatchDictionaryValueByKey(A As IDictionary(Of String, ILinguString), B As IDictionary(Of String, ILinguString), ListIdenticalStrings As Boolean, <Out()> ByRef Matched As IDictionary(Of String, ILinguString), <Out()> ByRef Unmatched As IDictionary(Of String, ILinguString)) As Exception
        Matched = Nothing
        Unmatched = Nothing

        Dim ReturnValue As Exception = Nothing

        If A Is Nothing Then
            ReturnValue = New ArgumentNullException("A")
        ElseIf B Is Nothing Then
            ReturnValue = New ArgumentNullException("B")
        Else
            Dim TestString As ILinguString = Nothing

            Matched = New SortedDictionary(Of String, ILinguString)(StringComparer.InvariantCultureIgnoreCase)
            Unmatched = New SortedDictionary(Of String, ILinguString)(StringComparer.InvariantCultureIgnoreCase)

            Dim EntriesB As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = B.GetEnumerator()
            EntriesB.Reset()
            While EntriesB.MoveNext()
                If A.TryGetValue(EntriesB.Current.Key, TestString) Then
                    ' TestString is the reference text, while the entry stored in either output is
                    ' B's, so callers print the compared language's wording.
                    If ListIdenticalStrings AndAlso String.Equals(TestString.Value, EntriesB.Current.Value.Value, StringComparison.InvariantCultureIgnoreCase) Then
                        Matched.Add(EntriesB.Current.Key, EntriesB.Current.Value)
                    Else
                        Unmatched.Add(EntriesB.Current.Key, EntriesB.Current.Value)
                    End If
                End If
            End While
            EntriesB.Dispose()
            EntriesB = Nothing

            Dim EntriesA As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = A.GetEnumerator()
            EntriesA.Reset()
            While EntriesA.MoveNext()
                If Not B.ContainsKey(EntriesA.Current.Key) Then
                    If Not Matched.ContainsKey(EntriesA.Current.Key) Then
                        ' A key reaching this point is absent from B, so it cannot already be in
                        ' Matched from the first loop.
                        Matched.Add(EntriesA.Current.Key, EntriesA.Current.Value)
                    End If
                End If
            End While
            EntriesA.Dispose()
            EntriesA = Nothing
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Loads an assembly file and scans it with the assembly overload. An empty file name, a load
    ''' failure or a scan exception comes back as the returned Exception rather than being thrown.
    ''' </summary>
    Public Function ScanAssembly(WorkingDirectory As String, AssemblyFilename As String, Group As String, ByRef LanguageStringByKey As IDictionary(Of String, ILinguString), ContainerControlInclusions As Type()) As Exception
        Dim Exceptions As New List(Of Exception)()

        If String.IsNullOrEmpty(AssemblyFilename) Then
            Return New ArgumentNullException("AssemblyFilename")
        Else
            Try
                ' The handler stays attached through the scan as well, since reading types and
                ' field types can load further dependencies. The Finally removes it on every exit
                ' path.
                AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnResolve

                ' A relative file name is taken from WorkingDirectory when one is given; else
                ' LoadFrom resolves it against the process's current directory.
                Dim ex As Exception = ScanAssembly(System.Reflection.Assembly.LoadFrom(If(String.IsNullOrEmpty(WorkingDirectory), AssemblyFilename, IO.Path.Combine(WorkingDirectory, AssemblyFilename))), Group, LanguageStringByKey, ContainerControlInclusions)

                If ex IsNot Nothing Then
                    Exceptions.Add(ex)
                End If

                Return ex
            Catch ex As Exception
                Return ex
            Finally
                RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnResolve
            End Try
        End If
    End Function

    ''' <summary>
    ''' Scans every type that Assembly.GetTypes returns, nested and non-public types included. An
    ''' exception from GetTypes itself is not caught here and propagates to the caller.
    ''' </summary>
    Public Function ScanAssembly(Assembly As Assembly, Group As String, ByRef LanguageStringByKey As IDictionary(Of String, ILinguString), ContainerControlInclusions As IList(Of Type)) As Exception

        Dim ReturnValue As Exception = Nothing

        For Each AssemblyType As Type In Assembly.GetTypes()
            ' Types whose name contains "MyForms" are never scanned. The last failing type's
            ' error is returned.
            If Not AssemblyType.Name.Contains("MyForms") Then
                Dim ex As Exception = GetTranslatables(AssemblyType, Group, AssemblyType.Namespace, LanguageStringByKey, ContainerControlInclusions)
                If ex IsNot Nothing Then ReturnValue = ex
            End If
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds keys to LanguageStringByKey from the instance fields and properties of one type, public
    ''' or not. Members marked with a Translatable attribute get a LinguString with its default
    ''' text. Unmarked fields whose type implements IComponent get a key with a Nothing value.
    ''' </summary>
    Public Function GetTranslatables(InstanceType As Type, Group As String, RootNamespacePath As String, LanguageStringByKey As IDictionary(Of String, ILinguString), ContainerControlInclusions As IList(Of Type)) As Exception
        Dim Exceptions As New List(Of Exception)()

        Try
            ' Abstract types, interfaces among them, contribute no keys.
            If InstanceType.IsAbstract = False Then
                Dim Fields As FieldInfo() = InstanceType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

                For Each Field As FieldInfo In Fields
                    ' Inherited attributes are included. A NotTranslatable attribute excludes the
                    ' member wherever it appears in the list, and the first Translatable attribute
                    ' found supplies the key and text.
                    Dim CustomAttributes As Object() = Field.GetCustomAttributes(LinguAttribute.Type, True)
                    Dim proceed As Boolean = True
                    Dim attr As TranslatableAttribute = Nothing

                    For Each CustomAttribute As Object In CustomAttributes
                        If TypeOf CustomAttribute Is NotTranslatableAttribute Then
                            proceed = False
                            Exit For
                        End If

                        If attr Is Nothing Then
                            attr = TryCast(CustomAttribute, TranslatableAttribute)
                        End If
                    Next

                    If proceed Then
                        If attr IsNot Nothing Then
                            Dim Key As String
                            If String.IsNullOrEmpty(attr.LanguageKey) Then
                                ' For namespace "App.UI", type "MainForm" and field "title", the
                                ' key is "App.UI.MainForm.title". A non-empty LanguageKey replaces
                                ' the member name in the last segment.
                                Key = String.Format("{0}.{1}.{2}", RootNamespacePath, InstanceType.Name, Field.Name)
                            Else
                                Key = String.Format("{0}.{1}.{2}", RootNamespacePath, InstanceType.Name, attr.LanguageKey)
                            End If

                            ' When two members produce the same key, ignoring case, the first one
                            ' scanned keeps its entry and later ones are dropped.
                            If Not LanguageStringByKey.ContainsKey(Key) Then
                                LanguageStringByKey.Add(Key, New LinguString(Group, Key, attr.DefaultText))
                            End If
                        Else
                            ' A Static local is initialised once and shared by every call to this
                            ' function.
                            Static ComponentType As Type = GetType(IComponent)

                            Try
                                If ComponentType.IsAssignableFrom(Field.FieldType) Then
                                    ' A Nothing inclusion list accepts every component field type.
                                    ' Otherwise the field's exact type must appear in the list,
                                    ' and subclasses of listed types do not count.
                                    If ContainerControlInclusions Is Nothing OrElse ContainerControlInclusions.Contains(Field.FieldType) Then
                                        ' The first character of the field name is dropped, so a
                                        ' field "_okButton" yields the key suffix "okButton".
                                        Dim Key As String = String.Format("{0}.{1}.{2}", RootNamespacePath, InstanceType.Name, Field.Name.Substring(1))

                                        If Not LanguageStringByKey.ContainsKey(Key) Then
                                            ' A Nothing value marks a key that the code expects
                                            ' but that has no default text.
                                            LanguageStringByKey.Add(Key, Nothing)
                                        End If
                                    End If
                                End If
                            Catch Ex As Exception
                                ' Catching null exceptions from Field.FieldType.
                            End Try
                        End If
                    End If
                Next

                ' Properties are keyed only through a Translatable attribute, and the component
                ' rule does not apply to them.
                Dim Properties As PropertyInfo() = InstanceType.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

                For Each [Property] As PropertyInfo In Properties
                    Dim CustomAttributes As Object() = [Property].GetCustomAttributes(LinguAttribute.Type, True)
                    Dim proceed As Boolean = True
                    Dim attr As TranslatableAttribute = Nothing

                    For Each CustomAttribute As Object In CustomAttributes
                        If TypeOf CustomAttribute Is NotTranslatableAttribute Then
                            proceed = False
                            Exit For
                        End If

                        If attr Is Nothing Then
                            attr = TryCast(CustomAttribute, TranslatableAttribute)
                        End If
                    Next

                    If proceed Then
                        If attr IsNot Nothing Then
                            Dim Key As String
                            If String.IsNullOrEmpty(attr.LanguageKey) Then
                                Key = String.Format("{0}.{1}.{2}", RootNamespacePath, InstanceType.Name, [Property].Name)
                            Else
                                Key = String.Format("{0}.{1}.{2}", RootNamespacePath, InstanceType.Name, attr.LanguageKey)
                            End If

                            If Not LanguageStringByKey.ContainsKey(Key) Then
                                LanguageStringByKey.Add(Key, New LinguString(Group, Key, attr.DefaultText))
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' An exception stops the rest of this type's members, but keys already added remain in
            ' the dictionary.
            Exceptions.Add(ex)
        End Try

        Select Case Exceptions.Count
            Case Is = 0
                Return Nothing
            Case Is = 1
                Return Exceptions(0)
            Case Else
                Return New MultiException(Exceptions)
        End Select
    End Function

    ' Assembly Resolution
    Private Function OnResolve(ByVal Sender As Object, ByVal e As ResolveEventArgs) As Assembly
        ' Satellite resource requests are left unresolved so the runtime handles them itself.
        If e.Name.Contains(".resources") Then
            Return Nothing
        End If

        ' The token and the simple name are both parsed from the requested display name. A request
        ' without a usable token resolves to Nothing.
        Return ResolveKnownAssembly(GetPublicToken(e), New AssemblyName(e.Name).Name)
    End Function

    Private Function ResolveKnownAssembly(ByVal PublicToken As String, ByVal Name As String) As Assembly
        Dim Assy As Assembly = Nothing

        ' Returns the first loaded assembly in domain order that passes the name and token test,
        ' or Nothing when none does.
        For Index As Int32 = 0 To AppDomain.CurrentDomain.GetAssemblies().Count - 1
            Assy = GetNonSatteliteAssembly(Index, PublicToken, Name)
            If Assy IsNot Nothing Then
                Return Assy
            End If
        Next

        Return Assy
    End Function

    Private Function GetNonSatteliteAssembly(ByVal Index As Int32, ByVal PublicToken As String, ByVal Name As String) As Assembly
        Dim Assy As Assembly
        ' The domain's assembly list is fetched again for each index, and indexes stay valid as
        ' long as the list only grows.
        Assy = AppDomain.CurrentDomain.GetAssemblies()(Index)
        ' A loaded assembly of the requested name whose full name contains the requested token
        ' matches, whatever its version; an unsigned request (no token) matches none.
        If PublicToken IsNot Nothing AndAlso String.Equals(Assy.GetName().Name, Name, StringComparison.OrdinalIgnoreCase) AndAlso Assy.FullName.Contains(PublicToken) Then
            Return Assy
        End If
        Return Nothing
    End Function

    Private Function GetPublicToken(ByVal e As ResolveEventArgs) As String
        Return ExtractPublicKeyTokenByAssemblyFullName(e.Name)
    End Function

    ''' <summary>
    ''' Returns the hex token from a display name, or Nothing for an empty name, no match, or any
    ''' exception, which is swallowed.
    ''' </summary>
    Public Function ExtractPublicKeyTokenByAssemblyFullName(AssemblyFullName As String) As String
        Try
            If String.IsNullOrEmpty(AssemblyFullName) = False Then
                Dim PublicKeyToken As Match = PublicKeyTokenRegEx.Match(AssemblyFullName)

                ' Groups.Count is the pattern's group count plus the whole match, so it is 3 even
                ' when nothing matches. A failed match then leaves group 2 empty.
                If PublicKeyToken.Groups.Count = 3 Then
                    Dim Value As String = PublicKeyToken.Groups(2).Value

                    ' "PublicKeyToken=null" captures an empty string, because "n" is not a hex
                    ' digit, so unsigned names return Nothing.
                    If String.IsNullOrEmpty(Value) = False AndAlso Value.Contains("null") = False Then
                        Return Value
                    End If
                End If
            End If
        Catch
        End Try

        Return Nothing
    End Function

End Module
