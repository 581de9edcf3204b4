' Holds one live program's ID plus optional details, and records in a flags value which details
' have been assigned. Each setter stores its value and ORs the matching LiveProgramProperties bit
' into _AvailableProperties; nothing here clears a bit, so a property set to Nothing or zero still
' counts as available. The four Is* properties are views over the Kinds bitmask and write through
' the Kinds setter. Station lives in an InternalBuilder, so code in the same assembly can assign
' it while the public property stays read-only, and Clone uses the flags to choose which details
' to copy.
Imports System.Xml.Serialization

Namespace LiveStreaming
    ''' <summary>
    ''' ニコニコ生放送の放送を表します。
    ''' </summary>
    Public Class LiveProgram
        Inherits IdObject
        Implements ICloneable

        Private Const LiveProgramUrlFormat As String = "http://live.nicovideo.jp/watch/{0}"

        ''' <summary>
        ''' 生放送IDを指定して、<see cref="LiveProgram"/>クラスの新しいインスタンスを初期化します。
        ''' </summary>
        Public Sub New(ByVal liveId As Id)
            MyBase.New(liveId)

            ' Station starts as Nothing; only the two-argument constructor or assembly code
            ' working through Builder sets it.
            Me.Builder = New InternalBuilder()
        End Sub

        ''' <summary>
        ''' 生放送IDとチャンネルIDを指定して、<see cref="LiveProgram"/>クラスの新しいインスタンスを初期化します。
        ''' </summary>
        ''' <param name="liveId">生放送ID（lv1234567等）。</param>
        ''' <param name="stationId">チャンネルID（ch1234567等）。</param>
        ''' <exception cref="System.ArgumentNullException">
        '''     <paramref name="stationId"/> に <b>null</b> が渡されています。
        ''' </exception>
        Public Sub New(ByVal liveId As Id, ByVal stationId As Id)
            ' Chaining runs first, so Builder exists before the null check; a Nothing stationId
            ' still throws before any Station is built.
            Me.New(liveId)

            If stationId Is Nothing Then Throw New ArgumentNullException("stationId")

            Me.Builder.Station = New Station(stationId)
        End Sub

        ''' <summary>
        ''' Friend, so the alert client can set Station while Station stays read-only to the public;
        ''' each constructor creates it.
        ''' </summary>
        Friend Builder As InternalBuilder

        Private _Title As String
        ''' <summary>
        ''' 生放送のタイトルを取得または設定します。
        ''' </summary>
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
                ' The flag is added even when value is Nothing, so available means assigned, not
                ' non-empty.
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Title
            End Set
        End Property

        Private _Description As String
        ''' <summary>
        ''' 生放送の説明を取得または設定します。
        ''' </summary>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Description
            End Set
        End Property

        Private _CasterName As String
        ''' <summary>
        ''' 生放送の放送主の名前を取得または設定します。
        ''' </summary>
        Public Property CasterName() As String
            Get
                Return _CasterName
            End Get
            Set(ByVal value As String)
                _CasterName = value
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.CasterName
            End Set
        End Property

        Private _CasterId As Integer
        ''' <summary>
        ''' 生放送の放送主のIDを取得または設定します。
        ''' </summary>
        Public Property CasterId() As Integer
            Get
                Return _CasterId
            End Get
            Set(ByVal value As Integer)
                _CasterId = value
                ' An unassigned CasterId and an assigned 0 both read as 0; only the CasterId flag
                ' tells them apart.
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.CasterId
            End Set
        End Property

        Private _VisitorCount As Integer
        ''' <summary>
        ''' 生放送の現在の来場者数を取得または設定します。
        ''' </summary>
        Public Property VisitorCount() As Integer
            Get
                Return _VisitorCount
            End Get
            Set(ByVal value As Integer)
                _VisitorCount = value
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.VisitorCount
            End Set
        End Property

        Private _CommentCount As Integer
        ''' <summary>
        ''' 生放送の現在のコメント数を取得または設定します。
        ''' </summary>
        Public Property CommentCount() As Integer
            Get
                Return _CommentCount
            End Get
            Set(ByVal value As Integer)
                _CommentCount = value
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.CommentCount
            End Set
        End Property

        Private _StartDateTime As Date
        ''' <summary>
        ''' 生放送の放送が開始された日時を取得または設定します。
        ''' </summary>
        Public Property StartDateTime() As Date
            Get
                Return _StartDateTime
            End Get
            Set(ByVal value As Date)
                _StartDateTime = value
                ' StartDateTime reads as the default Date until assigned; check the flag rather
                ' than the value.
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.StartDateTime
            End Set
        End Property

        Private _OfficialTag As String
        ''' <summary>
        ''' 生放送放送のニコニコニュースの公式タグを取得または設定します。
        ''' </summary>
        Public Property OfficialTag() As String
            Get
                Return _OfficialTag
            End Get
            Set(ByVal value As String)
                _OfficialTag = value
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.OfficialTag
            End Set
        End Property

        ''' <summary>
        ''' Only ever gains bits: setting Title and then Description leaves Title Or Description.
        ''' </summary>
        Private _AvailableProperties As LiveProgramProperties
        ''' <summary>
        ''' 使用可能なプロパティを表す <see cref="LiveProgramProperties"/> 値のビットの組み合わせを取得します。
        ''' </summary>
        Public ReadOnly Property AvailableProperties() As LiveProgramProperties
            Get
                Return Me._AvailableProperties
            End Get
        End Property

        ''' <summary>
        ''' Holds the bits that IsMemberOnly, IsFace, IsTotsu and IsReserved read and write.
        ''' </summary>
        Private _Kinds As LiveProgramKinds
        ''' <summary>
        ''' 生放送放送の種類を表す <see cref="LiveProgramKinds"/> 値のビットの組み合わせを、取得または設定します。
        ''' </summary>
        Public Property Kinds() As LiveProgramKinds
            Get
                Return _Kinds
            End Get
            Set(ByVal value As LiveProgramKinds)
                _Kinds = value
                ' This setter marks Kinds as available; the Is* setters go through it.
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Kinds
            End Set
        End Property

        ''' <summary>
        ''' 会員限定放送かどうかを取得または設定します。
        ''' </summary>
        <XmlIgnore()>
        Public Property IsMemberOnly() As Boolean
            Get
                ' True only when every bit of MemberOnly is set in _Kinds.
                Return (Me._Kinds And LiveProgramKinds.MemberOnly) = LiveProgramKinds.MemberOnly
            End Get
            Set(ByVal value As Boolean)
                ' Each branch changes only its own bit: with Kinds = MemberOnly Or Face,
                ' IsMemberOnly = False leaves Face. Setting False on a new program still marks
                ' Kinds available with no bits set.
                If value Then
                    Me.Kinds = Me._Kinds Or LiveProgramKinds.MemberOnly
                Else
                    Me.Kinds = Me._Kinds And (Not LiveProgramKinds.MemberOnly)
                End If
            End Set
        End Property

        ''' <summary>
        ''' 顔出し放送かどうかを取得または設定します。
        ''' </summary>
        <XmlIgnore()>
        Public Property IsFace() As Boolean
            Get
                ' The Is* properties are left out of XML serialization; their bits are written
                ' once, inside the serialized Kinds value.
                Return (Me._Kinds And LiveProgramKinds.Face) = LiveProgramKinds.Face
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Me.Kinds = Me._Kinds Or LiveProgramKinds.Face
                Else
                    Me.Kinds = Me._Kinds And (Not LiveProgramKinds.Face)
                End If
            End Set
        End Property

        ''' <summary>
        ''' 凸待ちかどうかを取得または設定します。
        ''' </summary>
        <XmlIgnore()>
        Public Property IsTotsu() As Boolean
            Get
                Return (Me._Kinds And LiveProgramKinds.Totsu) = LiveProgramKinds.Totsu
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Me.Kinds = Me._Kinds Or LiveProgramKinds.Totsu
                Else
                    Me.Kinds = Me._Kinds And (Not LiveProgramKinds.Totsu)
                End If
            End Set
        End Property

        ''' <summary>
        ''' 予約済みの放送かどうかを取得または設定します。
        ''' </summary>
        <XmlIgnore()>
        Public Property IsReserved() As Boolean
            Get
                Return (Me._Kinds And LiveProgramKinds.Reserved) = LiveProgramKinds.Reserved
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    Me.Kinds = Me._Kinds Or LiveProgramKinds.Reserved
                Else
                    Me.Kinds = Me._Kinds And (Not LiveProgramKinds.Reserved)
                End If
            End Set
        End Property

        Private _IsOnAir As Boolean
        ''' <summary>
        ''' 現在放送中であるかどうか（制限中を含まない）を取得または設定します。
        ''' </summary>
        Public Property IsOnAir() As Boolean
            Get
                Return _IsOnAir
            End Get
            Set(ByVal value As Boolean)
                _IsOnAir = value
                ' IsOnAir is separate from Kinds; the alert client sets it True for each program
                ' it announces.
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.IsOnAir
            End Set
        End Property

        Private _Uri As System.Uri
        ''' <summary>
        ''' 生放送番組を放送するチャンネルの <see cref="System.Uri"/> を取得または設定します。
        ''' </summary>
        Public Property Uri() As System.Uri
            Get
                Return Me._Uri
            End Get
            Set(ByVal value As System.Uri)
                Me._Uri = value
                Me._AvailableProperties = Me._AvailableProperties Or LiveProgramProperties.Uri
            End Set
        End Property

        ''' <summary>
        ''' 放送を放送するチャンネルを取得します。
        ''' </summary>
        Public ReadOnly Property Station() As Station
            Get
                ' Nothing for a program built from an ID alone, and for any copy made by Clone.
                Return Me.Builder.Station
            End Get
        End Property

        ''' <summary>
        ''' 現在の <see cref="LiveProgram"/> と同じプロパティを持ち、一部の詳細な情報を失った <see cref="LiveProgram"/> のコピーを作成します。
        ''' </summary>
        ''' <returns><see cref="LiveProgram"/> のコピー。</returns>
        ''' <remarks><see cref="Station"/> は <see cref="ICloneable"/> を実装していないため、コピーすることができません。</remarks>
        Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
            ' The copy gets only flagged properties. Station is not copied.
            Dim result As New LiveProgram(Me.Id)

            ' Each copy goes through the public setter, which sets the same flag on the result, so
            ' the clone's AvailableProperties equals the source's; unflagged values keep a new
            ' instance's defaults.
            If (Me.AvailableProperties And LiveProgramProperties.Title) = LiveProgramProperties.Title Then
                result.Title = Me.Title
            End If

            If (Me.AvailableProperties And LiveProgramProperties.Description) = LiveProgramProperties.Description Then
                result.Description = Me.Description
            End If

            If (Me.AvailableProperties And LiveProgramProperties.CasterName) = LiveProgramProperties.CasterName Then
                result.CasterName = Me.CasterName
            End If

            If (Me.AvailableProperties And LiveProgramProperties.CasterId) = LiveProgramProperties.CasterId Then
                result.CasterId = Me.CasterId
            End If

            If (Me.AvailableProperties And LiveProgramProperties.VisitorCount) = LiveProgramProperties.VisitorCount Then
                result.VisitorCount = Me.VisitorCount
            End If

            If (Me.AvailableProperties And LiveProgramProperties.CommentCount) = LiveProgramProperties.CommentCount Then
                result.CommentCount = Me.CommentCount
            End If

            If (Me.AvailableProperties And LiveProgramProperties.StartDateTime) = LiveProgramProperties.StartDateTime Then
                result.StartDateTime = Me.StartDateTime
            End If

            If (Me.AvailableProperties And LiveProgramProperties.OfficialTag) = LiveProgramProperties.OfficialTag Then
                result.OfficialTag = Me.OfficialTag
            End If

            ' Copying Kinds whole carries all four Is* bits, so they need no separate copy.
            If (Me.AvailableProperties And LiveProgramProperties.Kinds) = LiveProgramProperties.Kinds Then
                result.Kinds = Me.Kinds
            End If

            If (Me.AvailableProperties And LiveProgramProperties.Uri) = LiveProgramProperties.Uri Then
                result.Uri = Me.Uri
            End If

            If (Me.AvailableProperties And LiveProgramProperties.IsOnAir) = LiveProgramProperties.IsOnAir Then
                result.IsOnAir = Me.IsOnAir
            End If

            ' Reference values such as Uri are assigned, not duplicated, so the copy and the
            ' source refer to the same objects.
            Return result
        End Function

        ''' <summary>
        ''' Holds the values of a program that only assembly code may set; Station is the only one.
        ''' </summary>
        Friend NotInheritable Class InternalBuilder
            Public Sub New()
            End Sub

            Private _Station As Station
            Public Property Station() As Station
                Get
                    Return Me._Station
                End Get
                Set(ByVal value As Station)
                    ' No null check; assigning Nothing makes LiveProgram.Station return Nothing.
                    Me._Station = value
                End Set
            End Property
        End Class
    End Class
End Namespace
