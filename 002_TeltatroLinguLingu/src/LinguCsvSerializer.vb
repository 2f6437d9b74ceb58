' Serializes translated strings to and from a semicolon-separated text format. Strings read from a
' stream are kept as one LinguDictionary per LinguLanguage in a sorted map guarded by a lock.
' ToStream writes a header, several #Information lines and one Key;Value or Key;Base;Value row per
' string, escaping line breaks and semicolons as tags; FromStream reverses the escaping and fills
' or extends the map entry for a language. ChangeLanguage and the Languages property hand those
' loaded dictionaries onward, so a language has to be read or assigned before it can be activated.
' Failures are returned as Exception values instead of being thrown, and Nothing means success.
Imports System.DateTime
Imports System.IO
Imports System.Reflection
Imports System.Text

<CLSCompliant(True)>
Public NotInheritable Class LinguCsvSerializer
    Implements ILinguSerializer

#Region "Variables and Constants"

    ''' <summary>
    ''' The Object used to Lock this Instance.
    ''' </summary>
    Private ReadOnly LockObject As Object

    ''' <summary>
    ''' The ReplacementTAG for LineBreaks with the custom format.
    ''' </summary>
    Private Const LineBreakTag As String = "<br>"

    ''' <summary>
    ''' The ReplacementTAG for SemiColons with the custom format.
    ''' ';'
    ''' </summary>
    Private Const SemiColonTag As String = "<sc>"

    ''' <summary>
    ''' Internal dictionary to hold the strings.
    ''' </summary>
    Private ReadOnly StringsByLanguage As IDictionary(Of LinguLanguage, LinguDictionary)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a New CsvSerializer
    ''' </summary>
    Public Sub New()
        ' Each instance gets its own map. No comparer is passed, so LinguLanguage keys are ordered
        ' and matched by that type's default comparer, and every access to the map below is
        ' wrapped in SyncLock on LockObject.
        MyBase.New()

        ' Lock Object
        LockObject = Me.GetType.ToString()

        ' Creates the Dictionary for Strings by Language.
        StringsByLanguage = New SortedDictionary(Of LinguLanguage, LinguDictionary)

    End Sub

#End Region

#Region "Language related Functions"

    ''' <summary>
    ''' Two-column form: it passes no base dictionary, so the output has only the Key and Value
    ''' columns.
    ''' </summary>
    Public Function ToStream(ByVal Language As LinguLanguage, ByVal Dictionary As LinguDictionary, _
                             ByVal Stream As System.IO.Stream) As Exception Implements ILinguSerializer.ToStream

        Return Me.ToStream(Language, Nothing, Dictionary, Stream)

    End Function

    ''' <summary>
    ''' Argument checks run in order, so only the first problem found is returned. When BaseLanguage
    ''' is given, each row also carries the matching base text as a middle column.
    ''' </summary>
    Public Function ToStream(ByVal Language As LinguLanguage, ByVal BaseLanguage As LinguDictionary, _
                             ByVal Dictionary As LinguDictionary, ByVal Stream As System.IO.Stream) As Exception
        ' 20200717 This has been upgraded with #Information

        Dim Result As Exception = Nothing

        If Language Is Nothing Then
            Result = New ArgumentNullException(NameOf(Language))
        ElseIf Dictionary Is Nothing Then
            Result = New ArgumentNullException(NameOf(Dictionary))
        ElseIf Stream Is Nothing Then
            Result = New ArgumentNullException(NameOf(Stream))
        ElseIf Not Stream.CanWrite Then
            Result = New Exception("Stream not writable.")
        Else
            Try
                ' The writer is flushed at the end but never disposed, so the caller's stream
                ' stays open and the caller must close it.
                Dim StreamWriter As StreamWriter = New StreamWriter(Stream, Encoding.UTF8)

                If BaseLanguage Is Nothing Then
                    StreamWriter.WriteLine("Key;Value")
                Else
                    StreamWriter.WriteLine("Key;Base;Value")
                End If

                ' Metadata lines start with '#', which FromStream uses to skip them; the save date
                ' is UTC in the sortable yyyy-MM-dd HH:mm:ss form.
                StreamWriter.WriteLine(String.Format("{0}SaveDate;{1}", _
                    "#Information.", UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                StreamWriter.WriteLine(String.Format("{0}GeneratedBy;{1}", _
                    "#Information.", Assembly.GetExecutingAssembly.FullName))
                StreamWriter.WriteLine(String.Format("{0}Mnemonic;{1}", _
                    "#Information.", Language.Mnemonic))
                StreamWriter.WriteLine(String.Format("{0}Notation;{1}", _
                    "#Information.", Language.Notation))
                ' Write is used here, not WriteLine, because every data row below begins with
                ' WriteLine. Rows are therefore separated by line breaks, and the file ends
                ' without a trailing one.
                StreamWriter.Write(String.Format("{0}Encoding;{1}", _
                    "#Information.", StreamWriter.Encoding.WebName))

                Dim Value As String
                Dim Base As ILinguString = Nothing
                Dim BaseText As String

                If BaseLanguage IsNot Nothing Then

                    With Dictionary.GetEnumerator

                        .Reset()

                        Do While .MoveNext()
                            ' A key missing from BaseLanguage falls back to the translated string
                            ' itself, so its Base and Value columns come out equal.
                            If Not BaseLanguage.TryGetValue(.Current.Key, Base) Then
                                Base = .Current.Value
                            End If
                            Value = .Current.Value.Value
                            BaseText = Base.Value

                            ' Escaping keeps each entry on one row with only the expected
                            ' separators, so 'A;B' + CRLF + 'C' is written as 'A<sc>B<br>C'.
                            Value = Value.Replace(vbCrLf, LineBreakTag)
                            BaseText = BaseText.Replace(vbCrLf, LineBreakTag)
                            Value = Value.Replace(";", SemiColonTag)
                            BaseText = BaseText.Replace(";", SemiColonTag)

                            StreamWriter.WriteLine()
                            ' The key written comes from the ILinguString itself, not from the
                            ' dictionary entry's key.
                            StreamWriter.Write(String.Format("{0};{1};{2}", .Current.Value.Key, BaseText, Value))
                        Loop

                        .Dispose()

                    End With

                Else

                    With Dictionary.GetEnumerator

                        .Reset()

                        Do While .MoveNext()
                            Value = .Current.Value.Value

                            Value = Value.Replace(vbCrLf, LineBreakTag)
                            Value = Value.Replace(";", SemiColonTag)

                            StreamWriter.WriteLine()
                            StreamWriter.Write(String.Format("{0};{1}", .Current.Value.Key, Value))
                        Loop

                        .Dispose()

                    End With

                End If

                ' Flush pushes the buffered text into Stream, since the writer is never closed.
                StreamWriter.Flush()

            Catch ex As Exception
                ' Any failure, including a Nothing string value reaching Replace, is handed back
                ' instead of thrown; rows already written remain in the stream.
                Result = ex
            End Try
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Reads the Strings of a Language from a Stream.
    ''' </summary>
    Public Function FromStream(ByVal Language As LinguLanguage, ByVal Group As String, _
                               ByVal Stream As System.IO.Stream, ByVal OverwriteDuplicates As Boolean) As Exception _
                               Implements ILinguSerializer.FromStream
        ' 20200717 This has been upgraded with #Information

        Dim Errors As New List(Of Exception)
        Dim Result As Exception
        Dim Dictionary As LinguDictionary = Nothing
        Dim SeperatorIndex As Integer
        Dim StreamReader As StreamReader
        Dim CurrentLine As String
        Dim CurrentKey As String
        Dim CurrentValue As String
        Dim IsInformation As Boolean

        SyncLock Me.LockObject
            ' The language's dictionary is created and registered before parsing, so even a
            ' header-only stream leaves an empty entry that ChangeLanguage will accept. Repeated
            ' calls for the same language add to the same dictionary.
            If Not StringsByLanguage.TryGetValue(Language, Dictionary) Then
                Dictionary = New LinguDictionary
                StringsByLanguage.Add(Language, Dictionary)
            End If
        End SyncLock

        ' The header row is discarded unread, so both the two-column and the three-column layout
        ' are accepted; an empty stream ends the loop at once.
        StreamReader = New StreamReader(Stream, Encoding.UTF8)
        StreamReader.ReadLine() ' Skip Header with Keys
        CurrentLine = StreamReader.ReadLine
        IsInformation = False

        Do While CurrentLine IsNot Nothing

            ' Lines starting with '#' are the #Information metadata and are skipped; the flag is
            ' reset for every line at the end of the loop.
            If CurrentLine.StartsWith("#") Then
                IsInformation = True
            End If

            If Not IsInformation Then
                SeperatorIndex = CurrentLine.IndexOf(";"c)
                ' A row needs a ';' that is not its last character, so 'Key' and 'Key;' are
                ' silently ignored, not reported as errors.
                If SeperatorIndex <> (-1) AndAlso _
                        (SeperatorIndex + 1) <> CurrentLine.Length Then

                    CurrentKey = CurrentLine.Substring(0, SeperatorIndex)
                    CurrentValue = CurrentLine.Substring(SeperatorIndex + 1)
                    ' A second ';' marks the three-column layout, and its middle Base column is
                    ' dropped. 'Title;Titel;Titre' yields key 'Title' and value 'Titre',
                    ' 'Title;Titre' keeps 'Titre', and 'A;B;' gives an empty value.
                    If CurrentValue.Contains(";") Then
                        CurrentValue = CurrentValue.Substring(CurrentValue.IndexOf(";"c) + 1)
                    End If

                    ' LinguDictionary compares keys case-insensitively, so 'Title' and 'TITLE'
                    ' collide. Without OverwriteDuplicates the first value stays and each later
                    ' one becomes an error; with it, the later row replaces the earlier one.
                    If (Not OverwriteDuplicates AndAlso Dictionary.ContainsKey(CurrentKey)) Then
                        Errors.Add(New Exception(String.Format( _
                            "Duplicate key {0} in language {1}.", CurrentKey, Language.ToString)))
                    Else
                        If OverwriteDuplicates AndAlso Dictionary.ContainsKey(CurrentKey) Then
                            Dictionary.Remove(CurrentKey)
                        End If

                        ' Unescaping reverses ToStream's tags. Each stored LinguString is stamped
                        ' with the given Group, the property GetGroupedStringsByLanguage groups
                        ' by.
                        CurrentValue = CurrentValue.Replace(LineBreakTag, vbCrLf)
                        CurrentValue = CurrentValue.Replace(SemiColonTag, ";")
                        Dictionary.Add(CurrentKey, New LinguString(Group, CurrentKey, CurrentValue))
                    End If
                End If
            End If
            IsInformation = False

            CurrentLine = StreamReader.ReadLine
        Loop

        ' Errors do not stop the parse. No error returns Nothing, one error returns that exception
        ' itself, and two or more are wrapped in a MultiException.
        Select Case Errors.Count
            Case 0
                Result = Nothing
            Case 1
                Result = Errors.Item(0)
            Case Else
                Result = New MultiException(Errors)
        End Select
        Return Result

    End Function

    ''' <summary>
    ''' Changes the Language
    ''' </summary>
    Public Function ChangeLanguage(ByVal Language As LinguLanguage, Optional ByVal IgnoreDefaultValues As Boolean = False) As System.Exception Implements ILinguSerializer.ChangeLanguage

        Dim StringResource As LinguDictionary = Nothing

        SyncLock Me.LockObject
            StringsByLanguage.TryGetValue(Language, StringResource)
        End SyncLock

        ' Only languages loaded by FromStream or assigned through Languages are found, and any
        ' other language gets an exception naming it. Otherwise activation is passed to
        ' Lingu.ChangeLanguage with the loaded dictionary, and its result is returned unchanged.
        If StringResource Is Nothing Then
            Return New Exception("Language not available: " & Language.ToString)
        Else
            Return Lingu.ChangeLanguage(Language, StringResource, IgnoreDefaultValues)
        End If

    End Function

    ''' <summary>
    ''' Gets or sets the Languages Strings.
    ''' </summary>
    Public Property Languages As IList(Of LinguLanguage) Implements ILinguSerializer.Languages
        Get
            ' The getter builds a new list in the map's sort order, so editing that list does not
            ' change the loaded languages. It also calls Update on each language with its loaded
            ' dictionary.
            SyncLock Me.LockObject
                Dim Result As IList(Of LinguLanguage) = New List(Of LinguLanguage)
                With StringsByLanguage.GetEnumerator

                    .Reset()

                    Do While .MoveNext
                        Result.Add(.Current.Key)
                        .Current.Key.Update(.Current.Value)
                    Loop

                    .Dispose()

                End With
                Return Result
            End SyncLock
        End Get
        Set(ByVal Value As IList(Of LinguLanguage))
            ' A Nothing value is ignored and keeps the current languages. Otherwise the map is
            ' rebuilt from scratch with each language keyed to its own Strings, and each language
            ' may appear only once because Add rejects a repeated key.
            If Value IsNot Nothing Then
                SyncLock Me.LockObject
                    StringsByLanguage.Clear()
                    With Value.GetEnumerator

                        .Reset()

                        Do While .MoveNext
                            StringsByLanguage.Add(.Current, .Current.Strings)
                            .Current.Update(.Current.Strings)
                        Loop

                        .Dispose()

                    End With

                End SyncLock
            End If
        End Set
    End Property

#End Region

#Region "Additional Methodes"

    ''' <summary>
    ''' Returns all Strings by the Groups.
    ''' </summary>
    ''' <remarks>
    ''' Returns an ArgumentNullException if the Language is Nothing.
    ''' </remarks>
    Public Function GetGroupedStringsByLanguage(ByVal Language As LinguLanguage, _
                                                ByRef Result As IDictionary(Of String, LinguDictionary)) As Exception _
                                                Implements ILinguSerializer.GetGroupedStringsByLanguage
        ' Result is cleared first, so a caller gets Nothing together with the
        ' ArgumentNullException for a missing Language.
        Result = Nothing
        Dim Exception As System.Exception = Nothing

        Dim GroupedStrings As LinguDictionary = Nothing

        If Language Is Nothing Then
            Exception = New ArgumentNullException(NameOf(Language))
        Else
            ' Groups are read from Language.Strings, not from the map FromStream fills, and are
            ' matched case-insensitively in sorted order. Strings in groups 'Menu' and 'menu' land
            ' in one group named after the first one met, and strings whose Group is empty or
            ' Nothing are left out.
            Result = New SortedDictionary(Of String, LinguDictionary)(StringComparer.InvariantCultureIgnoreCase)
            Dim item As ILinguString
            With Language.Strings.GetEnumerator
                .Reset()
                Do While .MoveNext
                    item = .Current.Value

                    If Not String.IsNullOrEmpty(item.Group) Then
                        If Not Result.TryGetValue(item.Group, GroupedStrings) Then
                            GroupedStrings = New LinguDictionary
                            Result.Add(item.Group, GroupedStrings)
                        End If
                        GroupedStrings.Add(.Current.Key, item)
                    End If
                Loop
                .Dispose()
            End With
        End If

        Return Exception

    End Function

#End Region

End Class
