' Wraps the server's reply to a posted live comment, reading its comment number and result code
' from the no and status attributes.
Imports System.Xml.Linq

Namespace LiveStreaming
    ''' <summary>
    ''' 生放送コメントの処理結果を含むメッセージを表します。
    ''' </summary>
    Public Class LiveCommentResultMessage
        Inherits Message

        ''' <summary>
        ''' 初期化メソッドです。
        ''' </summary>
        Friend Sub New(ByVal xmlText As String)
            MyBase.New(xmlText)

            ' The text is parsed again after the base constructor; malformed XML or a missing no
            ' or status attribute makes this constructor throw.
            Parse(XElement.Parse(xmlText))
        End Sub

        Private Sub Parse(ByVal xml As XElement)
            Me._No = Integer.Parse(xml.@no)
            ' Success compares the raw attribute text, so status "00" parses to Status 0 but
            ' reports failure.
            Me._Success = xml.@status = "0"
            Me._Status = Integer.Parse(xml.@status)
        End Sub

        Private _No As Integer
        ''' <summary>
        ''' コメント番号を取得します。
        ''' </summary>
        Public ReadOnly Property No() As Integer
            Get
                Return Me._No
            End Get
        End Property

        Private _Status As Integer
        ''' <summary>
        ''' 処理結果のコードを取得します。
        ''' </summary>
        Public ReadOnly Property Status() As Integer
            Get
                Return Me._Status
            End Get
        End Property

        Private _Success As Boolean
        ''' <summary>
        ''' 処理に成功したかどうかを取得します。
        ''' </summary>
        Public ReadOnly Property Success() As Boolean
            Get
                Return Me._Success
            End Get
        End Property
    End Class
End Namespace
