' Extends AsyncCompletedEventArgs with the comment result server's reply, so a completed comment
' post reports both its outcome and its error or cancellation state.
Imports System.ComponentModel

Namespace LiveStreaming

	''' <summary>
	''' コメントの送信が完了した操作のステータスを説明します。
	''' </summary>
	Public Class PostCommentCompletedEventArgs
		Inherits AsyncCompletedEventArgs

		''' <summary>
		''' 新しいオブジェクトを初期化します。
		''' </summary>
		''' <param name="commentResult">コメントに対するコメント結果サーバーからの返信。</param>
		''' <param name="error">非同期操作中に発生した例外。例外が発生しなかった場合は、<c>null</c> 参照。</param>
		''' <param name="cancelled">非同期操作がキャンセルされた場合は、<c>true</c>。それ以外の場合は、<c>false</c>。</param>
		''' <param name="userState">非同期操作の一意識別子。</param>
		Public Sub New(commentResult As LiveCommentResultMessage, [error] As Exception,
			cancelled As Boolean, userState As Object)
			MyBase.New([error], cancelled, userState)
			_CommentResult = commentResult
		End Sub

		Private _CommentResult As LiveCommentResultMessage

		''' <summary>
		''' コメントに対するコメント結果サーバーからの返信を取得します。
		''' </summary>
		Public ReadOnly Property CommentResult As LiveCommentResultMessage
			Get
				' The inherited check throws TargetInvocationException wrapping Error when an
				' error was set, or InvalidOperationException when Cancelled is true, so
				' CommentResult is readable only after a successful, uncancelled post.
				RaiseExceptionIfNecessary()
				Return _CommentResult
			End Get
		End Property

	End Class

End Namespace
