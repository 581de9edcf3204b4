' Completion data for an asynchronous receive: the received message plus the standard error,
' cancellation and user-state values.
Imports System.ComponentModel

Namespace LiveStreaming

    Public Class ReceiveCompletedEventArgs : Inherits AsyncCompletedEventArgs

        Private _Message As Message

        Public ReadOnly Property Message() As Message

            Get

                ' Throws instead of returning the message when the receive failed or was
                ' cancelled.
                RaiseExceptionIfNecessary()

                Return _Message

            End Get

        End Property

        ' Constructors

        Public Sub New(ByVal message As Message, ByVal [error] As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)

            MyBase.New([error], cancelled, userState)

            _Message = message

        End Sub

    End Class

End Namespace
