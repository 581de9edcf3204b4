' Queries the getpublishstatus endpoint for one broadcast and keeps its token, vote flag and
' broadcaster as read-only properties. LoadAsync records the Id and session, then fetches and
' parses the XML on a new thread and reports through LoadCompleted. Load blocks on a
' ManualResetEvent until that event fires and rethrows its error. Unlike PlayerStatus, the getters
' have no readiness check, so before a successful load they return Nothing or False.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq

Namespace LiveStreaming

	''' <summary>
	''' PublishStatus (Version4) API への問い合わせ結果クラスを表します。
	''' </summary>
	Public Class PublishStatus
		Inherits IdClientBase

#Region " Constants "

		Protected Const PublishStatusUrlFormat As String = "http://live.nicovideo.jp/api/getpublishstatus?v={0}"

#End Region

#Region " Constructors "

		''' <summary>
		''' 新しいオブジェクトを初期化します。
		''' </summary>
		Public Sub New()
			Me.CookieUri = New Uri("http://live.nicovideo.jp")
		End Sub

#End Region

#Region " Public Properties "

		Private _Token As String
		''' <summary>
		''' 受信者側の制限に用いる、ユーザー ID 暗号化文字列を取得します。
		''' </summary>
		Public ReadOnly Property Token As String
			Get
				Return _Token
			End Get
		End Property

		Private _AllowVote As Boolean
		''' <summary>
		''' 生放送へのアンケート投票を受け付けるかどうかを取得します。
		''' </summary>
		Public ReadOnly Property AllowVote As Boolean
			Get
				Return _AllowVote
			End Get
		End Property

		Private _User As User
		''' <summary>
		''' 生放送の放送者を表す ID を取得します。
		''' </summary>
		Public ReadOnly Property User As User
			Get
				Return _User
			End Get
		End Property

#End Region

#Region " Public Methods "

		''' <summary>
		''' 同期的に問い合わせを行い、放送情報を取得します。
		''' </summary>
		''' <param name="liveId">情報を取得する放送を表す <see cref="Id" /> オブジェクト。</param>
		''' <param name="userSession">ログインに用いるセッションの <see cref="Cookie" />。</param>
		''' <returns>問い合わせ結果の情報を表す、<see cref="PublishStatus" /> オブジェクト。</returns>
		Public Shared Function Load(liveId As Id, userSession As Cookie) As PublishStatus
			Dim instance = New PublishStatus()
			Dim loaded = New ManualResetEvent(False)
			Dim handledEx As Exception = Nothing

			' The handler subscribes before the load starts, so the signal cannot be missed; it
			' copies the error and sets the event.
			AddHandler instance.LoadCompleted,
				Sub(sender As Object, e As AsyncCompletedEventArgs)
					handledEx = e.Error
					loaded.Set()
				End Sub

			' Argument checks throw here before any wait, so null input never leaves the caller
			' blocked.
			instance.LoadAsync(liveId, userSession)

			loaded.WaitOne()
			loaded.Close()

			' The worker's exception is rethrown on the calling thread once the event has been
			' signalled.
			If handledEx IsNot Nothing Then Throw handledEx

			Return instance
		End Function

		''' <summary>
		''' 非同期的に問い合わせを行い、放送情報を取得します。
		''' </summary>
		''' <param name="liveId">情報を取得する放送を表す <see cref="Id" /> オブジェクト。</param>
		''' <param name="userSession">ログインに用いるセッションの <see cref="Cookie" />。</param>
		Public Sub LoadAsync(liveId As Id, userSession As Cookie)
			If liveId Is Nothing Then Throw New ArgumentNullException("liveId")
			If userSession Is Nothing Then Throw New ArgumentNullException("userSession")

			Me.Id = liveId
			Me.UserSession = userSession
			Dim t As New Thread(
				Sub()

					' Every exception from the request or from Fill ends up in e.Error, and
					' LoadCompleted fires on the worker thread in both cases.
					Dim e As AsyncCompletedEventArgs = Nothing
					Try
						Dim s As String = Me.GetContent(New Uri(String.Format(PublishStatusUrlFormat, liveId)))
						Me.Fill(s)
						e = New AsyncCompletedEventArgs(Nothing, False, False)

					Catch ex As Exception
						e = New AsyncCompletedEventArgs(ex, False, False)

					End Try
					Me.OnLoadCompleted(e)

				End Sub)
			t.Start()
		End Sub

		''' <summary>
		''' 放送ステータスを取得し終えたとき発生します。
		''' </summary>
		''' <remarks>
		''' コールバックはバックグラウンドスレッドで発生します。
		''' UI スレッドからアクセス権を取得するには、
		''' System.Threading.SynchronizationContext クラスによる方法を
		''' 開発者が選択するように設計されています。
		''' </remarks>
		Public Event LoadCompleted As EventHandler(Of AsyncCompletedEventArgs)

		''' <summary>
		''' <see cref="LoadCompleted" /> イベントを発生させます。
		''' </summary>
		''' <param name="e">完了イベントの各種データと、非同期アクティビティのキャンセル、
		''' およびエラー情報を消費する場合に使用する、<see cref="AsyncCompletedEventArgs" /> オブジェクト</param>
		Protected Sub OnLoadCompleted(e As AsyncCompletedEventArgs)
			' Runs on the worker thread; with no subscribers, nothing happens.
			RaiseEvent LoadCompleted(Me, e)
		End Sub

#End Region

#Region " Private Methods "

		''' <summary>
		''' 問い合わせ結果を解析して、プロパティーにデータを格納します。
		''' </summary>
		''' <param name="xmlDocumentText">XML ドキュメントを格納している文字列。</param>
		Private Sub Fill(xmlDocumentText As String)
			'* XML をパースする
			Dim doc As XDocument = Nothing
			Try
				doc = XDocument.Parse(xmlDocumentText)
			Catch ex As XmlException
				Throw New NicoVideoException(Nothing, ex)
			End Try

			'* XML をパースして、状態をチェックする
			If doc.<getpublishstatus>.@status.ToUpperInvariant <> _
					"OK" Then
				' Thrown when the status attribute, upper-cased invariantly, is anything but "OK";
				' the exception carries the response's error code and description.
				Throw New NicoVideoException(
					doc.<getpublishstatus>.@status,
					doc.<getpublishstatus>.<error>.<code>.Value,
					doc.<getpublishstatus>.<error>.<description>.Value,
					Nothing)
			End If

			Try
				'* 放送ステータス
				_Token = doc.<getpublishstatus>.<stream>.<token>.Value
				' allow_vote counts as true only for the exact text "1"; a missing element reads
				' as False.
				_AllowVote = doc.<getpublishstatus>.<stream>.<allow_vote>.Value = "1"

				Dim userId = doc.<getpublishstatus>.<user>.<user_id>.Value
				' The user block is optional: without user_id, User stays as it was (Nothing on a
				' fresh instance) and no error is raised.
				If userId IsNot Nothing Then
					_User = New User(New Id(userId))
					_User.IsPremium = doc.<getpublishstatus>.<user>.<is_premium>.Value = "1"
					_User.Name = doc.<getpublishstatus>.<user>.<nickname>.Value
				End If

			Catch ex As Exception
				' Any exception thrown while reading fields is wrapped in NicoVideoException, with
				' the response status and the original exception as the inner exception.
				Throw New NicoVideoException(doc.<getpublishstatus>.@status, Nothing, Nothing, ex)
			End Try
		End Sub

#End Region

	End Class

End Namespace
