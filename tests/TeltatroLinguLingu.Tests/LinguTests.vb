Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Teltatro.Lingu.Lingu
Imports Teltatro.Lingu.Lingu.Attributes
Imports Teltatro.Lingu.Lingu.Texts
Imports Xunit

''' <summary>An object with translatable fields and a property.</summary>
Public Class Sample
    ''' <summary>
    ''' Registering a Sample fills each attributed member with the attribute's default text, and a
    ''' language switch overwrites it from the section named by the full type name; the test reads
    ''' the Title key with "&lt;br&gt;" turned into a CRLF line break.
    ''' </summary>
    <Translatable("Title", "Default title")> Public Title As String
    ''' <summary>
    ''' No loaded text ever contains a Missing key, so after a switch this field keeps "Default
    ''' missing" and the switch still succeeds when IgnoreDefaultValues is False.
    ''' </summary>
    <Translatable("Missing", "Default missing")> Public Missing As String
    <Translatable("Caption", "Default caption")> Public Property Caption As String
End Class

''' <summary>A form translated by control names.</summary>
Public Class SampleForm : Inherits Form
    ''' <summary>
    ''' On the form, each control's Name is the key inside the form's section, so each Name must
    ''' match the key in the text file.
    ''' </summary>
    Friend lblName As New Label With {.Name = "lblName", .Text = "n"}
    Friend WithEvents btnOk As New Button With {.Name = "btnOk", .Text = "b"}
    Friend txtNote As New TextBox With {.Name = "txtNote", .Text = "t"}
    ''' <summary>
    ''' The grid's column headers are addressed as grid name, a dot, then column name, as in
    ''' "dgv.colName".
    ''' </summary>
    Friend dgv As New DataGridView With {.Name = "dgv"}
    ''' <summary>
    ''' The attribute keeps this label at "keep", even though the loaded text has an lblKeep entry.
    ''' </summary>
    <NotTranslatable> Friend lblKeep As New Label With {.Name = "lblKeep", .Text = "keep"}
    ''' <summary>
    ''' CheckBox is left out of the ContainerControlInclusions set in the form test, so this text
    ''' stays "skip" despite its chkSkip entry.
    ''' </summary>
    Friend chkSkip As New CheckBox With {.Name = "chkSkip", .Text = "skip"}
    Public Sub New()
        dgv.Columns.Add("colName", "header")
        Controls.AddRange({lblName, btnOk, txtNote, dgv, lblKeep, chkSkip})
    End Sub
End Class

''' <summary>A plain language string for building dictionaries.</summary>
Public Class Str : Implements ILinguString
    ''' <summary>
    ''' A minimal ILinguString: the key is fixed at construction, while the value and group stay
    ''' settable.
    ''' </summary>
    Private ReadOnly m_Key As String
    Public Sub New(Key As String, Value As String)
        m_Key = Key : Me.Value = Value
    End Sub
    Public ReadOnly Property Key As String Implements ILinguString.Key
        Get
            Return m_Key
        End Get
    End Property
    Public Property Value As String Implements ILinguString.Value
    Public Property Group As String Implements ILinguString.Group
End Class

Friend Module Helpers
    ''' <summary>
    ''' The arguments alternate key and value, so Dict("a", "1", "b", "2") yields two entries, each
    ''' Str keyed by the same string as its dictionary entry and with no group.
    ''' </summary>
    Function Dict(ParamArray KeyValues() As String) As LinguDictionary
        Dim d As New LinguDictionary
        For i As Integer = 0 To KeyValues.Length - 1 Step 2
            d.Add(KeyValues(i), New Str(KeyValues(i), KeyValues(i + 1)))
        Next
        Return d
    End Function
    Function Ini(Text As String) As Stream
        ' The stream starts at position 0, so a serializer reads the whole text without rewinding.
        Return New MemoryStream(Encoding.UTF8.GetBytes(Text))
    End Function
End Module

''' <summary>Tests that use the one Lingu manager of the process, run one at a time.</summary>
<Collection("Lingu")>
Public Class LinguManagerTests

    <Fact>
    Public Sub CommonTextsReadEnglishFromResources()
        ' The instance is taken before the switch, and the assert shows it receives the English
        ' text afterwards.
        Dim texts As CommonTexts = CommonTexts.Instance
        Lingu.ChangeLanguage([Const].LanguageEnGb)
        Assert.Equal("Yes", texts.Yes)
    End Sub

    <Fact>
    Public Sub RegisteredObjectFollowsLanguage()
        Dim x1 As New LinguLanguage("x1", "Test one")
        ' FromStream returns Nothing on success and loads the text into x1 under group "Test"; a
        ' returned Exception signals failure.
        Assert.Null(Lingu.FromStream(x1, "Test", Ini("[TeltatroLinguLingu.Tests.Sample]" & vbLf & "Title=Eins<br>Zwei" & vbLf & "Caption=Kopf")))
        Dim s As New Sample, key As Long, applying As New List(Of LinguLanguage), applied As New List(Of LinguLanguage)
        ' The key filled here is later passed to Unregister to detach the object.
        Assert.Null(Lingu.Register(key, s, AddressOf applying.Add, AddressOf applied.Add))
        ' Defaults are applied at once on registration, before any language change.
        Assert.Equal({"Default missing", "Default caption"}, {s.Missing, s.Caption})

        ' With False, keys the loaded text lacks, such as Missing, do not make the switch fail.
        Assert.Null(Lingu.ChangeLanguage(x1, False))
        Assert.Equal({"Eins" & vbCrLf & "Zwei", "Kopf", "Default missing"}, {s.Title, s.Caption, s.Missing})
        ' Both callbacks receive the new language.
        Assert.Same(x1, applying.Last())
        Assert.Same(x1, applied.Last())
        Assert.Same(x1, Lingu.GetCurrentLanguage())

        ' After unregistering, the switch back to en-GB leaves Caption at "Kopf"; applied counts
        ' one call at Register and one for x1, so 2.
        Lingu.Unregister(key)
        Assert.Null(Lingu.ChangeLanguage([Const].LanguageEnGb))
        Assert.Equal("Kopf", s.Caption)
        Assert.Equal(2, applied.Count)

        ' A language that was never loaded is refused through the returned Exception rather than a
        ' throw, and the current language stays en-GB.
        Dim refused As Exception = Lingu.ChangeLanguage(New LinguLanguage("zz", "Never loaded"))
        Assert.Contains("Language not available", refused.Message)
        Assert.Same([Const].LanguageEnGb, Lingu.GetCurrentLanguage())
    End Sub

    <Fact>
    Public Sub FormTranslatedByControlNames()
        ' The manager is shared by the whole process, so the inclusion list is copied here and
        ' restored in Finally.
        Dim previous As New List(Of Type)(Lingu.ContainerControlInclusions)
        Dim x2 As New LinguLanguage("x2", "Test two"), key As Long
        Using f As New SampleForm
            Try
                ' Only these control types are translated, which is why the CheckBox keeps its
                ' text.
                Lingu.ContainerControlInclusions = {GetType(Label), GetType(Button), GetType(TextBox), GetType(DataGridView)}
                Assert.Null(Lingu.FromStream(x2, "Test", Ini(String.Join(vbLf, "[TeltatroLinguLingu.Tests.SampleForm]",
                    "lblName=Name", "btnOk=OK", "txtNote=Notiz", "dgv.colName=Spalte", "lblKeep=Lost", "chkSkip=Lost"))))
                ' Nothing for both callbacks means no one is told about the switch.
                Lingu.Register(key, f, Nothing, Nothing)
                Assert.Null(Lingu.ChangeLanguage(x2))
                Assert.Equal({"Name", "OK", "Notiz", "Spalte", "keep", "skip"},
                             {f.lblName.Text, f.btnOk.Text, f.txtNote.Text, f.dgv.Columns(0).HeaderText, f.lblKeep.Text, f.chkSkip.Text})
            Finally
                ' Undoing the registration and the inclusions keeps later tests in the "Lingu"
                ' collection unaffected.
                Lingu.Unregister(key)
                Lingu.ContainerControlInclusions = previous
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CsvSerializerSetLaterLoadsAndApplies()
        Lingu.GetCurrentLanguage() ' the manager and its built-in texts exist before the switch
        Dim previous As ILinguSerializer = Lingu.Serializer
        Dim x4 As New LinguLanguage("x4", "Test four"), s As New Sample, key As Long
        Try
            ' The CSV format starts with a "Key;Value" header, and each key is the full type name
            ' plus the member name.
            Lingu.Serializer = New LinguCsvSerializer
            Assert.Null(Lingu.FromStream(x4, "Test", Ini("Key;Value" & vbLf & "TeltatroLinguLingu.Tests.Sample.Title;Titel")))
            Lingu.Register(key, s, Nothing, Nothing)
            Assert.Null(Lingu.ChangeLanguage(x4))
            Assert.Equal("Titel", s.Title)
        Finally
            Lingu.Unregister(key)
            ' The serializer is process-wide, so the previous one is put back.
            Lingu.Serializer = previous
        End Try
    End Sub

    <Theory>
    <InlineData(0, "Ja", "Unwahr", "2 km", "5 1/100s")>
    <InlineData(1, "Yes", "False", "2 km", "5 1/100s")>
    <InlineData(2, "Да", "Ложь", "2 км", "5 1/100с")>
    Public Sub BuiltInTextsFromResources(Index As Integer, Yes As String, [False] As String, Km As String, Cs As String)
        ' Index 0, 1 and 2 select de-DE, en-GB and ru-RU from the array below.
        Dim c As CommonTexts = CommonTexts.Instance, u As UnitTexts = UnitTexts.Instance
        ' IgnoreDefaultValues True: any key the resources lack is reported.
        Assert.Null(Lingu.ChangeLanguage({[Const].LanguageDeDe, [Const].LanguageEnGb, [Const].LanguageRuRu}(Index), True))
        ' Unit texts are format strings, so formatting Kilometers with 2 gives "2 km" in English
        ' and "2 км" in Russian.
        Assert.Equal({Yes, [False], Km, Cs}, {c.Yes, c.False, String.Format(u.Kilometers, 2), String.Format(u.Centiseconds, 5)})
    End Sub

    <Fact>
    Public Sub ScannerListsAndMatchesKeys()
        Dim found As IDictionary(Of String, ILinguString) = New Dictionary(Of String, ILinguString)
        ' Group "G" is stamped on every found string, and Button is the only control type
        ' included, so btnOk is listed and lblName is not.
        Assert.Null(TranslatableScanner.ScanAssembly(GetType(Sample).Assembly, "G", found, {GetType(Button)}))
        Assert.Equal("Default title", found("TeltatroLinguLingu.Tests.Sample.Title").Value)
        Assert.Equal("G", found("TeltatroLinguLingu.Tests.Sample.Caption").Group)
        Assert.True(found.ContainsKey("TeltatroLinguLingu.Tests.SampleForm.btnOk"))
        Assert.False(found.ContainsKey("TeltatroLinguLingu.Tests.SampleForm.lblName"))

        ' Keys b and d are in both dictionaries, a only in the first and c only in the second; b
        ' differs only by case and d by value.
        Dim a As LinguDictionary = Dict("a", "1", "b", "Same", "d", "x"), b As LinguDictionary = Dict("b", "same", "c", "3", "d", "y")
        Dim m As IDictionary(Of String, ILinguString) = Nothing, u As IDictionary(Of String, ILinguString) = Nothing
        ' m receives the shared keys b and d, and u receives the keys found on only one side, a
        ' and c.
        Assert.Null(MatchDictionaryByKey(a, b, m, u))
        Assert.Equal({"b", "d"}, m.Keys)
        Assert.Equal({"a", "c"}, u.Keys)
        ' With False, u keeps only keys of the first dictionary absent from the second, here a.
        Assert.Null(MatchDictionaryByKey(a, b, m, u, False))
        Assert.Equal({"a"}, u.Keys)
        ' With True, "Same" and "same" count as matching, so b goes to m, while d, whose values x
        ' and y differ, goes to u.
        Assert.Null(MatchDictionaryValueByKey(a, b, True, m, u))
        Assert.Equal({"a", "b"}, m.Keys)
        Assert.Equal({"d"}, u.Keys)
        ' A null dictionary returns an ArgumentNullException and resets the output m to Nothing.
        Assert.IsType(Of ArgumentNullException)(MatchDictionaryByKey(Nothing, b, m, u))
        Assert.Null(m)

        Assert.Equal("b77a5c561934e089", ExtractPublicKeyTokenByAssemblyFullName(GetType(Form).Assembly.FullName))
        ' A token of "null" yields Nothing rather than the text "null".
        Assert.Null(ExtractPublicKeyTokenByAssemblyFullName("Any, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null"))
        ' The resolver takes a loaded assembly of the requested name and token, whatever its version.
        Dim resolve = Function(Name As String) GetType(TranslatableScanner).GetMethod("OnResolve", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Nothing, New ResolveEventArgs(Name)})
        Assert.Same(GetType(Form).Assembly, resolve("System.Windows.Forms, Version=1.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"))
        Assert.Null(resolve("Other, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"))
        Assert.Null(resolve("Any, Version=1.0.0.0, Culture=neutral, PublicKeyToken=null"))

        Dim suspects As IList(Of LinguLanguage) = Nothing
        ' The report compares de-DE keys against en-GB, and en-GB ends up in the suspects list.
        Dim report As String = TestAssemblyFull([Const].LanguageDeDe, ".", GetType(Sample).Assembly, True, suspects)
        Assert.Contains("Language Key Compare: de-DE vs en-GB", report)
        Assert.Contains("Total Problems:", report)
        Assert.Contains(suspects, Function(l) l.Mnemonic = "en-GB")
    End Sub

End Class

''' <summary>Serializers and exceptions, each on its own instances.</summary>
Public Class LinguSerializerTests

    <Theory>
    <InlineData(GetType(LinguIniSerializer))>
    <InlineData(GetType(LinguCsvSerializer))>
    Public Sub SerializerRoundTripDuplicatesAndGroups(SerializerType As Type)
        ' Each run builds its own serializer and language, so this class needs no shared manager
        ' or collection.
        Dim ser As ILinguSerializer = CType(Activator.CreateInstance(SerializerType), ILinguSerializer)
        Dim lang As New LinguLanguage("t3", "Test three")
        ' load writes the dictionary to a fresh stream, rewinds it, and reads it back into lang
        ' under the given group and overwrite flag.
        Dim load = Function(d As LinguDictionary, group As String, overwrite As Boolean) As Exception
                       Dim ms As New MemoryStream
                       Assert.Null(ser.ToStream(lang, d, ms))
                       ms.Position = 0
                       Return ser.FromStream(lang, group, ms, overwrite)
                   End Function
        ' The values hold a CRLF, ";" and "=", which are the separators of the two formats, and
        ' they must survive the round trip.
        Assert.Null(load(Dict("Sec.A", "line 1" & vbCrLf & "line 2", "Sec.B", "x;y=z"), "G1", False))
        Assert.Single(ser.Languages) ' links lang.Strings to the loaded texts
        Assert.Equal({"line 1" & vbCrLf & "line 2", "x;y=z"}, lang.Strings.Values.Select(Function(s) s.Value))

        ' Without overwrite, a repeated key returns an Exception naming it, and the earlier value
        ' is kept.
        Assert.Contains("Duplicate key Sec.A", load(Dict("Sec.A", "other"), "G2", False).Message)
        Assert.Equal("line 1" & vbCrLf & "line 2", lang.Strings("Sec.A").Value)
        ' With overwrite, the value is replaced and the key moves to group G2, as the grouping
        ' below shows.
        Assert.Null(load(Dict("Sec.A", "other"), "G2", True))
        Assert.Equal("other", lang.Strings("Sec.A").Value)

        Dim groups As IDictionary(Of String, LinguDictionary) = Nothing
        Assert.Null(ser.GetGroupedStringsByLanguage(lang, groups))
        Assert.Equal({"Sec.B"}, groups("G1").Keys)
        Assert.Equal({"Sec.A"}, groups("G2").Keys)
    End Sub

    <Fact>
    Public Sub MultiExceptionCountsItsExceptions()
        ' ToString numbers each inner exception as position/count, so two inner exceptions show
        ' "1/2" and "2/2".
        Dim text As String = New MultiException({New Exception("first"), New Exception("second")}).ToString()
        Assert.Contains("InnerException 1/2: System.Exception: first", text)
        Assert.Contains("InnerException 2/2: System.Exception: second", text)
    End Sub

End Class
