' Completion data for an asynchronous player status request. The status object is stored as
' passed, and the property guards it with the error and cancellation checks inherited from
' AsyncCompletedEventArgs.
Imports System.ComponentModel

Namespace LiveStreaming

  ''' <summary>
  ''' <see cref="Broadcaster.GetPlayerStatusAsync"/>の完了イベントに関連付けられたデータを提供します。
  ''' </summary>
  Public Class GetPlayerStatusCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private _PlayerStatus As PlayerStatus

    ''' <summary>
    ''' 取得したプレイヤーステータスを取得します。
    ''' </summary>
    ''' <returns>取得したプレイヤーステータス</returns>
    Public ReadOnly Property PlayerStatus() As PlayerStatus
      Get
        ' Throws a TargetInvocationException around Error if the operation failed, or
        ' InvalidOperationException if it was cancelled, before the status can be read.
        Me.RaiseExceptionIfNecessary()

        Return Me._PlayerStatus
      End Get
    End Property

    ''' <summary>
    ''' 新しい<see cref="GetPlayerStatusCompletedEventArgs"/>インスタンスを初期化します。
    ''' </summary>
    ''' <param name="playerStatus">取得したプレイヤーステータス。</param>
    ''' <param name="error">発生したエラー。エラーが発生しなかった場合、Nothing。</param>
    ''' <param name="cancelled">処理がキャンセルされる場合、true。</param>
    ''' <param name="userState">処理の呼び出し元を識別するオブジェクト。</param>
    Public Sub New(ByVal playerStatus As PlayerStatus, ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New([error], cancelled, userState)

      ' The value is stored even when an error is also supplied, but the getter's check keeps it
      ' unreadable in that case.
      Me._PlayerStatus = playerStatus
    End Sub
  End Class
End Namespace
