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
        Dim e As Exception = Nothing

        If Language Is Nothing Then
            e = New ArgumentNullException("Language")

        ElseIf Dictionary Is Nothing Then
            e = New ArgumentNullException("Dictionary")

        ElseIf Stream Is Nothing Then
            e = New ArgumentNullException("Stream")

        ElseIf Not Stream.CanWrite Then
            e = New Exception("Stream not writable.")

        Else

            Try

                Dim ss As New StreamWriter(Stream, Encoding.UTF8)
                ' Sections are sorted and merged ignoring case, so "Main.Form" and "main.form" end
                ' up in one section under the first spelling seen.
                Dim ks As New SortedDictionary(Of String, LinguDictionary)(StringComparer.InvariantCultureIgnoreCase)
                Dim fbFirst As Boolean
                Dim s As String

                Dim e2 As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Dictionary.GetEnumerator

                e2.Reset()

                Dim d As LinguDictionary = Nothing
                Dim fb As Integer
                Dim g, k As String

                While e2.MoveNext

                    d = Nothing
                    ' Keys split at the last dot: "Forms.Main.btnOk" gives section "Forms.Main"
                    ' and entry "btnOk". Keys with no dot or only a leading dot (fb -1 or 0) are
                    ' left out of the file.
                    fb = e2.Current.Key.LastIndexOf("."c)

                    If fb > 0 Then

                        g = e2.Current.Key.Substring(0, fb)
                        k = e2.Current.Key.Substring(fb + 1)

                        If Not ks.TryGetValue(g, d) Then 'Wenn Gruppe nicht bekannt....
                            'Gruppe anlegen...
                            d = New LinguDictionary
                            ks.Add(g, d)
                        End If

                        ' Within a section the first value for an entry is kept; later ones are
                        ' dropped silently.
                        If Not d.ContainsKey(k) Then 'Wenn Key nicht bekannt...
                            d.Add(k, e2.Current.Value)
                        End If

                    End If

                End While

                e2.Dispose()
                e2 = Nothing

                ' FromStream skips every section whose name starts with "[#", so these fields are
                ' never read back as strings.
                ss.WriteLine("[#Information]")
                ss.WriteLine(String.Format("SaveDate={0}", Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                ss.WriteLine(String.Format("GeneratedBy={0}", Assembly.GetExecutingAssembly.FullName))
                ss.WriteLine(String.Format("Mnemonic={0}", Language.Mnemonic))
                ss.WriteLine(String.Format("Notation={0}", Language.Notation))
                ss.WriteLine(String.Format("Encoding={0}", ss.Encoding.WebName))
                ss.WriteLine()

                ' Headers and entries are written without a trailing break; each following item
                ' writes the break before itself, so the file ends without one.
                fbFirst = True

                'Strings...
                Dim fe As SortedDictionary(Of String, LinguDictionary).Enumerator = ks.GetEnumerator

                While fe.MoveNext

                    ' Two breaks end the previous entry and leave one blank line before the next
                    ' section.
                    If Not fbFirst Then
                        ss.WriteLine()
                        ss.WriteLine()
                    End If

                    ss.Write(String.Format("[{0}]", fe.Current.Key))

                    fbFirst = False

                    'Strings der Gruppe  anhängen...
                    Dim fes As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = fe.Current.Value.GetEnumerator

                    fes.Reset()

                    While fes.MoveNext

                        s = fes.Current.Value.Value
                        ' CR LF pairs, then lone LF or CR, become the tag; FromStream turns every tag
                        ' back into CR LF.
                        s = s.Replace(vbCrLf, LineBreakTag).Replace(vbLf, LineBreakTag).Replace(vbCr, LineBreakTag)

                        ' fbFirst is already False here, so every entry starts on a new line below
                        ' its header.
                        If Not fbFirst Then
                            ss.WriteLine()
                        End If

                        ss.Write(String.Format("{0}={1}", fes.Current.Key, s))

                    End While

                    fes.Dispose()
                    fes = Nothing

                End While

                fe.Dispose()
                fe = Nothing

                ' The writer is flushed but not disposed, since disposing it would close the
                ' caller's stream.
                ss.Flush()

            Catch ex As Exception
                e = ex
            End Try

        End If

        Return e

    End Function

    ''' <summary>Deserialize a Lingu database from stream (format Ini).</summary>
    ''' <param name="Language">The language.</param>
    ''' <param name="Group">The group.</param>
    ''' <param name="Stream">The source stream.</param>
    ''' <param name="OverwriteDuplicates">If true, overwrite the first entry by duplicates.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    Public Function FromStream(Language As LinguLanguage, Group As String, Stream As Stream, OverwriteDuplicates As Boolean) As Exception Implements ILinguSerializer.FromStream

        Dim l As New List(Of Exception)
        Dim e As Exception
        Dim s As LinguDictionary = Nothing
        Dim r As StreamReader
        Dim k, v As String
        Dim gr As String = Nothing
        Dim p As Integer = Nothing
        Dim h As Boolean

        ' The dictionary for a language is created on first load; later loads of the same language
        ' add to it.
        SyncLock LockObject
            If Not StringsByLanguage.TryGetValue(Language, s) Then
                s = New LinguDictionary
                StringsByLanguage.Add(Language, s)
            End If
        End SyncLock

        ' The reader is not disposed, so the stream stays open; it reads UTF-8 unless a byte order
        ' mark says otherwise.
        r = New StreamReader(Stream)
        v = r.ReadLine
        h = False

        Do While v IsNot Nothing

            If v.StartsWith("[") Then
                ' "[Forms.Main]" becomes "Forms.Main": Trim removes '[' from both ends, then a
                ' closing ']' is cut off.
                gr = v.Trim("["c)
                If String.Equals(gr.Substring(gr.Length - 1, 1), "]") Then gr = gr.Substring(0, gr.Length - 1)
                ' Each section header clears the skip flag; the next check sets it again for "[#"
                ' sections such as [#Information].
                h = False
            End If

            If v.StartsWith("[#") Then
                h = True
            End If

            If Not h Then

                p = v.IndexOf("="c)

                ' Split at the first '=', so values may contain '=': "a=b=c" gives entry "a" with
                ' value "b=c". Lines without '=' (section headers too) and entries with an empty
                ' value are skipped.
                If p <> -1 AndAlso (p + 1) <> v.Length Then

                    ' Stored as "section.entry", the form ToStream splits at the last dot; entries
                    ' before any section get a leading dot, e.g. ".btnOk".
                    k = String.Format("{0}.{1}", gr, v.Substring(0, p))
                    v = v.Substring(p + 1)

                    ' Without overwrite the first value wins and each duplicate is reported, but
                    ' reading continues.
                    If Not OverwriteDuplicates _
                        AndAlso s.ContainsKey(k) Then
                        l.Add(New Exception(String.Format("Duplicate key {0} in language {1}.", k, Language.ToString)))
                    Else

                        If OverwriteDuplicates _
                            AndAlso s.ContainsKey(k) Then
                            s.Remove(k)
                        End If

                        v = v.Replace(LineBreakTag, vbCrLf)
                        ' The string's Group is the Group argument, not the section name, so
                        ' GetGroupedStringsByLanguage groups loaded strings by load group.
                        s.Add(k, New LinguString(Group, k, v))

                    End If

                End If

            End If

            v = r.ReadLine

        Loop

        ' No errors give Nothing, one is returned as is, several are wrapped in a MultiException.
        Select Case l.Count

            Case 0
                e = Nothing

            Case 1
                e = l(0)

            Case Else
                e = New MultiException(l)

        End Select

        Return e

    End Function

    ''' <summary>Changes the language to another one.</summary>
    ''' <param name="Language">The language afterwards.</param>
    ''' <param name="IgnoreDefaultValues">Don't apply default texts.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    ''' <remarks>Use for silent automatic translations.</remarks>
    Public Function ChangeLanguage(Language As LinguLanguage, Optional IgnoreDefaultValues As Boolean = False) As Exception Implements ILinguSerializer.ChangeLanguage

        Dim e As Exception
        Dim s As LinguDictionary = Nothing

        SyncLock LockObject
            ' Matches by Mnemonic ignoring case, so any LinguLanguage with the same mnemonic finds
            ' the loaded strings.
            Me.StringsByLanguage.TryGetValue(Language, s)
        End SyncLock

        ' Also reached when the Languages setter stored a language whose Strings was Nothing.
        If s Is Nothing Then
            e = New Exception("Language not available: " & Language.ToString)
        Else
            e = Lingu.ChangeLanguage(Language, s, IgnoreDefaultValues)
        End If

        Return e

    End Function

    ''' <summary>The available languages.</summary>
    ''' <remarks>The setter representes the storages current content to be availble for strings.</remarks>
    Public Property Languages As IList(Of LinguLanguage) Implements ILinguSerializer.Languages
        Get

            Dim r As IList(Of LinguLanguage)

            SyncLock LockObject

                r = New List(Of LinguLanguage)

                'Aktuell verfügbare Sprachen zurückliefern...
                'zugleich Sprachen in die aktuellen Dictionaries aktualisieren.
                Dim e As IEnumerator(Of KeyValuePair(Of LinguLanguage, LinguDictionary)) = StringsByLanguage.GetEnumerator
                e.Reset()
                While e.MoveNext
                    r.Add(e.Current.Key)
                    ' Relinks each stored key to its dictionary so Strings and StringCount reflect
                    ' the loaded content; the returned objects are these stored keys.
                    e.Current.Key.Update(e.Current.Value)
                End While
                e.Dispose()
                e = Nothing
            End SyncLock

            Return r

        End Get
        Set(ByVal Value As IList(Of LinguLanguage))

            If Value IsNot Nothing Then

                SyncLock LockObject
                    ' All content is replaced; two languages with the same mnemonic in Value make
                    ' Add throw, leaving only those added before it.
                    StringsByLanguage.Clear()
                    Dim e As IEnumerator(Of LinguLanguage) = Value.GetEnumerator
                    e.Reset()
                    While e.MoveNext
                        StringsByLanguage.Add(e.Current, e.Current.Strings)
                        e.Current.Update(e.Current.Strings)
                    End While
                    e.Dispose()
                    e = Nothing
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

        Dim e As Exception = Nothing
        Dim g As LinguDictionary = Nothing

        If Language Is Nothing Then
            e = New ArgumentNullException("Language")
        Else

            Result = New SortedDictionary(Of String, LinguDictionary)(StringComparer.InvariantCultureIgnoreCase)

            Dim s As ILinguString
            Dim d As IEnumerator(Of KeyValuePair(Of String, ILinguString)) = Language.Strings.GetEnumerator

            d.Reset()

            While d.MoveNext

                s = d.Current.Value

                ' Strings with an empty or Nothing Group are skipped.
                If Not String.IsNullOrEmpty(s.Group) Then

                    If Not Result.TryGetValue(s.Group, g) Then
                        g = New LinguDictionary
                        Result.Add(s.Group, g)
                    End If

                    g.Add(d.Current.Key, s)

                End If

            End While

            d.Dispose()
            d = Nothing

        End If

        Return e

    End Function

End Class
