Imports System.Reflection
Imports System.Windows.Forms
Imports Teltatro.Lingu.Lingu.Attributes

''' <summary>Represents a translatable container control (Form, UserControl, TabPage, GroupBox, Panel).</summary>
<CLSCompliant(True)>
Friend Class TranslatableContainerControl : Inherits TranslatableBase


    ''' <summary>The instance.</summary>
    Private ReadOnly Instance As ContainerControl

    ''' <summary>The root element namespace path.</summary>
    Private ReadOnly RootNamespacePath As String


    ''' <summary>Creates a new instance of a translatable container control.</summary>
    ''' <param name="Key">The container key. (It is recommend to use the reference "myobject".GetHashCode as key parameter, in case of undispose.)</param>
    ''' <param name="Instance">The container to translate.</param>
    ''' <param name="OnLanguageAppying">The action applied before the language was changed.</param>
    ''' <param name="OnLanguageChanged">The action applied after the language was changed.</param>
    ''' <param name="Priority">The container application priority.</param>
    Public Sub New(Key As Long, Instance As ContainerControl, OnLanguageAppying As Lingu.procOnLanguageApplication, OnLanguageChanged As Lingu.procOnLanguageApplication, Priority As Long)
        MyBase.New(Key, OnLanguageAppying, OnLanguageChanged, Priority)
        Me.Instance = Instance
        ' Keys of all nested controls use this root type name, e.g. "MyApp.MainForm.btnOk", not
        ' their parent's name, so control names must be unique within the root.
        Me.RootNamespacePath = Me.Instance.GetType.ToString
    End Sub

    ''' <summary>Applies a new language.</summary>
    ''' <param name="LanguageStringByKey">The language strings.</param>
    ''' <param name="IgnoreDefaultValues">Don't apply default texts.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    ''' <remarks>DO NOT CALL ME MANUALLY!!!</remarks>
    Friend Overrides Function ApplyLanguage(LanguageStringByKey As IDictionary(Of String, String), IgnoreDefaultValues As Boolean) As Exception

        Dim Errors As New List(Of Exception)
        ' Byte.MaxValue (255) is the starting recursion budget for nested containers.
        Dim Result As Exception = TranslatableContainerControl.ApplyLanguage(Me.Instance, Me.Instance, RootNamespacePath, LanguageStringByKey, IgnoreDefaultValues, Byte.MaxValue)
        If Result IsNot Nothing Then Errors.Add(Result)

        'Eigenen Kram übersetzen...
        Result = TranslatableObject.ApplyLanguage(Me.Instance, RootNamespacePath, LanguageStringByKey, IgnoreDefaultValues)
        If Result IsNot Nothing Then Errors.Add(Result)

        'Ergebnis aufbereiten...
        Select Case Errors.Count

            Case 0
                Return Nothing

            Case 1
                Return Errors(0)

            Case Else
                Return New MultiException(Errors)

        End Select

    End Function

    ''' <summary>Applies a new language.</summary>
    ''' <param name="Root">The Root Container control.</param>
    ''' <param name="Container">The container control.</param>
    ''' <param name="RootNamespacePath">The root namespace path.</param>
    ''' <param name="LanguageStringByKey">The language strings.</param>
    ''' <param name="IgnoreDefaultValues">Don't apply default texts.</param>
    ''' <param name="TimeToLive">The nesting level depth.</param>
    ''' <returns>System.Exception if faulted; otherwise Nothing.</returns>
    ''' <remarks>DO NOT CALL ME MANUALLY!!!</remarks>
    Friend Shared Overloads Function ApplyLanguage(Root As Control, Container As Control, RootNamespacePath As String, LanguageStringByKey As IDictionary(Of String, String), IgnoreDefaultValues As Boolean, TimeToLive As Integer) As Exception

        Dim Result, ChildResult As Exception
        Dim Errors As New List(Of Exception)
        Dim Child As Control
        Dim Key As String
        Dim Translation As String = Nothing
        Dim Translate As Boolean
        Dim TranslateChildren As Boolean
        Dim IsIncluded As Boolean
        Dim Inclusions As IList(Of Type)
        Dim Exclusion As NotTranslatableAttribute

        Try

            ' Layout is suspended while texts change; the Finally resumes it even after an error.
            Container.SuspendLayout()

            ' Nothing means every control type is translated; otherwise only types in the list
            ' exactly, not their subclasses.
            Inclusions = Lingu.ContainerControlInclusions

            For i As Integer = 0 To Container.Controls.Count - 1

                Child = Container.Controls(i)
                IsIncluded = True
                Translate = True
                TranslateChildren = True

                If Inclusions IsNot Nothing AndAlso Not Lingu.ContainerControlInclusions.Contains(Child.GetType) Then
                    IsIncluded = False
                End If

                If IsIncluded Then

                    ' A NotTranslatable attribute on the control's class excludes it; its
                    ' TranslateChildren decides whether children are still visited.
                    For Each Attribute As Object In Child.GetType.GetCustomAttributes(LinguAttribute.Type, True)
                        Exclusion = TryCast(Attribute, NotTranslatableAttribute)
                        If Exclusion IsNot Nothing Then
                            Translate = False
                            TranslateChildren = Exclusion.TranslateChildren
                            Exit For
                        End If
                    Next

                    If Translate Then
                        ' A NotTranslatable field on the root can still exclude the control and
                        ' override TranslateChildren.
                        Translate = IsTranslatableByRoot(Root, Child, TranslateChildren)
                    End If

                    If Translate Then

                        'Unique Key erzeugen...
                        Key = String.Format("{0}.{1}", RootNamespacePath, Child.Name)

                        'Bestimmte Behandlung nach Controltyp...
                        Select Case True

                            Case TypeOf Child Is DataGridView

                                Dim Grid As DataGridView = DirectCast(Child, DataGridView)
                                Dim col As DataGridViewColumn

                                For j As Integer = 0 To Grid.Columns.Count - 1

                                    col = Grid.Columns(j)

                                    ' The grid's own Text is left alone; each column header uses
                                    ' key "Root.grid.column", e.g. "MyApp.MainForm.dgv.colName".
                                    If LanguageStringByKey.TryGetValue(Key & "." & col.Name, Translation) Then
                                        col.HeaderText = Translation
                                    Else
                                        Errors.Add(New Exception(String.Format("No language string for: {0}", Key & "." & col.Name)))
                                    End If

                                Next

                            ' A missing key is reported, the control keeps its current text and
                            ' the loop goes on.
                            Case Else

                                'String anwenden...
                                If LanguageStringByKey.TryGetValue(Key, Translation) Then
                                    'Matching language string found...
                                    Child.Text = Translation
                                Else
                                    'No language string...
                                    Errors.Add(New Exception(String.Format("No language string for: {0}", Key)))
                                End If

                        End Select

                    End If

                Else
                    ' Types left out by the inclusion list are not translated themselves, but
                    ' their children are still visited unless a root field says otherwise.
                    Translate = IsTranslatableByRoot(Root, Child, TranslateChildren)
                End If

                If Translate OrElse TranslateChildren Then

                    If TimeToLive > 0 Then
                        ' Each child gets the budget less one, so siblings do not share it, and
                        ' recursion stops once it reaches 0.
                        ChildResult = TranslatableContainerControl.ApplyLanguage(Root, Child, RootNamespacePath, LanguageStringByKey, IgnoreDefaultValues, TimeToLive - 1)
                        If ChildResult IsNot Nothing Then Errors.Add(ChildResult)
                    End If

                End If

            Next

        Catch ex As Exception
            ' An exception ends the walk of this container's remaining controls; it is collected,
            ' not thrown.
            Errors.Add(ex)
        Finally
            Try
                Container.ResumeLayout()
            Catch
                'Ignorieren, ist mitunter Graphic.FromHwnd...
            End Try
        End Try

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

    ''' <summary>Checks against Root for Translatability.</summary>
    ''' <param name="Root">The Root Control.</param>
    ''' <param name="Control">The Control.</param>
    ''' <param name="TranslateChildren">Values indicating, if childcontrols should were translated.</param>
    ''' <returns>True/False.</returns>
    Private Shared Function IsTranslatableByRoot(Root As Control, Control As Control, ByRef TranslateChildren As Boolean) As Boolean

        'Vom Root zurückweisen lassen...
        For Each Field As FieldInfo In Root.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)

            ' Matches a field named like the control or with a leading underscore, the backing
            ' field VB creates for WithEvents variables. GetFields does not return private fields
            ' declared in base classes.
            If (Field.Name.StartsWith("_") AndAlso String.Equals(Field.Name.Substring(1), Control.Name)) _
                OrElse String.Equals(Field.Name, Control.Name) Then 'Entsprechendes FeldAttribut herausziehen...

                For Each Attribute As Object In Field.GetCustomAttributes(LinguAttribute.Type, True)

                    Dim Exclusion As NotTranslatableAttribute = TryCast(Attribute, NotTranslatableAttribute)

                    If Exclusion IsNot Nothing Then
                        TranslateChildren = Exclusion.TranslateChildren
                        ' The first NotTranslatable attribute decides; without one the result is
                        ' True and TranslateChildren keeps its value.
                        Return False
                    End If

                Next

            End If

        Next

        Return True

    End Function

End Class
