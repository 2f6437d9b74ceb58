Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>Serializes and deserialized a Lingu database (format Ini).</summary>
<CLSCompliant(True)>
Public NotInheritable Class LinguIniSerializer : Implements ILinguSerializer

    ''' <summary>The Line Break Tag.</summary>
    ''' <remarks>Easy readable in ini format, human writeable. To avoid the problem that FileStreams or StreamReaders cute crlf into two tokens.</remarks>
    Private Const LineBreakTag As String = "<br>"

    ''' <summary>Lock Object.</summary>
    ''' <remarks>Prepaired for async and parallized long running tasks.</remarks>
    Private ReadOnly LockObject As Object

    ''' <summary>All language strings by language.</summary>
    Private ReadOnly StringsByLanguage As IDictionary(Of LinguLanguage, LinguDictionary)

    ''' <summary>Creates a new instance of this serializer.</summary>
    Public Sub New()
        ' Every read and replacement of StringsByLanguage goes through this lock.
        LockObject = Me.GetType.ToString
        ' Sorted by LinguLanguage.CompareTo, which compares Mnemonic ignoring case, so "de" and
        ' "DE" share one dictionary.
        StringsByLanguage = New SortedDictionary(Of LinguLanguage, LinguDictionary)
    End Sub

    ''' <summary>Serialize a Lingu database to stream (format Ini).</summary>
    ''' <param name="Language">The Language.</param>
    ''' <param name="Dictionary">The Lingu database.</param>
    ''' <param name="Stream">The destinatioin stream.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    Public Function ToStream(Language As LinguLanguage, Dictionary As LinguDictionary, Stream As Stream) As Exception Implements ILinguSerializer.ToStream

        ' Errors are returned, never thrown; Nothing means the stream was written.
        Dim Result As Exception = Nothing

        If Language Is Nothing Then
            Result = New ArgumentNullException("Language")

        ElseIf Dictionary Is Nothing Then
            Result = New ArgumentNullException("Dictionary")

        ElseIf Stream Is Nothing Then
            Result = New ArgumentNullException("Stream")

        ElseIf Not Stream.CanWrite Then
            Result = New Exception("Stream not writable.")

        Else

            Try

                Dim Writer As New StreamWriter(Stream, Encoding.UTF8)
                ' Sections are sorted and merged ignoring case, so "Main.Form" and "main.form" end
                ' up in one section under the first spelling seen.
                Dim Sections As New SortedDictionary(Of String, LinguDictionary)(StringComparer.InvariantCultureIgnoreCase)
                Dim IsFirstSection As Boolean
                Dim Value As String

                Dim Entries As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Dictionary.GetEnumerator

                Entries.Reset()

                Dim Section As LinguDictionary = Nothing
                Dim DotIndex As Integer
                Dim SectionName, EntryName As String

                While Entries.MoveNext

                    Section = Nothing
                    ' Keys split at the last dot: "Forms.Main.btnOk" gives section "Forms.Main"
                    ' and entry "btnOk". Keys with no dot or only a leading dot (DotIndex -1 or 0)
                    ' are left out of the file.
                    DotIndex = Entries.Current.Key.LastIndexOf("."c)

                    If DotIndex > 0 Then

                        SectionName = Entries.Current.Key.Substring(0, DotIndex)
                        EntryName = Entries.Current.Key.Substring(DotIndex + 1)

                        If Not Sections.TryGetValue(SectionName, Section) Then 'Wenn Gruppe nicht bekannt....
                            'Gruppe anlegen...
                            Section = New LinguDictionary
                            Sections.Add(SectionName, Section)
                        End If

                        ' Within a section the first value for an entry is kept; later ones are
                        ' dropped silently.
                        If Not Section.ContainsKey(EntryName) Then 'Wenn Key nicht bekannt...
                            Section.Add(EntryName, Entries.Current.Value)
                        End If

                    End If

                End While

                Entries.Dispose()
                Entries = Nothing

                ' FromStream skips every section whose name starts with "[#", so these fields are
                ' never read back as strings.
                Writer.WriteLine("[#Information]")
                Writer.WriteLine(String.Format("SaveDate={0}", Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                Writer.WriteLine(String.Format("GeneratedBy={0}", Assembly.GetExecutingAssembly.FullName))
                Writer.WriteLine(String.Format("Mnemonic={0}", Language.Mnemonic))
                Writer.WriteLine(String.Format("Notation={0}", Language.Notation))
                Writer.WriteLine(String.Format("Encoding={0}", Writer.Encoding.WebName))
                Writer.WriteLine()

                ' Headers and entries are written without a trailing break; each following item
                ' writes the break before itself, so the file ends without one.
                IsFirstSection = True

                'Strings...
                Dim SectionEnumerator As SortedDictionary(Of String, LinguDictionary).Enumerator = Sections.GetEnumerator

                While SectionEnumerator.MoveNext

                    ' Two breaks end the previous entry and leave one blank line before the next
                    ' section.
                    If Not IsFirstSection Then
                        Writer.WriteLine()
                        Writer.WriteLine()
                    End If

                    Writer.Write(String.Format("[{0}]", SectionEnumerator.Current.Key))

                    IsFirstSection = False

                    'Strings der Gruppe  anhängen...
                    Dim SectionEntries As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = SectionEnumerator.Current.Value.GetEnumerator

                    SectionEntries.Reset()

                    While SectionEntries.MoveNext

                        Value = SectionEntries.Current.Value.Value
                        ' CR LF pairs, then lone LF or CR, become the tag; FromStream turns every tag
                        ' back into CR LF.
                        Value = Value.Replace(vbCrLf, LineBreakTag).Replace(vbLf, LineBreakTag).Replace(vbCr, LineBreakTag)

                        ' IsFirstSection is already False here, so every entry starts on a new line
                        ' below its header.
                        If Not IsFirstSection Then
                            Writer.WriteLine()
                        End If

                        Writer.Write(String.Format("{0}={1}", SectionEntries.Current.Key, Value))

                    End While

                    SectionEntries.Dispose()
                    SectionEntries = Nothing

                End While

                SectionEnumerator.Dispose()
                SectionEnumerator = Nothing

                ' The writer is flushed but not disposed, since disposing it would close the
                ' caller's stream.
                Writer.Flush()

            Catch ex As Exception
                Result = ex
            End Try

        End If

        Return Result

    End Function

    ''' <summary>Deserialize a Lingu database from stream (format Ini).</summary>
    ''' <param name="Language">The language.</param>
    ''' <param name="Group">The group.</param>
    ''' <param name="Stream">The source stream.</param>
    ''' <param name="OverwriteDuplicates">If true, overwrite the first entry by duplicates.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    Public Function FromStream(Language As LinguLanguage, Group As String, Stream As Stream, OverwriteDuplicates As Boolean) As Exception Implements ILinguSerializer.FromStream

        Dim Errors As New List(Of Exception)
        Dim Result As Exception
        Dim Dictionary As LinguDictionary = Nothing
        Dim Reader As StreamReader
        Dim Key, Line As String
        Dim Section As String = Nothing
        Dim SeparatorIndex As Integer = Nothing
        Dim SkipSection As Boolean

        ' The dictionary for a language is created on first load; later loads of the same language
        ' add to it.
        SyncLock LockObject
            If Not StringsByLanguage.TryGetValue(Language, Dictionary) Then
                Dictionary = New LinguDictionary
                StringsByLanguage.Add(Language, Dictionary)
            End If
        End SyncLock

        ' The reader is not disposed, so the stream stays open; it reads UTF-8 unless a byte order
        ' mark says otherwise.
        Reader = New StreamReader(Stream)
        Line = Reader.ReadLine
        SkipSection = False

        Do While Line IsNot Nothing

            If Line.StartsWith("[") Then
                ' "[Forms.Main]" becomes "Forms.Main": Trim removes '[' from both ends, then a
                ' closing ']' is cut off.
                Section = Line.Trim("["c)
                If String.Equals(Section.Substring(Section.Length - 1, 1), "]") Then Section = Section.Substring(0, Section.Length - 1)
                ' Each section header clears the skip flag; the next check sets it again for "[#"
                ' sections such as [#Information].
                SkipSection = False
            End If

            If Line.StartsWith("[#") Then
                SkipSection = True
            End If

            If Not SkipSection Then

                SeparatorIndex = Line.IndexOf("="c)

                ' Split at the first '=', so values may contain '=': "a=b=c" gives entry "a" with
                ' value "b=c". Lines without '=' (section headers too) and entries with an empty
                ' value are skipped.
                If SeparatorIndex <> -1 AndAlso (SeparatorIndex + 1) <> Line.Length Then

                    ' Stored as "section.entry", the form ToStream splits at the last dot; entries
                    ' before any section get a leading dot, e.g. ".btnOk".
                    Key = String.Format("{0}.{1}", Section, Line.Substring(0, SeparatorIndex))
                    Line = Line.Substring(SeparatorIndex + 1)

                    ' Without overwrite the first value wins and each duplicate is reported, but
                    ' reading continues.
                    If Not OverwriteDuplicates _
                        AndAlso Dictionary.ContainsKey(Key) Then
                        Errors.Add(New Exception(String.Format("Duplicate key {0} in language {1}.", Key, Language.ToString)))
                    Else

                        If OverwriteDuplicates _
                            AndAlso Dictionary.ContainsKey(Key) Then
                            Dictionary.Remove(Key)
                        End If

                        Line = Line.Replace(LineBreakTag, vbCrLf)
                        ' The string's Group is the Group argument, not the section name, so
                        ' GetGroupedStringsByLanguage groups loaded strings by load group.
                        Dictionary.Add(Key, New LinguString(Group, Key, Line))

                    End If

                End If

            End If

            Line = Reader.ReadLine

        Loop

        ' No errors give Nothing, one is returned as is, several are wrapped in a MultiException.
        Select Case Errors.Count

            Case 0
                Result = Nothing

            Case 1
                Result = Errors(0)

            Case Else
                Result = New MultiException(Errors)

        End Select

        Return Result

    End Function

    ''' <summary>Changes the language to another one.</summary>
    ''' <param name="Language">The language afterwards.</param>
    ''' <param name="IgnoreDefaultValues">Don't apply default texts.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    ''' <remarks>Use for silent automatic translations.</remarks>
    Public Function ChangeLanguage(Language As LinguLanguage, Optional IgnoreDefaultValues As Boolean = False) As Exception Implements ILinguSerializer.ChangeLanguage

        Dim Result As Exception
        Dim Dictionary As LinguDictionary = Nothing

        SyncLock LockObject
            ' Matches by Mnemonic ignoring case, so any LinguLanguage with the same mnemonic finds
            ' the loaded strings.
            Me.StringsByLanguage.TryGetValue(Language, Dictionary)
        End SyncLock

        ' Also reached when the Languages setter stored a language whose Strings was Nothing.
        If Dictionary Is Nothing Then
            Result = New Exception("Language not available: " & Language.ToString)
        Else
            Result = Lingu.ChangeLanguage(Language, Dictionary, IgnoreDefaultValues)
        End If

        Return Result

    End Function

    ''' <summary>The available languages.</summary>
    ''' <remarks>The setter representes the storages current content to be availble for strings.</remarks>
    Public Property Languages As IList(Of LinguLanguage) Implements ILinguSerializer.Languages
        Get

            Dim Result As IList(Of LinguLanguage)

            SyncLock LockObject

                Result = New List(Of LinguLanguage)

                'Aktuell verfügbare Sprachen zurückliefern...
                'zugleich Sprachen in die aktuellen Dictionaries aktualisieren.
                Dim Enumerator As IEnumerator(Of KeyValuePair(Of LinguLanguage, LinguDictionary)) = StringsByLanguage.GetEnumerator
                Enumerator.Reset()
                While Enumerator.MoveNext
                    Result.Add(Enumerator.Current.Key)
                    ' Relinks each stored key to its dictionary so Strings and StringCount reflect
                    ' the loaded content; the returned objects are these stored keys.
                    Enumerator.Current.Key.Update(Enumerator.Current.Value)
                End While
                Enumerator.Dispose()
                Enumerator = Nothing
            End SyncLock

            Return Result

        End Get
        Set(ByVal Value As IList(Of LinguLanguage))

            If Value IsNot Nothing Then

                SyncLock LockObject
                    ' All content is replaced; two languages with the same mnemonic in Value make
                    ' Add throw, leaving only those added before it.
                    StringsByLanguage.Clear()
                    Dim Enumerator As IEnumerator(Of LinguLanguage) = Value.GetEnumerator
                    Enumerator.Reset()
                    While Enumerator.MoveNext
                        StringsByLanguage.Add(Enumerator.Current, Enumerator.Current.Strings)
                        Enumerator.Current.Update(Enumerator.Current.Strings)
                    End While
                    Enumerator.Dispose()
                    Enumerator = Nothing
                End SyncLock

            End If

        End Set
    End Property

    ''' <summary>Gets the Lingu database by language grouped by their respective block.</summary>
    ''' <remarks>Ignores ungrouped strings.</remarks>
    ''' <returns>System.Exception if faulted; otheriwse Nothing.</returns>
    Public Function GetGroupedStringsByLanguage(Language As LinguLanguage, ByRef Result As IDictionary(Of String, LinguDictionary)) As Exception Implements ILinguSerializer.GetGroupedStringsByLanguage

        ' Result stays Nothing whenever an error is returned.
        Result = Nothing

        Dim ReturnValue As Exception = Nothing
        Dim GroupedStrings As LinguDictionary = Nothing

        If Language Is Nothing Then
            ReturnValue = New ArgumentNullException("Language")
        Else

            Result = New SortedDictionary(Of String, LinguDictionary)(StringComparer.InvariantCultureIgnoreCase)

            Dim Item As ILinguString
            Dim Enumerator As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Language.Strings.GetEnumerator

            Enumerator.Reset()

            While Enumerator.MoveNext

                Item = Enumerator.Current.Value

                ' Strings with an empty or Nothing Group are skipped.
                If Not String.IsNullOrEmpty(Item.Group) Then

                    If Not Result.TryGetValue(Item.Group, GroupedStrings) Then
                        GroupedStrings = New LinguDictionary
                        Result.Add(Item.Group, GroupedStrings)
                    End If

                    GroupedStrings.Add(Enumerator.Current.Key, Item)

                End If

            End While

            Enumerator.Dispose()
            Enumerator = Nothing

        End If

        Return ReturnValue

    End Function

End Class
