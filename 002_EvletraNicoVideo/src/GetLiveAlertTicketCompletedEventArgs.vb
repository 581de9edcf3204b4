Imports System.ComponentModel

''' <summary>
''' <see cref="Authentication.GetLiveAlertTicket" /> メソッドの完了時に発生するイベントで使用するデータを表すクラスです。
''' </summary>
''' <remarks>
''' <see cref="Authentication.GetLiveAlertTicketCompleted" /> イベントで発生する <see cref="GetLiveAlertTicketCompletedEventArgs" /> オブジェクトは、
''' <see cref="GetLiveAlertTicketCompletedEventArgs.Ticket" /> によって生放送アラートチケットの文字列を取得します。
''' </remarks>
Public Class GetLiveAlertTicketCompletedEventArgs
    Inherits AsyncCompletedEventArgs

    ''' <summary>
    ''' Only Ticket is added. The error, cancelled and userState values go unchanged to
    ''' AsyncCompletedEventArgs.
    ''' </summary>
    Public Sub New(ticket As String, [error] As Exception, cancelled As Boolean, userState As Object)
        MyBase.New([error], cancelled, userState)
        _Ticket = ticket
    End Sub

    Private _Ticket As String

    ''' <summary>
    ''' <see cref="Authentication.GetLiveAlertTicket" /> メソッドから取得された生放送アラートチケットの文字列を取得します。
    ''' </summary>
    ''' <returns>生放送アラートチケットを表す文字列。</returns>
    Public ReadOnly Property Ticket As String
        Get
            ' Throws instead of returning when the operation failed or was cancelled. A failed
            ' call therefore never yields a ticket here.
            Me.RaiseExceptionIfNecessary()
            Return Me._Ticket
        End Get
    End Property
End Class
