' Completion data for an asynchronous publish status request. The status is stored as given and
' read only through a property that applies the base class's error and cancellation checks first.
Imports System.ComponentModel

Namespace LiveStreaming

  ''' <summary>
  ''' <see cref="Broadcaster.GetPublishStatusAsync"/>の完了イベントに関連付けられたデータを提供します。
  ''' </summary>
  Public Class GetPublishStatusCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    Private _PublishStatus As PublishStatus

    ''' <summary>
    ''' 取得した発行ステータスを取得します。
    ''' </summary>
    ''' <returns>取得した発行ステータス</returns>
    Public ReadOnly Property PublishStatus() As PublishStatus
      Get
        ' Reading fails with a TargetInvocationException wrapping Error when the call failed, or
        ' InvalidOperationException when it was cancelled.
        Me.RaiseExceptionIfNecessary()
        Return Me._PublishStatus
      End Get
    End Property

    ''' <summary>
    ''' 新しい<see cref="GetPublishStatusCompletedEventArgs"/>インスタンスを初期化します。
    ''' </summary>
    ''' <param name="publishStatus">取得したステータス</param>
    ''' <param name="error">発生したエラー。エラーが発生しなかった場合、Nothing。</param>
    ''' <param name="cancelled">処理がキャンセルされる場合、true。</param>
    ''' <param name="userState">処理の呼び出し元を識別するオブジェクト。</param>
    Public Sub New(ByVal publishStatus As PublishStatus, ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
      MyBase.New([error], cancelled, userState)

      ' Whatever is passed is kept even alongside an error, since the getter's check prevents
      ' reading it in that case.
      Me._PublishStatus = publishStatus
    End Sub
  End Class
End Namespace
