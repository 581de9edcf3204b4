' Holds the per-broadcast user fields from a player status response on top of the inherited User.
' DataContract, together with DataMember on each added property, makes RoomLabel, RoomSeatNo and
' Joined part of its serialized form.
Imports System.Runtime.Serialization

Namespace LiveStreaming

	''' <summary>
	''' 生放送枠のユーザー情報を表します。
	''' </summary>
	<DataContractAttribute()>
	Public NotInheritable Class PlayerStatusUser
		Inherits User

		''' <summary>
		''' 新しいオブジェクトを初期化します。
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' ID を指定して、新しいオブジェクトを初期化します。
		''' </summary>
		Public Sub New(id As Id)
			MyBase.New(id)
		End Sub

		''' <summary>
		''' ID 番号を指定して、新しいオブジェクトを初期化します。
		''' </summary>
		Public Sub New(idNumber As Integer)
			' Lets callers that have only a numeric user ID build the object; the Id receives
			' Nothing for its other argument.
			MyBase.New(New Id(Nothing, idNumber))
		End Sub

		Private _RoomLabel As String
		''' <summary>
		''' 生放送枠の所属する生放送の部屋の名前を取得または設定します。
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute()>
		Public Property RoomLabel As String
			Get
				Return _RoomLabel
			End Get
			Set(value As String)
				_RoomLabel = value
			End Set
		End Property

		Private _RoomSeatNo As Integer
		''' <summary>
		''' 放送中のアリーナの中でのシートナンバーを取得または設定します。
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute()>
		Public Property RoomSeatNo As Integer
			Get
				' PlayerStatus.Fill leaves this at 0 when room_seetno is missing or not a number.
				Return _RoomSeatNo
			End Get
			Set(value As Integer)
				_RoomSeatNo = value
			End Set
		End Property

		Private _Joined As Boolean
		''' <summary>
		''' ユーザーが放送に参加しているかどうか取得または設定します。
		''' </summary>
		<System.Runtime.Serialization.DataMemberAttribute()>
		Public Property Joined As Boolean
			Get
				' PlayerStatus.Fill sets this to true only when is_join is exactly "1".
				Return _Joined
			End Get
			Set(value As Boolean)
				_Joined = value
			End Set
		End Property
	End Class

End Namespace
