Imports System.Xml

Namespace LiveStreaming
    ''' <summary>
    ''' Asks the alert API for the alert message server, anonymously or with a ticket of the given
    ''' account.
    ''' </summary>
    Friend NotInheritable Class AlertInfo
        Inherits ClientBase

        ''' <summary>
        ''' Set only by Fill, through the backing field _MessageServer.
        ''' </summary>
        Public ReadOnly Property MessageServer As MessageServer

        Public Sub New()
            ' The anonymous path fetches getalertinfo and passes the returned text to Fill.
            Fill(GetContent(New Uri("http://live.nicovideo.jp/api/getalertinfo")))
        End Sub

        Public Sub New(ByVal email As String, ByVal password As String)
            Dim ticket As String
            Using authentication As New Authentication()
                ' The ticket is fetched before any alert request is made. If the ticket request
                ' throws, no POST is sent.
                ticket = authentication.GetLiveAlertTicket(email, password)
            End Using

            Dim request = CType(GetWebRequest(New Uri("http://live.nicovideo.jp/api/getalertstatus")), Net.HttpWebRequest)
            ' The ticket is escaped to fit a form-encoded body.
            Dim postData() As Byte = Text.Encoding.UTF8.GetBytes("ticket=" & Uri.EscapeDataString(ticket))
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            ' ContentLength is set before GetRequestStream, and the body is written in one call.
            request.ContentLength = postData.Length
            Using stream = request.GetRequestStream()
                stream.Write(postData, 0, postData.Length)
            End Using

            ' The response is read fully as UTF-8 and closed before the text is parsed.
            Using response = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.UTF8)
                Fill(reader.ReadToEnd())
            End Using
        End Sub

        Private Sub Fill(ByVal xmlDocumentText As String)
            Dim doc As XDocument
            Try
                doc = XDocument.Parse(xmlDocumentText)
            Catch ex As XmlException
                ' Text that is not valid XML is wrapped in a NicoVideoException with a Nothing
                ' status.
                Throw New NicoVideoException(Nothing, ex)
            End Try

            ' The status is compared in upper case, so "ok" and "OK" both pass.
            If doc.<getalertstatus>.@status.ToUpperInvariant() <> "OK" Then
                ' The exception carries the status together with the code and description of the
                ' error element.
                Throw New NicoVideoException(doc.<getalertstatus>.@status, _
                                             doc.<getalertstatus>.<error>.<code>.Value, _
                                             doc.<getalertstatus>.<error>.<description>.Value, _
                                             Nothing)
            End If

            ' The port is parsed as an Integer and the thread as a Long.
            _MessageServer = New MessageServer(doc.<getalertstatus>.<ms>.<addr>.Value, _
                                               Integer.Parse(doc.<getalertstatus>.<ms>.<port>.Value), _
                                               Long.Parse(doc.<getalertstatus>.<ms>.<thread>.Value))
        End Sub
    End Class
End Namespace
