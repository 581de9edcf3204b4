' Signs in with an e-mail and password in two ways. GetUserSession posts a login form through the
' base class's request and returns the user_session cookie left in that request's cookie
' container. The live alert ticket methods post the same escaped form with a WebClient from
' CreateWebClientForLiveAlertTicket. GetTicket turns the XML reply into a ticket or an exception,
' which the blocking method throws and the asynchronous one passes to GetLiveAlertTicketCompleted.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq

Public NotInheritable Class Authentication
    Inherits IdClientBase

    Private LiveAntennaPath As String = "https://secure.nicovideo.jp/secure/login?site=nicolive_antenna"

    Public Event GetLiveAlertTicketCompleted As EventHandler(Of GetLiveAlertTicketCompletedEventArgs)

    Protected Sub OnGetLiveAlertTicketCompleted(ByVal e As GetLiveAlertTicketCompletedEventArgs)
        RaiseEvent GetLiveAlertTicketCompleted(Me, e)
    End Sub

    ' --- Methods ---

    ''' <summary>
    ''' ユーザー名とパスワードから、ユーザーセッションを取得する。
    ''' </summary>
    ''' <param name="email">ユーザー名として $LINK:UriLoginNicoVideo:ニコニコ動画$ にログイン可能なE-Mail アドレスを指定します。</param>
    ''' <param name="password">パスワードを指定します。</param>
    ''' <returns>ニコニコ動画のユーザーセッションを表す<see cref="Cookie" />オブジェクト。セッションが取得できなかった場合は Nothing。</returns>
    ''' <example>
    '''   次の例は、ユーザーセッションを取得後、ニコニコ生放送のルームに入場し、
    '''   入場できたら公開を、入場できなかったら既にルームに入場して公開中だと判断する例。
    ''' <code language="vb">
    '''   Dim auth As New NicoVideo.Authentication
    '''   Dim session As Cookie = auth.GetUserSession("[メールアドレス]", "[パスワード]")
    '''
    '''   ' ユーザーセッションが取得できた場合は生放送に入場する
    '''   If session IsNot Nothing Then
    '''       Dim live As New NicoVideo.NicoLive
    '''
    '''       ' 取得したユーザーセッションを代入
    '''       live.UserSession = session
    '''
    '''       Try
    '''           ' ルームに入ってみる
    '''           live.GetChat(live.VisitRequest)
    '''
    '''           Console.WriteLine("ルームに入場しました。公開を開始します。")
    '''       Catch ex As NicoVideoException
    '''           Console.WriteLine("ルームに入場できませんでした。既に公開中であると判断します。")
    '''       End Try
    '''   End If
    ''' </code> 
    ''' </example>
    Public Function GetUserSession(email As String, password As String) As Cookie
        If email Is Nothing Then
            Throw New ArgumentNullException("email")
        End If

        If password Is Nothing Then
            Throw New ArgumentNullException("password")
        End If

        Dim req As HttpWebRequest = CType(GetWebRequest(New Uri("https://secure.nicovideo.jp/secure/login")), HttpWebRequest)
        ' Each value is percent-escaped so that characters such as & or = in a password cannot
        ' split the form. For example, a password of a&b=c is sent as a%26b%3Dc.
        Dim post As String = String.Format(CultureInfo.InvariantCulture, "mail={0}&password={1}", Uri.EscapeDataString(email), Uri.EscapeDataString(password))
        Dim postData As Byte() = UTF8Encoding.UTF8.GetBytes(post)

        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        ' After escaping, the body is plain ASCII, so its UTF-8 byte count equals its length. The
        ' length must be set before GetRequestStream is called.
        req.ContentLength = postData.Length

        ' ポストデータの書き込み
        Using reqStream As Stream = req.GetRequestStream()
            reqStream.Write(postData, 0, postData.Length)
        End Using

        ' レスポンス受信
        Using webRes As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
            ' The request's cookie container is the fresh one made in GetWebRequest, so it holds
            ' only what this login response set, plus any session cookie the base class added. A
            ' non-success HTTP status makes GetResponse throw before this line.
            Dim cookies As CookieCollection = req.CookieContainer.GetCookies(New Uri("https://secure.nicovideo.jp/secure/login"))

            ' The name indexer yields Nothing when the login did not set user_session, which is
            ' how a failed sign-in reaches the caller.
            Return cookies("user_session")
        End Using
    End Function

    Public Sub GetLiveAlertTicketAsync(email As String, password As String)
        Dim parameters As String = Nothing
        Dim client As WebClient = CreateWebClientForLiveAlertTicket(email, password, parameters)

        ' Each call builds its own WebClient, so the handler is attached once per request and the
        ' event fires once per call.
        AddHandler client.UploadStringCompleted, AddressOf Client_UploadStringCompleted
        client.UploadStringAsync(New Uri(LiveAntennaPath), "POST", parameters)
    End Sub

    Private Sub Client_UploadStringCompleted(sender As Object, e As UploadStringCompletedEventArgs)
        Dim err As Exception = e.Error
        Dim ticket As String = Nothing
        ' e.Result throws when an error is already set, so the reply is parsed only after a clean
        ' transfer.
        If err Is Nothing Then ticket = GetTicket(e.Result, err)
        ' A network error, a parse error or a non-OK status is passed in the event data rather
        ' than thrown. Cancelled is always False.
        OnGetLiveAlertTicketCompleted(New GetLiveAlertTicketCompletedEventArgs(ticket, err, False, Nothing))
    End Sub

    Public Function GetLiveAlertTicket(email As String, password As String) As String
        Dim parameters As String = Nothing
        Dim client As WebClient = CreateWebClientForLiveAlertTicket(email, password, parameters)
        ' UploadString without a method argument sends a POST. A transport or HTTP failure is
        ' thrown directly, while a bad or non-OK reply is reported through err below.
        Dim body As String = client.UploadString(LiveAntennaPath, parameters)
        Dim err As Exception = Nothing
        Dim ticket As String = GetTicket(body, err)

        If err IsNot Nothing Then
            Throw err
        End If
        Return ticket
    End Function

    Private Function CreateWebClientForLiveAlertTicket(email As String, password As String, ByRef parameters As String) As WebClient
        If email Is Nothing Then
            Throw New ArgumentNullException("email")
        End If

        If password Is Nothing Then
            Throw New ArgumentNullException("password")
        End If

        parameters = String.Format(CultureInfo.InvariantCulture, "mail={0}&password={1}", Uri.EscapeDataString(email), Uri.EscapeDataString(password))

        Dim client As New WebClient()

        client.Encoding = Encoding.UTF8
        client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"

        Return client
    End Function

    ''' <summary>
    ''' Returns the ticket on success. On any failure it returns Nothing and puts a
    ''' NicoVideoException in error instead of throwing, so each caller decides whether to throw or
    ''' report it.
    ''' </summary>
    Private Function GetTicket(body As String, ByRef [error] As Exception) As String
        Dim xDoc As XDocument = Nothing

        Try
            xDoc = XDocument.Parse(body)
        Catch ex As Exception
            [error] = New NicoVideoException(Nothing, ex)
            Return Nothing
        End Try

        ' The status attribute on the root element is compared case-insensitively, so ok and OK
        ' both count as success.
        If xDoc.<nicovideo_user_response>.@status.ToUpperInvariant() <> "OK" Then
            [error] = New NicoVideoException(xDoc.<nicovideo_user_response>.@status, xDoc.<nicovideo_user_response>.<error>.<code>.Value, xDoc.<nicovideo_user_response>.<error>.<description>.Value, Nothing)
            Return Nothing
        End If

        Dim liveTicket As String = Nothing

        Try
            ' Value of a missing ticket element is Nothing, so an OK reply without a ticket
            ' returns Nothing with no error set.
            liveTicket = xDoc.<nicovideo_user_response>.<ticket>.Value
        Catch ex As Exception
            [error] = New NicoVideoException(xDoc.<nicovideo_user_response>.@status, Nothing, Nothing, ex)
            Return Nothing
        End Try
        Return liveTicket
    End Function

    Friend Class CerPol
        Implements ICertificatePolicy

        Public Function CheckValidationResult(srvPoint As ServicePoint, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, request As WebRequest, certificateProblem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
            ' Accepts a server certificate only when the reported problem code is zero, meaning no
            ' validation problem was found.
            Return certificateProblem = 0
        End Function
    End Class
End Class
