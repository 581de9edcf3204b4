' Carries the result of an asynchronous comment post, together with the error, cancellation flag
' and user state inherited from AsyncCompletedEventArgs.
Imports System.ComponentModel

Namespace LiveStreaming

    Public Class PostCommentCompletedEventArgs : Inherits AsyncCompletedEventArgs

        ' Fields

        Private _CommentResult As LiveCommentResultMessage

        ' Properties

        Public ReadOnly Property CommentResult() As LiveCommentResultMessage

            Get

                ' The base check throws InvalidOperationException if the post was cancelled, or a
                ' TargetInvocationException wrapping Error if an error was set.
                RaiseExceptionIfNecessary()

                Return _CommentResult

            End Get

        End Property

        ' Constructors

        Public Sub New(ByVal commentResult As LiveCommentResultMessage, ByVal [error] As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)

            MyBase.New([error], cancelled, userState)

            _CommentResult = commentResult

        End Sub

    End Class

End Namespace
