Imports System.Text
''' <summary>
''' A OneException is a single Exception.
''' </summary>
Public Class OneException
    Inherits Exception

    ''' <summary>
    ''' The default Constructor does nothing special.
    ''' </summary>
    Public Sub New()
        ' nothing to do
    End Sub

    ''' <summary>
    ''' The Constructor with a Message.
    ''' </summary>
    ''' <param name="Message">The Message to show on error.</param>
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class

''' <summary>
''' A MultiException holds a list of many Exceptions and gives access to it.
''' </summary>
Public Class MultiException
    Inherits OneException

    ''' <summary>
    ''' Internal List of Exceptions.
    ''' </summary>
    Private ReadOnly m_InnerException As List(Of Exception)

    ''' <summary>
    ''' Build the Class with a List of Exceptions.
    ''' </summary>
    ''' <param name="Exceptions">The Exceptions to put in.</param>
    Public Sub New(ByVal Exceptions As IEnumerable(Of Exception))
        MyBase.New()

        If Exceptions IsNot Nothing Then
            ' The sequence is copied, so later changes to it do not show here. A Nothing
            ' argument leaves the list Nothing, not empty.
            m_InnerException = New List(Of Exception)(Exceptions)
        End If

    End Sub

    ''' <summary>
    ''' Build the Class with a List of Exceptions.
    ''' </summary>
    ''' <param name="Message">The Message for all Exceptions</param>
    ''' <param name="Exceptions">The Exceptions to put in.</param>
    Public Sub New(ByVal Message As String, ByVal Exceptions As IEnumerable(Of Exception))
        MyBase.New(Message)

        If Exceptions IsNot Nothing Then
            m_InnerException = New List(Of Exception)(Exceptions)
        End If

    End Sub

    ''' <summary>
    ''' Build a String with all Exceptions inside.
    ''' </summary>
    ''' <returns>String with Exceptions.</returns>
    Public Overrides Function ToString() As String
        ' This override lists only the inner exceptions; the Message and stack trace of this
        ' exception itself are not part of the text.
        Dim Result As New StringBuilder
        If Me.m_InnerException IsNot Nothing Then
            With Me.m_InnerException
                ' index is the last position, so index + 1 is the count: three exceptions
                ' print 1/3, 2/3 and 3/3. An empty list prints nothing.
                Dim index As Integer = .Count - 1

                For i As Integer = 0 To index
                    Result.AppendLine( _
                        String.Format("InnerException {0}/{1}: {2}", _
                        i + 1, index + 1, .Item(i).ToString))
                Next
            End With
        Else
            ' Tells a list given as Nothing apart from an empty one, which yields an empty
            ' string.
            Result.AppendLine("Nothing")
        End If

        Return Result.ToString

    End Function

    ''' <summary>
    ''' List of all Exceptions available.
    ''' </summary>
    ''' <value>The List of Exceptions.</value>
    ''' <returns>The List of Exceptions.</returns>
    Public ReadOnly Property Exceptions As System.Collections.ObjectModel.ReadOnlyCollection(Of Exception)
        Get
            Dim Result As System.Collections.ObjectModel.ReadOnlyCollection(Of Exception) = Nothing

            If Me.m_InnerException IsNot Nothing Then
                ' A read-only view over the private list; Nothing when the constructor got
                ' Nothing.
                Result = Me.m_InnerException.AsReadOnly
            End If

            Return Result
        End Get
    End Property

End Class
