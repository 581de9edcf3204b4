Imports System.ComponentModel

Namespace LiveStreaming

	''' <summary>
	''' 受信が完了した操作のステータスを説明します。
	''' </summary>
	Public Class ReceiveCompletedEventArgs
		Inherits AsyncCompletedEventArgs

		''' <summary>
		''' 新しいオブジェクトを初期化します。
		''' </summary>
		''' <param name="message">受信したメッセージ。</param>
		''' <param name="error">非同期操作中に発生した例外。例外が発生しなかった場合は、<c>null</c> 参照。</param>
		''' <param name="cancelled">非同期操作がキャンセルされた場合は、<c>true</c>。それ以外の場合は、<c>false</c>。</param>
		''' <param name="userState">非同期操作の一意識別子。</param>
		Public Sub New(message As Message, [error] As Exception, cancelled As Boolean, userState As Object)
			MyBase.New([error], cancelled, userState)
			_Message = message
		End Sub

		Private _Message As Message

		''' <summary>
		''' 受信したメッセージを取得します。
		''' </summary>
		Public ReadOnly Property Message As Message
			Get
				' If Error is set, this throws TargetInvocationException wrapping that error. If
				' Cancelled is true, it throws InvalidOperationException.
				RaiseExceptionIfNecessary()
				Return _Message
			End Get
		End Property

	End Class

End Namespace
