Imports System.Net
Imports System.Text
Imports System.IO

''' <summary>
''' クライアントを実装するための基本機能を提供します。
''' </summary>
Public MustInherit Class ClientBase
  Implements IDisposable

  ''' <summary>
  ''' HTTPのアクセスに際して使われるユーザーエージェント。
  ''' </summary>
  Private _UserAgent As String = ""

  ''' <summary>
  ''' HTTPのアクセスに際して使われるユーザーエージェントを取得あるいは設定します。
  ''' </summary>
  ''' <value>ユーザーエージェント</value>
  ''' <returns>HTTPのアクセスに際して使われるユーザーエージェント</returns>
  Public Property UserAgent() As String
    Get
      ' Defaults to an empty string, which GetWebRequest copies into every request.
      Return Me._UserAgent
    End Get
    Set(ByVal value As String)
      Me._UserAgent = value
    End Set
  End Property

  ''' <summary>
  ''' HTTPのアクセスに際して使われるクレデンシャル。
  ''' </summary>
  Private _Credentials As ICredentials

  ''' <summary>
  ''' HTTPのアクセスに際して使われるクレデンシャル
  ''' </summary>
  ''' <value>HTTPのアクセスに際して使われるクレデンシャル</value>
  ''' <returns>HTTPのアクセスに際して使われるクレデンシャル</returns>
  Public Property Credentials() As System.Net.ICredentials
    Get
      Return Me._Credentials
    End Get
    Set(ByVal value As System.Net.ICredentials)
      Me._Credentials = value
    End Set
  End Property

  ''' <summary>
  ''' HTTPのアクセスに際して使われるプロキシ
  ''' </summary>
  Private _Proxy As IWebProxy

  ''' <summary>
  ''' HTTPのアクセスに際して使われるプロキシ
  ''' </summary>
  ''' <value>HTTPのアクセスに際して使われるプロキシ</value>
  ''' <returns>HTTPのアクセスに際して使われるプロキシ</returns>
  Public Property Proxy() As IWebProxy
    Get
      Return Me._Proxy
    End Get
    Set(ByVal value As IWebProxy)
      Me._Proxy = value
    End Set
  End Property

  ''' <summary>
  ''' HTTPのアクセスに際して使われるクッキーコンテナ
  ''' </summary>
  Private _CookieContainer As New CookieContainer

  ''' <summary>
  ''' HTTPのアクセスに際して使われるクッキーコンテナを取得します。
  ''' </summary>
  ''' <value>HTTPのアクセスに際して使われるクッキーコンテナ</value>
  ''' <returns>HTTPのアクセスに際して使われるクッキーコンテナ</returns>
  Public ReadOnly Property CookieContainer() As System.Net.CookieContainer
    Get
      ' One container is shared by all requests of this client, so cookies set by any response
      ' are sent on later requests.
      Return Me._CookieContainer
    End Get
  End Property

  ''' <summary>
  ''' HTTPのアクセスに際して使われるヘッダーコレクション
  ''' </summary>
  Private _Headers As WebHeaderCollection

  ''' <summary>
  ''' HTTPのアクセスに際して使われるヘッダーコレクション
  ''' </summary>
  ''' <value>HTTPのアクセスに際して使われるヘッダーコレクション</value>
  ''' <returns>HTTPのアクセスに際して使われるヘッダーコレクション</returns>
  Public ReadOnly Property Headers() As System.Net.WebHeaderCollection
    Get
      Return Me._Headers
    End Get
  End Property

  ''' <summary>
  ''' 現在のユーザーのログインセッション
  ''' </summary>
  Private _UserSession As Net.Cookie
  ''' <summary>
  ''' 現在のユーザーのログインセッションを取得します。
  ''' </summary>
  ''' <value>現在のユーザーのログインセッション</value>
  ''' <returns>現在のユーザーのログインセッション</returns>
  Protected ReadOnly Property UserSession() As System.Net.Cookie
    Get
      Return Me._UserSession
    End Get
  End Property

  ''' <summary>
  ''' 新しい<see cref="ClientBase"/>インスタンスを初期化します。
  ''' </summary>
  Protected Sub New()

  End Sub

  ''' <summary>
  ''' 指定したログインセッションを持つ新しい<see cref="ClientBase"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="userSession">ログインセッション</param>
  Protected Sub New(ByVal userSession As Cookie)
    ' Construct does not repeat this check.
    If userSession Is Nothing Then
      Throw New ArgumentNullException("userSession")
    End If
    Me.Construct(userSession)
  End Sub

  ''' <summary>
  ''' ログインクッキーをコンテナに追加します。
  ''' </summary>
  ''' <param name="userSession">ログインクッキー</param>
  Protected Sub Construct(ByVal userSession As Cookie)
    Me._UserSession = userSession
    ' CookieContainer.Add throws ArgumentException if the cookie has no Domain, so the session
    ' cookie must carry one.
    Me._CookieContainer.Add(userSession)
  End Sub

  ''' <summary>
  ''' 指定したURIに建てられたサーバとの通信を行うための<see cref="WebRequest"/>インスタンスを取得します。
  ''' </summary>
  ''' <param name="uri">アクセスするサーバのURI</param>
  ''' <returns><see cref="WebRequest"/>インスタンス</returns>
  Protected Function GetWebRequest(ByVal uri As Uri) As WebRequest
    ' The cast limits this to http and https URIs; other schemes throw InvalidCastException.
    Dim request = CType(WebRequest.Create(uri), HttpWebRequest)

    request.CookieContainer = Me.CookieContainer
    request.UserAgent = Me.UserAgent

    ' Credentials and Proxy replace the request defaults only when set; otherwise the WebRequest
    ' defaults stay.
    If Me.Credentials IsNot Nothing Then
      request.Credentials = Me.Credentials
    End If

    If Me.Proxy IsNot Nothing Then
      request.Proxy = Me.Proxy
    End If

    Return request
  End Function

  ''' <summary>
  ''' 指定したURIから文字列コンテンツを取得します。
  ''' </summary>
  ''' <param name="uri">コンテンツを取得するURI</param>
  ''' <returns>文字列コンテンツ</returns>
  Protected Function GetContent(ByVal uri As Uri) As String
    Dim request = Me.GetWebRequest(uri)

    Dim responseString As String = ""

    Using response = CType(request.GetResponse(), HttpWebResponse)
      ' The body is always decoded as UTF-8, whatever charset the response declares.
      Using reader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
        responseString = reader.ReadToEnd()
      End Using
    End Using

    Return responseString
  End Function

#Region "Dispose"

  ''' <summary>
  ''' Objectが既にDisposeされたか否かの値。
  ''' </summary>
  Private Disposed As Boolean

  ''' <summary>
  ''' <see cref="ClientBase"/>クラスによって使用された全てのリソースを解放します。
  ''' </summary>
  ''' <param name="disposing">Dispose処理を呼び出す場合、true。既にDisposeされている場合、false。</param>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Repeated calls do nothing further; Disposed is set on the first call and no resources are
    ' released yet.
    If Not Me.Disposed Then
      If disposing Then
        ' 現段階ではDispose処理を持っていない
      End If
    End If

    Me.Disposed = True
  End Sub

  ''' <summary>
  ''' <see cref="ClientBase"/>クラスによって使用された全てのリソースを解放します。
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' 他のオブジェクトでdispose処理を記述しないでください。このコードを変更しないでください。
    ' クリーンアップ コードを Dispose(ByVal disposing As Boolean) に記述します。
    Dispose(True)
    ' There is no finalizer here; SuppressFinalize keeps the standard pattern for subclasses
    ' that add one.
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
