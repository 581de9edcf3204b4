Imports System.ComponentModel

Namespace LiveStreaming

  ''' <summary>
  ''' <see cref="Broadcaster.BroadcastCommentAsync"/>の完了イベントに関連付けられたデータを提供します。
  ''' </summary>
  Public Class BroadcastCommentCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    ''' <summary>
    ''' コメントの成功、失敗。trueなら成功。
    ''' </summary>
    Private _Success As Boolean

    ''' <summary>
    ''' コメントの成功、失敗。trueなら成功。
    ''' </summary>
    Public ReadOnly Property Success() As Boolean
      Get
        ' Throws TargetInvocationException wrapping Error when the operation failed, or
        ' InvalidOperationException when it was cancelled, so Success can be read only for
        ' completed operations.
        RaiseExceptionIfNecessary()
        Return Me._Success
      End Get
    End Property

    ''' <summary>
    ''' 新しい<see cref="BroadcastCommentCompletedEventArgs"/>インスタンスを初期化します。
    ''' </summary>
    ''' <param name="success">コメントが成功したか否かの値。成功ならtrue。</param>
    ''' <param name="error">発生したエラー。エラーが発生しなかった場合、Nothing。</param>
    ''' <param name="cancelled">処理がキャンセルされる場合、true。</param>
    ''' <param name="userState">処理の呼び出し元を識別するオブジェクト。</param>
    Public Sub New(ByVal success As Boolean, ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New([error], cancelled, userState)

      ' Stored as given; it has meaning only when error is Nothing and cancelled is false.
      Me._Success = success
    End Sub
  End Class
End Namespace
