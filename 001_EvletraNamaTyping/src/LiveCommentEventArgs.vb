''' <summary><see cref="NicoLiveCommentService.LiveCommentReceived" /> のデータです。</summary>
Public Class LiveCommentEventArgs
    Inherits EventArgs

    Public Sub New(ByVal comment As LiveComment)
        Me.Comment = comment
    End Sub

    ''' <summary>
    ''' A read-only auto property, so only the constructor can set the comment.
    ''' </summary>
    Public ReadOnly Property Comment As LiveComment
End Class
