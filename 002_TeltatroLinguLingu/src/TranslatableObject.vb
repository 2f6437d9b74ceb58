' Translates a plain object by reflection. Each instance field and property with a
' TranslatableAttribute and no NotTranslatableAttribute gets a string looked up under a key built
' from the object's runtime type name. The instance method forwards to the shared ApplyLanguage
' with the instance and type name captured at construction. Each member fails on its own: its
' error is recorded while the rest continue. All errors come back as one returned value.
Imports Teltatro.Lingu.Lingu.Attributes

<CLSCompliant(True)>
Friend Class TranslatableObject
    Inherits TranslatableBase

    Public Sub New(ByVal Key As Long,
                   ByVal Instance As Object,
                   ByVal OnLanguageAppying As Lingu.procOnLanguageApplication,
                   ByVal OnLanguageChanged As Lingu.procOnLanguageApplication,
                   ByVal Priority As Long
                  )
        MyBase.New(Key, OnLanguageAppying, OnLanguageChanged, Priority)
        Me.Instance = Instance
        ' The runtime type's full name is read once here and prefixes every key. Instance must not
        ' be Nothing, which LinguManager.Register checks before creating this.
        Me.RootNamespacePath = Me.Instance.GetType.ToString
    End Sub

    Friend Overrides Function ApplyLanguage(
                                            ByVal LanguageStringByKey As IDictionary(Of String, String), _
                                            ByVal IgnoreDefaultValues As Boolean
                                           ) As Exception
        Return ApplyLanguage(Me.Instance, Me.RootNamespacePath, LanguageStringByKey, IgnoreDefaultValues)
    End Function

    ''' <summary>
    ''' Works on any object and prefix passed in. A Nothing Instance or table yields an
    ''' ArgumentNullException and nothing is set.
    ''' </summary>
    Public Shared Overloads Function ApplyLanguage(ByVal Instance As Object, _
                                         ByVal RootNamespacePath As String, _
                                         ByVal LanguageStringByKey As IDictionary(Of String, String), _
                                         ByVal IgnoreDefaultValues As Boolean
                                        ) As Exception

        Dim Result As New List(Of Exception)

        If Instance Is Nothing Then
            Result.Add(New ArgumentNullException("Instance"))
        ElseIf LanguageStringByKey Is Nothing Then
            Result.Add(New ArgumentNullException("LanguageStringByKey"))
        Else
            Try

                Dim DefaultValue As String = Nothing
                Dim Type As Type = Instance.GetType
                ' Inherited public and protected fields are returned, but private fields declared
                ' in base classes are not.
                Dim TypeFields() As Reflection.FieldInfo = Type.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic) 'This doesn't get public sub classes
                For Each TypeField As System.Reflection.FieldInfo In TypeFields

                    Dim Attributes() As Object = TypeField.GetCustomAttributes(LinguAttribute.Type, True)
                    Dim DoTranslate As Boolean = True
                    Dim TranslatableAttribute As TranslatableAttribute = Nothing

                    ' A NotTranslatableAttribute anywhere in the list overrides any
                    ' TranslatableAttribute. Among several TranslatableAttributes, the first one
                    ' found is used.
                    For Each Attribute As Object In Attributes
                        If TypeOf Attribute Is NotTranslatableAttribute Then
                            DoTranslate = False
                            Exit For
                        End If

                        If TranslatableAttribute Is Nothing Then TranslatableAttribute = TryCast(Attribute, TranslatableAttribute)
                    Next

                    If DoTranslate AndAlso (TranslatableAttribute IsNot Nothing) Then
                        Dim Key As String
                        ' With runtime type Demo.MainForm and field Caption, the key is
                        ' Demo.MainForm.Caption. A LanguageKey of Title on the attribute gives
                        ' Demo.MainForm.Title instead.
                        If String.IsNullOrEmpty(TranslatableAttribute.LanguageKey) Then
                            Key = String.Format("{0}.{1}", RootNamespacePath, TypeField.Name)
                        Else
                            Key = String.Format("{0}.{1}", RootNamespacePath, TranslatableAttribute.LanguageKey)
                        End If
                        Try
                            ' A found string wins, and otherwise DefaultText is used. With
                            ' IgnoreDefaultValues, the member gets a visible placeholder such as
                            ' <DEMO.MAINFORM.CAPTION>, and an error is recorded.
                            If LanguageStringByKey.TryGetValue(Key, DefaultValue) Then
                                TypeField.SetValue(Instance, DefaultValue)
                            ElseIf Not IgnoreDefaultValues Then
                                TypeField.SetValue(Instance, TranslatableAttribute.DefaultText)
                            Else
                                TypeField.SetValue(Instance, String.Format("<{0}>", Key.ToUpper))
                                Result.Add(New Exception(String.Format("No language string for: {0}", Key)))
                            End If
                        Catch ex As Exception
                            ' SetValue throws when the member's type cannot take a String. Only
                            ' that member is skipped and the scan continues.
                            Result.Add(ex)
                        End Try
                    End If
                Next
                ' Properties follow the same rules as fields. One with no set accessor makes
                ' SetValue throw, and that is recorded the same way.
                Dim TypeProperties() As Reflection.PropertyInfo = Type.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                For Each TypeProperty As System.Reflection.PropertyInfo In TypeProperties
                    Dim Attributes() As Object = TypeProperty.GetCustomAttributes(LinguAttribute.Type, True)
                    Dim DoTranslate As Boolean = True
                    Dim TranslatableAttribute As TranslatableAttribute = Nothing

                    For Each Attribute As Object In Attributes
                        If TypeOf Attribute Is NotTranslatableAttribute Then
                            DoTranslate = False
                            Exit For
                        End If

                        If TranslatableAttribute Is Nothing Then TranslatableAttribute = TryCast(Attribute, TranslatableAttribute)
                    Next

                    If DoTranslate AndAlso (TranslatableAttribute IsNot Nothing) Then
                        Dim Key As String
                        If String.IsNullOrEmpty(TranslatableAttribute.LanguageKey) Then
                            Key = String.Format("{0}.{1}", RootNamespacePath, TypeProperty.Name)
                        Else
                            Key = String.Format("{0}.{1}", RootNamespacePath, TranslatableAttribute.LanguageKey)
                        End If
                        Try
                            If LanguageStringByKey.TryGetValue(Key, DefaultValue) Then
                                TypeProperty.SetValue(Instance, DefaultValue, Nothing)
                            ElseIf Not IgnoreDefaultValues Then
                                TypeProperty.SetValue(Instance, TranslatableAttribute.DefaultText, Nothing)
                            Else
                                TypeProperty.SetValue(Instance, String.Format("<{0}>", Key.ToUpper), Nothing)
                                Result.Add(New Exception(String.Format("No language string for: {0}", Key)))
                            End If
                        Catch ex As Exception
                            Result.Add(ex)
                        End Try
                    End If
                Next
            Catch ex As Exception
                ' Reached for errors outside the per-member Try, such as reading attributes.
                ' Members not yet visited are left unchanged.
                Result.Add(ex)
            End Try
        End If

        Select Case Result.Count
            Case 0
                Return Nothing
            Case 1
                Return Result.Item(0)
            Case Else
                Return New MultiException(Result)
        End Select
    End Function

#Region "Fields"
    Private ReadOnly Instance As Object
    Private ReadOnly RootNamespacePath As String
#End Region
End Class
