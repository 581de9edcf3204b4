' Downloads and parses the getplayerstatus XML for one live broadcast into read-only values, and
' models the community or channel behind a broadcast. The PlayerStatus constructor sets up the
' base, fetches the response text with GetContent, and passes it to Fill. Fill checks the root
' status attribute, then copies the message server, start time, counts, community ID and user
' details into private fields, and sets Filled last. Every public getter checks Filled first, so
' values can be read only after Fill has finished. Station holds an ID, a name and two URIs, and
' CreateIdObject turns it into a Community or a Channel according to the ID prefix.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq

Namespace LiveStreaming

    ''' <summary>
    ''' <see href="http://live.nicovideo.jp/api/getplayerstatus">getplayerstatus API</see>で取得できるデータを読み込み、表します。
    ''' </summary>
    ''' <remarks></remarks>
    ''' <threadsafety instance="true"><para>インスタンスメンバの安全性に関しては保証されません。</para></threadsafety>
    Public Class PlayerStatus : Inherits IdClientBase

        ''' <summary>
        ''' The live ID fills {0} as the v query parameter through String.Format, so the ID's string
        ''' form is what goes into the request.
        ''' </summary>
        Protected Const PlayerStatusUrlFormat As String = _
            "http://live.nicovideo.jp/api/getplayerstatus?v={0}"

        ''' <summary>
        ''' Becomes True only as the last step of Fill, after every field below has been set;
        ''' RaiseExceptionIfNecessary reads it to guard all public getters.
        ''' </summary>
        Private Filled As Boolean

        Private _User As PlayerStatusUser

        ''' <summary>
        ''' Derived from _StartUnixTime in Fill, so it is always of UTC kind.
        ''' </summary>
        Private _StartDateTime As Date

        Private _StartUnixTime As Int64

        Private _CommentCount As Integer

        Private _VisitorCount As Integer

        ''' <summary>
        ''' Stays Nothing when the response has no default_community or that element is empty.
        ''' </summary>
        Private _StationId As Id

        Private _MessageServer As MessageServer

        ''' <summary>
        ''' 生放送の情報を元に <see cref="PlayerStatus" /> クラスの新しいインスタンスを作成します。
        ''' </summary>
        ''' <param name="id">生放送のID</param>
        ''' <param name="userSession">ユーザーセッションのCookie（ログインが必要ならば）</param>
        ''' <remarks>指定されたCookieは、<see cref="Client" />クラスの<see cref="Client.UserSession" />プロパティを使用します。</remarks>
        Public Sub New(ByVal id As Id, ByVal userSession As System.Net.Cookie)
            ' A VB constructor must call MyBase.New first, so the base has the ID and session
            ' cookie before GetContent is called below.
            MyBase.New(id, userSession)

            Dim Content As String = _
                GetContent(New Uri(String.Format(PlayerStatusUrlFormat, id)))

            ' If Fill throws, the constructor throws too, so neither New nor Load can hand a
            ' half-filled instance to a caller.
            Fill(Content)
        End Sub

        ''' <summary>
        ''' 生放送の情報を取得します。
        ''' </summary>
        ''' <param name="liveId">生放送のID</param>
        ''' <param name="userSession">ユーザーセッションのCookie（ログインが必要ならば）</param>
        ''' <returns>取得された生放送の情報</returns>
        ''' <remarks>指定されたCookieは、<see cref="Client" />クラスの<see cref="Client.UserSession" />プロパティを使用します。</remarks>
        Public Shared Function Load( _
                                ByVal liveId As Id, _
                                ByVal userSession As System.Net.Cookie) _
                                        As PlayerStatus

            ' Same as calling the constructor: the download and parse run synchronously, and any
            ' NicoVideoException from Fill propagates to the caller.
            Return New PlayerStatus(liveId, userSession)
        End Function

        ''' <summary>
        ''' XMLドキュメントテキストを元にプロパティを設定します。
        ''' </summary>
        ''' <param name="xmlDocumentText">getplayerstatus APIのXMLドキュメント</param>
        ''' <remarks></remarks>
        Private Sub Fill(ByVal xmlDocumentText As String)

            ' Declare namespaces for comparison

            Dim XmlNamespace As XNamespace = ""

            ' API namespace

            Dim GetPlayerStatusName As XName = XmlNamespace.GetName("getplayerstatus")

            ' Each XName here is built from the empty namespace, so lookups match the response's
            ' unprefixed element and attribute names exactly, including case.
            Dim StatusName As XName = XmlNamespace.GetName("status")

            Dim ErrorName As XName = XmlNamespace.GetName("error")

            Dim CodeName As XName = XmlNamespace.GetName("code")

            Dim DescriptionName As XName = XmlNamespace.GetName("description")

            Dim MessageServerName As XName = XmlNamespace.GetName("ms")

            Dim AddressName As XName = XmlNamespace.GetName("addr")

            Dim PortName As XName = XmlNamespace.GetName("port")

            Dim ThreadName As XName = XmlNamespace.GetName("thread")

            Dim StreamInfoName As XName = XmlNamespace.GetName("stream")

            Dim StartTimeName As XName = XmlNamespace.GetName("start_time")

            Dim CommentCountName As XName = XmlNamespace.GetName("comment_count")

            Dim WatchCountName As XName = XmlNamespace.GetName("watch_count")

            Dim CommunityName As XName = XmlNamespace.GetName("default_community")

            Dim UserName As XName = XmlNamespace.GetName("user")

            Dim UserIdName As XName = XmlNamespace.GetName("user_id")

            Dim RoomLabelName As XName = XmlNamespace.GetName("room_label")

            Dim RoomSeetNoName As XName = XmlNamespace.GetName("room_seetno")

            Dim UserAgeName As XName = XmlNamespace.GetName("userAge")

            Dim UserSexName As XName = XmlNamespace.GetName("userSex")

            Dim UserPrefectureName As XName = XmlNamespace.GetName("userPrefecture")

            Dim NicknameName As XName = XmlNamespace.GetName("nickname")

            Dim PremiumName As XName = XmlNamespace.GetName("is_premium")

            Dim JoinedName As XName = XmlNamespace.GetName("is_join")

            ' Parse XML into XDocument

            Dim XmlDocument As XDocument = Nothing

            Try

                ' A malformed response becomes a NicoVideoException with the XmlException as its
                ' inner exception; other exceptions from Parse pass through unchanged.
                XmlDocument = XDocument.Parse(xmlDocumentText)

            Catch ex As XmlException

                Throw New NicoVideoException(Nothing, ex)

            End Try

            ' Raise exception if status isn't ok

            If XmlDocument.Elements(GetPlayerStatusName).AttributeValue(StatusName).ToUpperInvariant <> "OK" Then

                ' The status is upper-cased before the comparison, so ok in any casing passes. On
                ' failure, the status text and the code and description under the error element go
                ' into the exception. The VB Value property returns Nothing for an empty element
                ' sequence, so a missing code or description arrives as Nothing instead of failing
                ' here.
                Throw New NicoVideoException(XmlDocument.Elements(GetPlayerStatusName).AttributeValue(StatusName), _
                                             XmlDocument.Elements(GetPlayerStatusName).Elements(ErrorName).Elements(CodeName).Value, _
                                             XmlDocument.Elements(GetPlayerStatusName).Elements(ErrorName).Elements(DescriptionName).Value, _
                                             Nothing)

            End If

            ' Else...
            ' Get information

            Try

                ' Message server

                _MessageServer = _
                    New MessageServer(XmlDocument.Elements(GetPlayerStatusName).Elements(MessageServerName).Elements(AddressName).Value, _
                                        Int32.Parse(XmlDocument.Elements(GetPlayerStatusName).Elements(MessageServerName).Elements(PortName).Value), _
                                        Int64.Parse(XmlDocument.Elements(GetPlayerStatusName).Elements(MessageServerName).Elements(ThreadName).Value))

                ' Start datetime

                _StartUnixTime = _
                    Int64.Parse(XmlDocument.Elements(GetPlayerStatusName).Elements(StreamInfoName).Elements(StartTimeName).Value)

                ' Unix seconds are added to the UTC epoch. For example, a start_time of 90061
                ' gives one day, one hour, one minute and one second after midnight UTC on the
                ' epoch day. A missing or non-numeric start_time makes the Parse above throw, and
                ' the catch below wraps that exception.
                _StartDateTime = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(_StartUnixTime)

                ' Comment count

                _CommentCount = _
                    Int32.Parse(XmlDocument.Elements(GetPlayerStatusName).Elements(StreamInfoName).Elements(CommentCountName).Value)

                ' Watch count

                _VisitorCount = _
                    Int32.Parse(XmlDocument.Elements(GetPlayerStatusName).Elements(StreamInfoName).Elements(WatchCountName).Value)

                ' Community

                Dim StationIdString As String = _
                    XmlDocument.Elements(GetPlayerStatusName).Elements(StreamInfoName).Elements(CommunityName).Value

                ' In VB, Nothing compares equal to an empty string, so both a missing and an empty
                ' default_community skip this branch and leave _StationId as Nothing.
                If StationIdString <> "" Then

                    _StationId = New Id(StationIdString)

                End If

                ' User

                Dim UserElement As IEnumerable(Of XElement) = _
                    XmlDocument.Elements(GetPlayerStatusName).Elements(UserName)

                ' Unlike the optional fields after it, the user ID is required: whatever the Id
                ' constructor throws for a missing or bad user_id is wrapped by the catch below.
                _User = _
                    New PlayerStatusUser(New Id(UserElement.Elements(UserIdName).Value))

                ' Builder is a Friend member of PlayerStatusUser, which lets this assembly set
                ' values that the user object exposes publicly as read-only.
                _User.Builder.RoomLabel = _
                    UserElement.Elements(RoomLabelName).Value

                ' TryParse never throws here. When the element is missing or is not an integer, it
                ' returns False and writes 0, so the seat number, age, sex and prefecture each
                ' default to 0 and the load continues. A property can be the ByRef argument
                ' because VB copies the result back through the setter.
                Int32.TryParse(UserElement.Elements(RoomSeetNoName).Value, _
                                _User.Builder.RoomSeatNo)

                Int32.TryParse(UserElement.Elements(UserAgeName).Value, _
                                _User.Builder.Age)

                Int32.TryParse(UserElement.Elements(UserSexName).Value, _
                                _User.Builder.Sex)

                Int32.TryParse(UserElement.Elements(UserPrefectureName).Value, _
                                _User.Builder.PrefectureId)

                ' Name is inherited from User and is set directly, not through the Builder.
                _User.Name = _
                    UserElement.Elements(NicknameName).Value

                ' Only the exact text 1 counts as True; a missing element (Nothing) or any other
                ' value gives False.
                _User.Builder.IsPremium = _
                    UserElement.Elements(PremiumName).Value = "1"

                _User.Builder.Joined = _
                    UserElement.Elements(JoinedName).Value = "1"

            Catch ex As Exception

                ' Any failure while reading fields becomes a NicoVideoException with the original
                ' exception inside and no code or description; this covers Int32.Parse, a
                ' constructor, or any other call in the Try. Fields assigned before the failure
                ' keep their values, but Filled stays False.
                Throw New NicoVideoException(XmlDocument.Elements(GetPlayerStatusName).AttributeValue(StatusName), Nothing, Nothing, ex)

            End Try

            ' Mark this object as filled

            Filled = True

        End Sub

        ''' <summary>
        ''' <see cref="Fill" /> が呼ばれていないときに例外を送出します。
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub RaiseExceptionIfNecessary()

            ' Filled is set only at the end of a successful Fill, so this throws
            ' InvalidOperationException for any read made before Fill completes.
            If Not Filled Then

                Throw New InvalidOperationException()

            End If

        End Sub

        ''' <summary>
        ''' ユーザー情報を取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property User() As PlayerStatusUser

            Get

                RaiseExceptionIfNecessary()

                Return _User

            End Get

        End Property

        ''' <summary>
        ''' 開始日時を取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property StartDateTime() As Date

            Get

                RaiseExceptionIfNecessary()

                Return _StartDateTime

            End Get

        End Property

        ''' <summary>
        ''' 開始時間をUnix時間で取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property StartUnixTime() As Long

            Get

                RaiseExceptionIfNecessary()

                Return _StartUnixTime

            End Get

        End Property

        ''' <summary>
        ''' コメント数を取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CommentCount() As Integer

            Get

                RaiseExceptionIfNecessary()

                Return _CommentCount

            End Get

        End Property

        ''' <summary>
        ''' 閲覧者数を取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property VisitorCount() As Integer

            Get

                RaiseExceptionIfNecessary()

                Return _VisitorCount

            End Get

        End Property

        ''' <summary>
        ''' コミュニティIDを取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property StationId() As Id

            Get

                RaiseExceptionIfNecessary()

                Return _StationId

            End Get

        End Property

        ''' <summary>
        ''' メッセージサーバーを取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property MessageServer() As MessageServer

            Get

                RaiseExceptionIfNecessary()

                Return _MessageServer

            End Get

        End Property

    End Class

    ''' <summary>
    ''' 生放送の基盤となるコミュニティ、もしくはチャンネルを表します。
    ''' </summary>
    ''' <remarks></remarks>
    ''' <threadsafety instance="true"><para>インスタンスメンバの安全性に関しては保証されません。</para></threadsafety>
    Public Class Station

        ' Field

        Private _Id As Id

        Private _Name As String

        Private _IconUri As Uri

        ''' <summary>
        ''' Kept on Station only: CreateIdObject copies Name and IconUri to the object it builds,
        ''' but not this value.
        ''' </summary>
        Private _Uri As Uri

        ' Properties

        ''' <summary>
        ''' ID を取得します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Id() As Id

            Get

                Return Me._Id

            End Get

        End Property

        ''' <summary>
        ''' コミュニティ、もしくはチャンネルの名前を取得、設定します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Name() As String

            Get

                Return Me._Name

            End Get

            Set(ByVal value As String)

                Me._Name = value

            End Set

        End Property

        ''' <summary>
        ''' コミュニティ、もしくはチャンネルのアイコン URL を取得、設定します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IconUri() As Uri

            Get

                Return Me._IconUri

            End Get

            Set(ByVal value As Uri)

                Me._IconUri = value

            End Set

        End Property

        ''' <summary>
        ''' コミュニティ、もしくはチャンネルの移動 URL を取得、設定します。
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Uri() As Uri

            Get

                Return Me._Uri

            End Get

            Set(ByVal value As Uri)

                Me._Uri = value

            End Set

        End Property

        ' Methods

        ''' <summary>
        ''' <see cref="Station" /> クラスの新しいインスタンスを初期化します。
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' 指定された ID を使用して <see cref="Station" /> クラスの新しいインスタンスを初期化します。
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByVal id As Id)

            ' The parameterless constructor leaves the ID as Nothing, and CreateIdObject then
            ' throws; this overload sets the ID up front.
            Me._Id = id

        End Sub

        ''' <summary>
        ''' この Station 情報を ID オブジェクトに変換して返します。
        ''' </summary>
        ''' <returns>変換されたオブジェクト（変換に成功した場合）もしくは<c>Nothing</c>（変換に失敗した場合）</returns>
        ''' <remarks></remarks>
        Public Function CreateIdObject() As IdObject

            ' A Station without an ID cannot be converted, so this throws
            ' InvalidOperationException; returning Nothing is kept for an unrecognised prefix.
            If Me.Id Is Nothing Then

                ' Null

                Throw New InvalidOperationException()

            End If

            ' Create object

            Select Case Me.Id.Prefix

                ' The prefix picks the concrete type: co builds a Community and ch builds a
                ' Channel. Each gets the same Id, Name and IconUri.
                Case Is = "co"

                    Dim c As New Community(Me.Id)

                    c.Name = Name

                    c.IconUri = IconUri

                    Return c

                Case Is = "ch"

                    Dim c As New Channel(Me.Id)

                    c.Name = Name

                    c.IconUri = IconUri

                    Return c

                Case Else

                    ' Any other prefix, including Nothing, returns Nothing, so callers must check
                    ' the result before using it.
                    Return Nothing

            End Select

        End Function

    End Class

End Namespace
