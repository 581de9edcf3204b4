' Stand-in for the site's servers (see README): an HTTP proxy on 127.0.0.1 that answers for the
' site's hosts, speaks TLS after CONNECT, and runs the message servers on a second port.
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Clients reach it as their HTTP proxy (http_proxy or WebRequest.DefaultWebProxy); it answers
''' from the <see cref="SiteState" /> and never forwards a request.
''' </summary>
Public Class StubServer
    Implements IDisposable

    Private ReadOnly ProxyListener As TcpListener
    Private ReadOnly MessageListener As TcpListener
    Private ReadOnly Certificate As X509Certificate2

    Public ReadOnly Property Site As SiteState

    ''' <summary>Loads data.xml and cert/server.pfx from beside the program.</summary>
    ''' <param name="port">The proxy's port on 127.0.0.1; 0 takes a free one.</param>
    Public Sub New(ByVal port As Integer)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim certificateFile As String = Path.Combine(folder, "cert", "server.pfx")
        If File.Exists(certificateFile) Then Certificate = New X509Certificate2(certificateFile, "")

        ProxyListener = New TcpListener(IPAddress.Loopback, port)
        MessageListener = New TcpListener(IPAddress.Loopback, 0)
        ProxyListener.Start()
        MessageListener.Start()
        Site = New SiteState(XDocument.Load(Path.Combine(folder, "data.xml")), CType(MessageListener.LocalEndpoint, IPEndPoint).Port)

        Run(Sub() Accept(ProxyListener, AddressOf ServeHttp))
        Run(Sub() Accept(MessageListener, AddressOf ServeMessages))
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(ProxyListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Shared Sub Run(ByVal work As ThreadStart)
        Dim thread As New Thread(work) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Shared Sub Accept(ByVal listener As TcpListener, ByVal serve As Action(Of TcpClient))
        Try
            While True
                Dim client As TcpClient = listener.AcceptTcpClient()
                Run(Sub() serve(client))
            End While
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>One request a connection: a proxied http request, or CONNECT and one https request.</summary>
    Private Sub ServeHttp(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As Stream = client.GetStream()
                Dim request As StubRequest = StubRequest.Read(stream, "http")
                If request IsNot Nothing AndAlso request.Method = "CONNECT" Then
                    Dim established() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection Established" & vbCrLf & vbCrLf)
                    stream.Write(established, 0, established.Length)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(Certificate, False, SslProtocols.Tls12, False)
                    stream = tls
                    request = StubRequest.Read(stream, "https")
                End If
                If request IsNot Nothing Then Site.Answer(request).Write(stream)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is AuthenticationException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>Reads the zero-terminated thread request and hands the connection to the site.</summary>
    Private Sub ServeMessages(ByVal client As TcpClient)
        Try
            Dim bytes As New List(Of Byte)
            Dim value As Integer = client.GetStream().ReadByte()
            While value > 0
                bytes.Add(CByte(value))
                value = client.GetStream().ReadByte()
            End While
            Site.Read(client, XElement.Parse(Encoding.UTF8.GetString(bytes.ToArray())))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException
            client.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ProxyListener.Stop()
        MessageListener.Stop()
        Site.CloseReaders(Nothing)
    End Sub
End Class
