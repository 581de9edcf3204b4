' Event argument types for live streaming: one carries a received comment, and four report the
' outcome of asynchronous operations. The four completion types build on AsyncCompletedEventArgs,
' passing error, cancellation and user state to it and keeping their own result in a private
' field. Each result getter calls RaiseExceptionIfNecessary first, so reading a result after a
' failure or cancellation throws instead of returning the stored value.
Namespace LiveStreaming

    Public Class BroadcastCommentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private _Success As Boolean

        Public ReadOnly Property Success As Boolean
            Get
                ' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when
                ' an error was passed, otherwise an InvalidOperationException when Cancelled is
                ' True; Success is readable only after a clean completion.
                RaiseExceptionIfNecessary()
                Return _Success
            End Get
        End Property

        Public Sub New(ByVal success As Boolean,
                       ByVal [error] As System.Exception,
                       ByVal cancelled As Boolean,
                       ByVal userState As Object)
            MyBase.New([error], cancelled, userState)

            _Success = success
        End Sub

    End Class

    Public Class CommentReceivedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' CommentReceivedEventArgs has no error state, so Comment is returned directly and is
        ''' Nothing if it was constructed with Nothing.
        ''' </summary>
        Private _CommentMessage As LiveCommentMessage

        Public ReadOnly Property Comment As LiveCommentMessage
            Get
                Return _CommentMessage
            End Get
        End Property

        Public Sub New(ByVal comment As LiveCommentMessage)
            _CommentMessage = comment
        End Sub

    End Class

    Public Class GetPastCommentsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private _Comments As IList(Of LiveCommentMessage)

        Public ReadOnly Property Comments As IList(Of LiveCommentMessage)
            Get
                RaiseExceptionIfNecessary()
                ' The list reference is returned as it was passed in, so handlers see the
                ' producer's list, not a copy.
                Return _Comments
            End Get
        End Property

        Public Sub New(ByVal comments As IList(Of LiveCommentMessage),
                       ByVal [error] As System.Exception,
                       ByVal cancelled As Boolean,
                       ByVal userState As Object)
            MyBase.New([error], cancelled, userState)

            _Comments = comments
        End Sub

    End Class

    Public Class GetPlayerStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private _PlayerStatus As PlayerStatus

        Public ReadOnly Property PlayerStatus As PlayerStatus
            Get
                RaiseExceptionIfNecessary()
                Return _PlayerStatus
            End Get
        End Property

        Public Sub New(ByVal playerStatus As PlayerStatus,
                       ByVal [error] As System.Exception,
                       ByVal cancelled As Boolean,
                       ByVal userState As Object)
            MyBase.New([error], cancelled, userState)

            _PlayerStatus = playerStatus
        End Sub

    End Class

    Public Class GetPublishStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private _PublishStatus As PublishStatus

        Public ReadOnly Property PublishStatus As PublishStatus
            Get
                RaiseExceptionIfNecessary()
                Return _PublishStatus
            End Get
        End Property

        Public Sub New(ByVal publishStatus As PublishStatus,
                       ByVal [error] As System.Exception,
                       ByVal cancelled As Boolean,
                       ByVal userState As Object)
            MyBase.New([error], cancelled, userState)

            _PublishStatus = publishStatus
        End Sub

    End Class

End Namespace
