Imports System.Globalization
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' StreamInfo (Version1) API への問い合わせ結果クラスを表します。
''' </summary>
Public Class StreamInfo
	Inherits IdClientBase

#Region " Constants "
	Protected Const StreamInfoUrlFormat As String = "http://live.nicovideo.jp/api/getstreaminfo/{0}"
#End Region

#Region " Constructors "

	''' <summary>
	''' 放送を表す ID を指定して、新しいオブジェクトを初期化します。
	''' </summary>
	''' <param name="liveId">問い合わせ対象の放送を表す ID。</param>
	Public Sub New(liveId As Id)
		MyBase.New(liveId)
		' The constructor performs the request synchronously. Any failure escapes from New, so
		' no instance is returned.
		Me.Fill()
	End Sub

#End Region

#Region " Public Properties "

	Private _Title As String
	''' <summary>
	''' 生放送の SEO 用タイトルを取得します。
	''' </summary>
	Public ReadOnly Property Title As String
		Get
			Return _Title
		End Get
	End Property

	Private _Description As String
	''' <summary>
	''' 生放送の SEO 用説明文を取得します。
	''' </summary>
	Public ReadOnly Property Description As String
		Get
			Return _Description
		End Get
	End Property

	Private _StationName As String
	''' <summary>
	''' 生放送の放送局の名前を取得します。
	''' </summary>
	Public ReadOnly Property StationName As String
		Get
			Return _StationName
		End Get
	End Property

	Private _StationIconUri As Uri
	''' <summary>
	''' 生放送の放送局のアイコン イメージの場所を表す <see cref="Uri" /> を取得します。
	''' </summary>
	Public ReadOnly Property StationIconUri As Uri
		Get
			Return _StationIconUri
		End Get
	End Property

#End Region

#Region " Public Shared Methods "

	''' <summary>
	''' 生放送情報を問い合わせて、生放送の情報を取得します。
	''' </summary>
	''' <param name="liveId">問い合わせ対象の放送を表す ID。</param>
	''' <returns>生放送の情報を表す <see cref="StreamInfo" /> オブジェクト。</returns>
	Public Shared Function Load(liveId As Id) As StreamInfo
		' Same as the constructor. There is no asynchronous path, and no session cookie is set
		' here.
		Return New StreamInfo(liveId)
	End Function

#End Region

#Region " Private Methods "

	''' <summary>
	''' 受信した情報で、プロパティーデータを上書きします。
	''' </summary>
	Private Sub Fill()
		' The ID is placed in the URL path, formatted with InvariantCulture.
		Me.Fill(Me.GetContent(New Uri(String.Format(CultureInfo.InvariantCulture, StreamInfoUrlFormat, Me.Id))))
	End Sub

	''' <summary>
	''' XML ドキュメントを解析します。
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
		If doc.<getstreaminfo>.@status.ToUpperInvariant <> _
				"OK" Then
			Throw New NicoVideoException(
				doc.<getstreaminfo>.@status,
				doc.<getstreaminfo>.<error>.<code>.Value,
				doc.<getstreaminfo>.<error>.<description>.Value,
				Nothing)
		End If


		'* 生放送の情報を読み込む
		_Title = doc.<getstreaminfo>.<streaminfo>.<title>.Value
		_Description = doc.<getstreaminfo>.<streaminfo>.<description>.Value
		_StationName = doc.<getstreaminfo>.<communityinfo>.<name>.Value
		' A missing thumbnail gives Nothing, which New Uri rejects, and a relative address
		' throws UriFormatException. Neither is wrapped in NicoVideoException here.
		_StationIconUri = New Uri(doc.<getstreaminfo>.<communityinfo>.<thumbnail>.Value)

	End Sub

#End Region

End Class
