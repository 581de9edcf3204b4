' Base for HTTP clients that holds the user agent, proxy, credentials, session cookie and timeout,
' which GetWebRequest applies to every request it creates. GetContent builds on GetWebRequest to
' fetch a response body as text, and derived clients can override either step.
Imports System.IO
Imports System.Net
Imports System.Threading

Public MustInherit Class ClientBase
    Implements IDisposable

    Public Property UserAgent As String = ""
    Public Property Proxy As IWebProxy
    Public Property Credentials As ICredentials
    Public Property CookieUri As Uri
    Public Property UserSession As Cookie
    Private _Headers As WebHeaderCollection
    Private _Timeout As TimeSpan = TimeSpan.FromSeconds(15)
    Private Disposed As Boolean

    Public ReadOnly Property Headers As WebHeaderCollection
        Get
            Return _Headers
        End Get
    End Property

    Public Property Timeout As TimeSpan
        Get
            Return _Timeout
        End Get
        Set(value As TimeSpan)
            ' HttpWebRequest.Timeout is an Int32 count of milliseconds, so anything above
            ' Integer.MaxValue (about 24.8 days) is rejected here rather than overflowing in
            ' Convert.ToInt32 later.
            If value.TotalMilliseconds > Integer.MaxValue Then
                Throw New System.OverflowException
            End If
            _Timeout = value
        End Set
    End Property

    Protected Overridable Function GetWebRequest(uri As Uri) As WebRequest
        Dim req As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)

        ' A fresh container per request keeps cookies from carrying over between requests and lets
        ' callers read back the cookies the response set.
        req.CookieContainer = New CookieContainer()

        ' The session cookie is attached only when CookieUri is set.
        If Not CookieUri Is Nothing Then
            req.CookieContainer.Add(CookieUri, UserSession)
        End If

        If Credentials IsNot Nothing Then
            req.Credentials = Credentials
        End If

        req.UserAgent = UserAgent

        If Proxy IsNot Nothing Then
            req.Proxy = Proxy
        End If

        req.Timeout = Convert.ToInt32(Timeout.TotalMilliseconds)
        Return req
    End Function

    ''' <summary>
    ''' このクライアントに指定された <paramref name="uri"/> からレスポンスデータを受信する。
    ''' </summary>
    ''' <returns>応答文字列</returns>
    Protected Overridable Function GetContent(uri As Uri) As String
        Dim req As HttpWebRequest = CType(GetWebRequest(uri), HttpWebRequest)
        Dim res As WebResponse = req.GetResponse()
        Dim body As String = Nothing

        Using sr As New StreamReader(res.GetResponseStream())
            body = sr.ReadToEnd()
        End Using

        Return body
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Disposed Then
        End If

        Me.Disposed = True
    End Sub

    ''' <summary>
    ''' <see cref="ClientBase"/> が保持しているすべてのリソースを解放します。
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
