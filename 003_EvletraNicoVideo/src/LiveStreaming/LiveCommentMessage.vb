Namespace LiveStreaming
    ''' <summary>
    ''' 生放送のコメントを表します。The NG members are set by WordConfiguration.BuildComment.
    ''' </summary>
    Public Class LiveCommentMessage
        Inherits Message

        ''' <summary>Parses a raw chat element, such as &lt;chat mail="184" user_id="1"&gt;text&lt;/chat&gt;.</summary>
        Public Sub New(ByVal xmlText As String)
            MyBase.New(xmlText)

            Dim xml As XElement = XElement.Parse(xmlText)
            Me.Text = xml.Value
            Me.Mail = If(xml.@mail, "")
            Me.UserId = xml.@user_id
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Mail As String
        Public ReadOnly Property UserId As String

        Public Property ContainsNGWords As Boolean
        Public ReadOnly Property NGWords As New List(Of String)
        Public Property HighlightedText As String
        Public Property IsByNGUser As Boolean
        Public Property ContainsNGCommands As Boolean
    End Class
End Namespace
