' Holds the details of one live broadcast as a plain, settable data object for the DataContract
' serializer. Every public property is a DataMember backed by a private field, and no setter
' validates or transforms the value. Identity comes from the IdObject base, which the Id and
' String constructors forward to. The parameterless constructor leaves each field at its default
' until the caller fills it.
Imports System.Runtime.Serialization

Namespace LiveStreaming

    ' ライブ放送情報
    <DataContract()> _
    Public Class LiveProgram
        Inherits IdObject

        Private Const LiveProgramUrlFormat As String = "http://live.nicovideo.jp/watch/{0}"

        ''' <summary>
        ''' Title and Description are free text with no length or Nothing checks.
        ''' </summary>
        Private _Title As String

        ''' <summary>
        ''' With DataContract on the class, only members tagged DataMember are written. No Name is
        ''' given, so each serialized name is the property name, and renaming any of these
        ''' properties changes the stored or transmitted shape.
        ''' </summary>
        <DataMember()> _
        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                _Title = value
            End Set
        End Property

        Private _Description As String

        <DataMember()> _
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

        Private _Caster As User

        <DataMember()> _
        Public Property Caster As User
            Get
                Return _Caster
            End Get
            Set(value As User)
                _Caster = value
            End Set
        End Property

        Private _VisitorCount As Integer

        ''' <summary>
        ''' The counts are stored unchecked, so zero and negative values pass through, and a new
        ''' instance reports 0 for both until they are set.
        ''' </summary>
        <DataMember()> _
        Public Property VisitorCount As Integer
            Get
                Return _VisitorCount
            End Get
            Set(value As Integer)
                _VisitorCount = value
            End Set
        End Property

        Private _CommentCount As Integer

        <DataMember()> _
        Public Property CommentCount As Integer
            Get
                Return _CommentCount
            End Get
            Set(value As Integer)
                _CommentCount = value
            End Set
        End Property

        ' 開場時刻
        Private _StartDateTime As Date

        ''' <summary>
        ''' Date is a value type, so an unset StartDateTime holds Date.MinValue rather than Nothing,
        ''' and code reading it cannot tell an unset time from that minimum date.
        ''' </summary>
        <DataMember()> _
        Public Property StartDateTime As Date
            Get
                Return _StartDateTime
            End Get
            Set(value As Date)
                _StartDateTime = value
            End Set
        End Property

        ' 公式タグ
        Private _OfficialTag As String

        <DataMember()> _
        Public Property OfficialTag As String
            Get
                Return _OfficialTag
            End Get
            Set(value As String)
                _OfficialTag = value
            End Set
        End Property

        ' コミュニティ限定？
        Private _IsMemberOnly As Boolean

        ''' <summary>
        ''' The flags are independent Booleans with no cross-checks, so combinations such as
        ''' IsReserved and IsOnAir both True are accepted; each starts as False.
        ''' </summary>
        <DataMember()> _
        Public Property IsMemberOnly As Boolean
            Get
                Return _IsMemberOnly
            End Get
            Set(value As Boolean)
                _IsMemberOnly = value
            End Set
        End Property

        ' 顔出し？
        Private _IsForFace As Boolean

        <DataMember()> _
        Public Property IsForFace As Boolean
            Get
                Return _IsForFace
            End Get
            Set(value As Boolean)
                _IsForFace = value
            End Set
        End Property

        Private _IsForTotsu As Boolean

        <DataMember()> _
        Public Property IsForTotsu As Boolean
            Get
                Return _IsForTotsu
            End Get
            Set(value As Boolean)
                _IsForTotsu = value
            End Set
        End Property

        ' ぱか生向け？
        Private _IsForPark As Boolean

        <DataMember()> _
        Public Property IsForPark As Boolean
            Get
                Return _IsForPark
            End Get
            Set(value As Boolean)
                _IsForPark = value
            End Set
        End Property

        ' 開場中？
        Private _IsReserved As Boolean

        <DataMember()> _
        Public Property IsReserved As Boolean
            Get
                Return _IsReserved
            End Get
            Set(value As Boolean)
                _IsReserved = value
            End Set
        End Property

        ' 放送中？
        Private _IsOnAir As Boolean

        <DataMember()> _
        Public Property IsOnAir As Boolean
            Get
                Return _IsOnAir
            End Get
            Set(value As Boolean)
                _IsOnAir = value
            End Set
        End Property

        ' ページアドレス
        Private _Uri As Uri

        ''' <summary>
        ''' Uri stays Nothing until a caller assigns it; the constructors do not derive it from the
        ''' id.
        ''' </summary>
        <DataMember()> _
        Public Property Uri As Uri
            Get
                Return _Uri
            End Get
            Set(value As Uri)
                _Uri = value
            End Set
        End Property

        ' チャンネル/コミュニティ
        Private _ChannelCommunity As ChannelCommunity

        <DataMember()> _
        Public Property ChannelCommunity As ChannelCommunity
            Get
                Return _ChannelCommunity
            End Get
            Set(value As ChannelCommunity)
                _ChannelCommunity = value
            End Set
        End Property

        ''' <summary>
        ''' Leaves every field at its type's default and the id at whatever the IdObject base's
        ''' parameterless constructor sets.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both id overloads hand the value straight to IdObject; any parsing or checking of the id
        ''' happens there, not here.
        ''' </summary>
        Public Sub New(ByVal liveId As Id)
            MyBase.New(liveId)
        End Sub

        Public Sub New(ByVal liveId As String)
            MyBase.New(liveId)
        End Sub

    End Class

End Namespace
