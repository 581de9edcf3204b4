' Completion data for an asynchronous fetch of past comments. The list is kept exactly as passed
' and is readable only through Comments, which first checks the error and cancellation state held
' by the base class.
Imports System.ComponentModel

Namespace LiveStreaming

  ''' <summary>
  ''' <see cref="Broadcaster.GetPastCommentsAsync(Integer)"/>の完了イベントに関連付けられたデータを提供します。
  ''' </summary>
  Public Class GetPastCommentsCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private _Comments As IList(Of LiveCommentMessage)
    ''' <summary>
    ''' 取得を試みたコメントの一覧を取得します。
    ''' </summary>
    ''' <returns>取得したコメントが入ったリスト</returns>
    Public ReadOnly Property Comments() As IList(Of LiveCommentMessage)
      Get
        ' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when one was
        ' set, or InvalidOperationException when the operation was cancelled. The list is
        ' therefore reachable only after a successful completion.
        Me.RaiseExceptionIfNecessary()
        Return Me._Comments
      End Get
    End Property

    ''' <summary>
    ''' 新しい<see cref="GetPastCommentsCompletedEventArgs"/>インスタンスを初期化します。
    ''' </summary>
    ''' <param name="comments">取得を試みたコメントの一覧</param>
    ''' <param name="error">発生したエラー。エラーが発生しなかった場合、Nothing。</param>
    ''' <param name="cancelled">処理がキャンセルされる場合、true。</param>
    ''' <param name="userState">処理の呼び出し元を識別するオブジェクト。</param>
    Public Sub New(ByVal comments As IList(Of LiveCommentMessage), ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New([error], cancelled, userState)

      Me._Comments = comments
    End Sub
  End Class
End Namespace
