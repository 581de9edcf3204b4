' Queries the live site's getplayerstatus endpoint for one broadcast and exposes the parsed result
' as read-only properties. LoadAsync stores the Id and session, then on a new thread fetches the
' XML through the inherited GetContent, hands it to Fill, and raises LoadCompleted carrying any
' caught exception. Load turns this into a blocking call by waiting on an event that its handler
' sets. Every property getter checks Filled, which Fill sets only after all fields are written.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq

Namespace LiveStreaming

	''' <summary>
	''' PlayerStatus (Version4) API への問い合わせ結果クラスを表します。
	''' </summary>
	Public Class PlayerStatus
		Inherits IdClientBase

#Region " Constants "

		Protected Const PlayerStatusUrlFormat As String = "http://live.nicovideo.jp/api/getplayerstatus?v={0}"

#End Region

#Region " Private Variables "

		Private Filled As Boolean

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

		Private _User As PlayerStatusUser
		''' <summary>
		''' コメントを行った放送者を表す ID を取得します。
		''' </summary>
		Public ReadOnly Property User As PlayerStatusUser
			Get
				RaiseExceptionIfNecessary()
				Return _User
			End Get
		End Property

		Private _StartDateTime As Date
		Private _StartUnixTime As Long
		''' <summary>
		''' 生放送を開始した日時を取得します。
		''' </summary>
		Public ReadOnly Property StartDateTime As Date
			Get
				RaiseExceptionIfNecessary()
				Return _StartDateTime
			End Get
		End Property
		''' <summary>
		''' 生放送を開始した日時の UNIX 時間を取得します。
		''' </summary>
		Public ReadOnly Property StartUnixTime As Long
			Get
				RaiseExceptionIfNecessary()
				Return _StartUnixTime
			End Get
		End Property

		Private _CommentCount As Integer
		''' <summary>
		''' 送信されてきたコメントの総数を取得します。
		''' </summary>
		Public ReadOnly Property CommentCount As Integer
			Get
				RaiseExceptionIfNecessary()
				Return _CommentCount
			End Get
		End Property

		Private _VisitorCount As Integer
		''' <summary>
		''' 訪問者数を取得します。
		''' </summary>
		Public ReadOnly Property VisitorCount As Integer
			Get
				RaiseExceptionIfNecessary()
				Return _VisitorCount
			End Get
		End Property

		Private _StationId As Id
		''' <summary>
		''' 放送局の ID を取得します。
		''' </summary>
		''' <remarks>
		''' 放送者が放送局に参加していない場合は取得されません。
		''' </remarks>
		Public ReadOnly Property StationId As Id
			Get
				RaiseExceptionIfNecessary()
				Return _StationId
			End Get
		End Property

		Private _MessageServer As MessageServer
		''' <summary>
		''' 参加すべきメッセージサーバーのアドレスを取得します。
		''' </summary>
		Public ReadOnly Property MessageServer As MessageServer
			Get
				RaiseExceptionIfNecessary()
				Return _MessageServer
			End Get
		End Property

#End Region

#Region " Public Methods "

		''' <summary>
		''' 問い合わせをおこない、同期的にプレーヤーステータスを取得します。
		''' </summary>
		''' <param name="liveId">放送の ID を表す <see cref="Id" /> オブジェクト。</param>
		''' <param name="userSession">ログイン中のセッションの <see cref="Cookie" />。</param>
		''' <returns>プレーヤーステータスの情報を表す <see cref="PlayerStatus" /> オブジェクト。</returns>
		Public Shared Function Load(liveId As Id, userSession As Cookie) As PlayerStatus
			Dim instance = New PlayerStatus()
			Dim loaded = New ManualResetEvent(False)
			Dim handledEx As Exception = Nothing

			' The handler is attached before LoadAsync starts the worker thread, so the completion
			' cannot be raised before anyone listens; it records the error and releases the
			' waiting caller.
			AddHandler instance.LoadCompleted,
				Sub(sender As Object, e As AsyncCompletedEventArgs)
					handledEx = e.Error
					loaded.Set()
				End Sub

			' Null arguments throw here synchronously, before WaitOne, so the caller is never left
			' waiting on an event that will not be set.
			instance.LoadAsync(liveId, userSession)

			' Blocks until the worker has raised LoadCompleted, whether the load succeeded or not.
			loaded.WaitOne()
			loaded.Close()

			If handledEx IsNot Nothing Then Throw handledEx

			Return instance
		End Function

		''' <summary>
		''' 非同期にプレーヤーステータスを取得します。
		''' 完了すると <see cref="LoadCompleted" /> イベントが発生します。
		''' </summary>
		''' <param name="liveId">放送の ID を表す <see cref="Id" /> オブジェクト。</param>
		''' <param name="userSession">ログイン中のセッションの <see cref="Cookie" />。</param>
		Public Sub LoadAsync(liveId As Id, userSession As Cookie)
			If liveId Is Nothing Then Throw New ArgumentNullException("liveId")
			If userSession Is Nothing Then Throw New ArgumentNullException("userSession")

			Me.Id = liveId
			Me.UserSession = userSession
			' Every exception from the request or the parse is caught and handed to LoadCompleted
			' through e.Error, so the event fires on both paths and nothing escapes the thread.
			Dim t As New Thread(
				Sub()

					Dim e As AsyncCompletedEventArgs = Nothing
					Try
						Dim s As String = Me.GetContent(New Uri(String.Format(PlayerStatusUrlFormat, liveId)))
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
		''' プレーヤーステータスを取得し終えたとき発生します。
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
			' Handlers run on the worker thread that calls this, not on the thread that called
			' LoadAsync.
			RaiseEvent LoadCompleted(Me, e)
		End Sub

#End Region

#Region " Protected Methods "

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
			If doc.<getplayerstatus>.@status.ToUpperInvariant <> _
					"OK" Then
				' Reached when the status attribute, upper-cased invariantly, is not "OK", so "ok"
				' passes too; the error code and description elements are carried into the
				' exception.
				Throw New NicoVideoException(
					doc.<getplayerstatus>.@status,
					doc.<getplayerstatus>.<error>.<code>.Value,
					doc.<getplayerstatus>.<error>.<description>.Value,
					Nothing)
			End If

			' Any failure while reading fields, such as Integer.Parse on a missing element
			' (ArgumentNullException) or on non-numeric text (FormatException), is rethrown as
			' NicoVideoException with the status, and Filled is not set.
			Try
				'* メッセージサーバー
				_MessageServer = New MessageServer(
					doc.<getplayerstatus>.<ms>.<addr>.Value,
					Integer.Parse(doc.<getplayerstatus>.<ms>.<port>.Value),
					Long.Parse(doc.<getplayerstatus>.<ms>.<thread>.Value))

				'* 放送データ
				_StartUnixTime = Long.Parse(doc.<getplayerstatus>.<stream>.<start_time>.Value)
				' start_time is in Unix seconds and is added to the UTC epoch; for example, 3600
				' gives one hour past the epoch with Kind Utc, not local time.
				_StartDateTime =
					New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(_StartUnixTime)

				_CommentCount = Integer.Parse(doc.<getplayerstatus>.<stream>.<comment_count>.Value)
				_VisitorCount = Integer.Parse(doc.<getplayerstatus>.<stream>.<watch_count>.Value)

				' A missing element gives Nothing, which VB string comparison treats as "", so
				' StationId is left unchanged (Nothing on a fresh instance) when the element is
				' absent or empty.
				If doc.<getplayerstatus>.<stream>.<default_community>.Value <> "" Then
					_StationId = New Id(doc.<getplayerstatus>.<stream>.<default_community>.Value)
				End If

				'* ユーザー情報
				With doc.<getplayerstatus>.<user>
					_User = New PlayerStatusUser(New Id(.<user_id>.Value))
					_User.RoomLabel = .<room_label>.Value
					' These numeric fields are optional: for missing or non-numeric text, TryParse
					' yields 0, which VB copies back into the target, so they never abort the
					' parse the way Integer.Parse does above.
					Integer.TryParse(.<room_seetno>.Value, _User.RoomSeatNo)
					Integer.TryParse(.<userAge>.Value, _User.Age)
					Integer.TryParse(.<userSex>.Value, _User.Sex)
					Integer.TryParse(.<userPrefecture>.Value, _User.PrefectureId)
					_User.Name = .<nickname>.Value
					' Each flag is true only for the exact text "1"; a missing element compares as
					' empty and gives False.
					_User.IsPremium = (.<is_premium>.Value = "1")
					_User.Joined = (.<is_join>.Value = "1")
				End With

			Catch ex As Exception
				Throw New NicoVideoException(doc.<getplayerstatus>.@status,
					Nothing, Nothing, ex)
			End Try

			Me.Filled = True
		End Sub

		''' <summary>
		''' 問い合わせ結果を解析していない場合に例外を発生させます。
		''' </summary>
		Private Sub RaiseExceptionIfNecessary()
			' Filled is true only after Fill has completed; an instance whose load failed or never
			' ran throws here on every property read.
			If Not Me.Filled Then
				Throw New InvalidOperationException()
			End If
		End Sub

#End Region

	End Class

End Namespace
