''' <summary>
''' Exposes the library's entry points as a module that lazily creates one LinguManager and one
''' ILinguSerializer, and holds them for later calls. The serializer defaults to LinguIniSerializer.
''' Registration, unregistration and the current language go to the manager. Loading, saving,
''' listing languages and the public ChangeLanguage go to the serializer. The Friend ChangeLanguage
''' overload pushes a ready string table into the manager, raising OnChangeAppying before and
''' OnChangeApplied after. Methods that return an Exception report failure that way, with Nothing
''' meaning success.
''' </summary>
<CLSCompliant(True)>
Public Module Lingu


#Region "Constants"
    ''' <summary>
    ''' Serves as the default for every IgnoreDefaultValues parameter here. True would instead set a
    ''' placeholder of the form &lt;KEY&gt; and report an error for each missing key.
    ''' </summary>
    Public Const DefaultIgnoreDefaultValues As Boolean = false
#End Region
#Region "Delegates"
    Public Delegate Sub procOnLanguageApplication(ByVal Language As LinguLanguage)
    Public Delegate Sub procOnChangeApplication()
#End Region
#Region "LinguManager"
    ''' <summary>
    ''' Created on first use by GetManager and not replaced afterwards by any code in this module.
    ''' </summary>
    Private Manager As LinguManager
    Private ReadOnly LockObject As String = GetType(Lingu).ToString
#End Region
#Region "Events"
    ''' <summary>
    ''' These are plain delegate fields rather than events, so assigning one replaces the previous
    ''' handler. They run only through the Friend ChangeLanguage overload.
    ''' </summary>
    Public OnChangeAppying As procOnChangeApplication
    Public OnChangeApplied As procOnChangeApplication
#End Region

    ''' <summary>
    ''' Key is ByRef so the caller receives the manager's new key, which it later passes to
    ''' Unregister. A Nothing Instance leaves Key untouched and returns an ArgumentNullException.
    ''' </summary>
    Public Function Register(
                            ByRef Key As Long, _
                            ByVal Instance As Object, _
                            ByVal OnLanguageAppying As procOnLanguageApplication, _
                            ByVal OnLanguageApplied As procOnLanguageApplication, _
                            Optional ByVal Priority As Long = 1000 _
                            ) As Exception
        ' Passes DefaultIgnoreDefaultValues, so a member whose key is missing shows its default
        ' text. Before any language is loaded, this holds for every translatable member.
        Return GetManager().Register(Key, Instance, OnLanguageAppying, OnLanguageApplied, DefaultIgnoreDefaultValues, Priority)
    End Function
    Public Function Unregister(ByVal Key As Long) As Exception
        Return GetManager().Unregister(Key)
    End Function
    Public Function ChangeLanguage(ByVal Language As LinguLanguage, Optional ByVal IgnoreDefaultValues As Boolean = DefaultIgnoreDefaultValues) As Exception
        Return GetLoader().ChangeLanguage(Language, IgnoreDefaultValues)
    End Function
    ''' <summary>
    ''' The handlers are not wrapped in Try. If OnChangeAppying throws, the exception propagates and
    ''' the manager keeps its old strings. If OnChangeApplied throws, it propagates after the new
    ''' language is applied and Result is lost.
    ''' </summary>
    Friend Function ChangeLanguage(ByVal Language As LinguLanguage, ByVal LanguageStringByKey As LinguDictionary, Optional ByVal IgnoreDefaultValues As Boolean = DefaultIgnoreDefaultValues) As Exception
        If (Not IsNothing(OnChangeAppying)) Then
            OnChangeAppying.Invoke()
        End If
        Dim Result As Exception = GetManager().ChangeLanguage(Language, LanguageStringByKey, IgnoreDefaultValues)
        If (Not IsNothing(OnChangeApplied)) Then
            OnChangeApplied.Invoke()
        End If
        Return Result
    End Function
    Public Function FromStream(ByVal Language As LinguLanguage, ByVal Group As String, ByVal Stream As IO.Stream, Optional ByVal OverwriteDuplicates As Boolean = False) As Exception
        Return GetLoader.FromStream(Language, Group, Stream, OverwriteDuplicates)
    End Function
    Public Function ToStream(ByVal Language As LinguLanguage, ByVal Dictionary As LinguDictionary, ByRef Stream As IO.Stream) As Exception
        Return GetLoader().ToStream(Language, Dictionary, Stream)
    End Function

    Public Function GetLanguages() As IList(Of LinguLanguage)
        Return GetLoader.Languages
    End Function
    Public Function GetGroupedStringByLanguage(ByVal Language As LinguLanguage, ByRef GroupDictionary As IDictionary(Of String, LinguDictionary)) As Exception
        Return GetLoader().GetGroupedStringsByLanguage(Language, GroupDictionary)
    End Function

    Public Function GetCurrentLanguage() As LinguLanguage
        Return GetManager().GetCurrentLanguage()
    End Function

    Public Property ContainerControlInclusions() As IList(Of Type)
        Get
            Return GetManager.ContainerControlInclusions
        End Get
        Set(value As IList(Of Type))
            GetManager.ContainerControlInclusions = value
        End Set
    End Property

    ''' <summary>
    ''' Get returns the stored serializer, which stays Nothing until GetLoader or this setter
    ''' creates one. Set hands the previous serializer's language list to the new one so known
    ''' languages carry over.
    ''' </summary>
    Public Property Serializer() As ILinguSerializer
        Get
            SyncLock LockObject
                Return Loader
            End SyncLock
        End Get
        Set(value As ILinguSerializer)
            SyncLock LockObject
                If Loader IsNot Nothing Then
                    value.Languages = Loader.Languages
                End If
                Loader = value
            End SyncLock
        End Set
    End Property
    Private Loader As ILinguSerializer
    Private Function GetManager() As LinguManager
        SyncLock LockObject
            If (Manager Is Nothing) Then
                Manager = New LinguManager()
            End If
        End SyncLock
        Return Manager
    End Function
    ''' <summary>
    ''' Falls back to LinguIniSerializer only when nothing was assigned through the Serializer
    ''' property.
    ''' </summary>
    Private Function GetLoader() As ILinguSerializer
        SyncLock LockObject
            If (Loader Is Nothing) Then
                Loader = New LinguIniSerializer
            End If
        End SyncLock
        Return Loader
    End Function
End Module
