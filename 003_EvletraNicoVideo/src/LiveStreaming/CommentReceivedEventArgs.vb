' Hands one received live comment to event handlers. The constructor stores the given reference as
' is, with no null check, and Comment returns it unchanged.
Namespace LiveStreaming

  ''' <summary>
  ''' コメントを受け取ったことをするイベントに関連付けられたデータを提供します。
  ''' </summary>
  Public Class CommentReceivedEventArgs
    Inherits EventArgs

    Private _CommentMessage As LiveCommentMessage

    ''' <summary>
    ''' 受信したコメントを取得します。
    ''' </summary>
    ''' <returns>受信したコメント</returns>
    Public ReadOnly Property Comment() As LiveCommentMessage
      Get
        Return _CommentMessage
      End Get
    End Property

    ''' <summary>
    ''' 新しい<see cref="CommentReceivedEventArgs"/>インスタンスを初期化します。
    ''' </summary>
    ''' <param name="comment">受信したコメント。</param>
    Public Sub New(ByVal comment As LiveCommentMessage)
      Me._CommentMessage = comment
    End Sub
  End Class
End Namespace
