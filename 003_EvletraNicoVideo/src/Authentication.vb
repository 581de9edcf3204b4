' Logs in to the service by posting an email address and password as a URL-encoded form over
' HTTPS. It then either returns the user_session cookie or reads a ticket from an XML reply. Both
' paths build the request through the inherited GetWebRequest, so they share the client's cookie
' container, user agent, credentials and proxy. A shared constructor runs once before first use
' and, only on Mono, installs the certificate policy below.
Imports System.Xml.Linq
Imports System.Globalization
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Xml.XPath

''' <summary>
''' ニコニコ動画にログインするためのクライアントを実装します。
''' </summary>
Public NotInheritable Class Authentication
  Inherits IdClientBase

  ''' <summary>
  ''' 新しい<see cref="Authentication"/>インスタンスを初期化します。
  ''' </summary>
  Public Sub New()

  End Sub

  ''' <summary>
  ''' Type.GetType("Mono.Runtime") finds that type only under the Mono runtime, so elsewhere the
  ''' policy is left alone. ServicePointManager is process-wide, so this affects every request in
  ''' the process, not just this class's.
  ''' </summary>
  Shared Sub New()
    Dim type = System.Type.GetType("Mono.Runtime")
    If (type IsNot Nothing) Then
      Net.ServicePointManager.CertificatePolicy = New CerPol()
    End If
  End Sub

  ''' <summary>
  ''' 証明書の検証結果に従うポリシークラスについて定義します。
  ''' </summary>
  ''' <remarks>
  ''' Mono上でHTTPSを使用する際に使われます。
  ''' </remarks>
  Friend Class CerPol
    Implements ICertificatePolicy
    Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As WebRequest, ByVal certificateProblem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
      ' A problem code of zero means the platform found no certificate error, so only such
      ' certificates are accepted and any nonzero code fails the connection.
      Return certificateProblem = 0
    End Function
  End Class

  ''' <summary>
  ''' 指定したEメールアドレスとパスワードでログインし、ログインセッション情報を取得します。
  ''' </summary>
  ''' <param name="email">ログインに利用するEメールアドレス。</param>
  ''' <param name="password">ログインに利用するパスワード。</param>
  ''' <returns>ログインセッション情報</returns>
  Public Function GetUserSession(ByVal email As String, ByVal password As String) As Cookie
    If email Is Nothing Then
      Throw New ArgumentNullException("email")
    End If
    If password Is Nothing Then
      Throw New ArgumentNullException("password")
    End If

    Dim request = CType(GetWebRequest(New Uri("https://secure.nicovideo.jp/secure/login")), HttpWebRequest)

    ' EscapeDataString also encodes & and =, so a password such as a&b is sent as a%26b and cannot
    ' split into an extra form field.
    Dim postContent = String.Format(CultureInfo.InvariantCulture, "mail={0}&password={1}", Uri.EscapeDataString(email), Uri.EscapeDataString(password))
    Dim postData() As Byte = Encoding.UTF8.GetBytes(postContent)

    request.Method = "POST"
    request.ContentType = "application/x-www-form-urlencoded"
    ' The escaped text is ASCII only, so its UTF-8 byte count equals its character count;
    ' ContentLength has to be set before GetRequestStream is called.
    request.ContentLength = postData.Length

    Using stream = request.GetRequestStream()
      stream.Write(postData, 0, postData.Length)
    End Using

    ' The response is opened so the exchange completes and its cookies reach the shared container;
    ' an error status makes GetResponse throw. The collection's name indexer yields Nothing when
    ' no user_session cookie was set.
    Using response = CType(request.GetResponse, HttpWebResponse)
      Dim cookieCollection = request.CookieContainer.GetCookies(New Uri("https://secure.nicovideo.jp/secure/login"))
      Return cookieCollection("user_session")
    End Using

  End Function

  ''' <summary>
  ''' LiveAlertにログインするためのチケット値を取得します。
  ''' </summary>
  ''' <param name="email">ログインに利用するEメールアドレス。</param>
  ''' <param name="password">ログインに利用するパスワード。</param>
  ''' <returns>LiveAlertチケット値</returns>
  ''' <exception cref="NicoVideoException">
  ''' ログインに失敗した場合やチケット値が取得できなかった場合にスローされます。
  ''' </exception>
  Public Function GetLiveAlertTicket(ByVal email As String, ByVal password As String) As String
    If email Is Nothing Then
      Throw New ArgumentNullException("email")
    End If
    If password Is Nothing Then
      Throw New ArgumentNullException("password")
    End If

    ' LiveAlert認証のためのリクエストです。
    Dim request = CType(GetWebRequest(New Uri("https://secure.nicovideo.jp/secure/login?site=nicolive_antenna")), HttpWebRequest)

    Dim postContent = String.Format(CultureInfo.InvariantCulture, "mail={0}&password={1}", Uri.EscapeDataString(email), Uri.EscapeDataString(password))
    Dim postData() As Byte = Encoding.UTF8.GetBytes(postContent)

    request.Method = "POST"
    request.ContentType = "application/x-www-form-urlencoded"
    request.ContentLength = postData.Length

    Using stream = request.GetRequestStream()
      stream.Write(postData, 0, postData.Length)
    End Using

    Using response = CType(request.GetResponse(), HttpWebResponse)
      Using reader = New StreamReader(response.GetResponseStream())
        Dim responseString = reader.ReadToEnd

        Dim responseXml As System.Xml.Linq.XDocument
        Try
          responseXml = XDocument.Parse(responseString)
        Catch ex As Exception
          Throw New NicoVideoException(Nothing, ex)
        End Try

        ' Any status other than OK, compared case-insensitively, becomes a NicoVideoException
        ' carrying the status and the code and description elements of the reply.
        If responseXml.<nicovideo_user_response>.@status.ToUpperInvariant <> "OK" Then
          Throw New NicoVideoException(responseXml.<nicovideo_user_response>.@status, responseXml.<nicovideo_user_response>.<error>.<code>.Value, responseXml.<nicovideo_user_response>.<error>.<description>.Value, Nothing)
        End If

        Dim ticket As String = Nothing
        Try
          ticket = responseXml.<nicovideo_user_response>.<ticket>.Value
        Catch ex As Exception
          Throw New NicoVideoException(responseXml.<nicovideo_user_response>.@status, Nothing, Nothing, ex)
        End Try

        Return ticket
      End Using
    End Using

  End Function

End Class
