Namespace LiveStreaming
    ''' <summary>コメントサーバーから受信した thread メッセージを表します。</summary>
    Public Class LiveThreadMessage
        Inherits Message

        ''' <summary>
        ''' Friend, so only the library creates these. The raw text goes to the Message base.
        ''' </summary>
        Friend Sub New(ByVal xmlText As String)
            MyBase.New(xmlText)
        End Sub
    End Class
End Namespace
