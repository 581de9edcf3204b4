Imports System.Security.Permissions
Imports System.Runtime.Serialization

''' <summary>
''' ニコニコ動画のコミュニティを表現します。
''' </summary>
<Serializable()> _
Public Class Community
  Inherits IdObject
  Implements ISerializable

  ''' <summary>
  ''' 指定したIDを持つ、新しい<see cref="Community"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">コミュニティID</param>
  Public Sub New(ByVal id As Id)
    MyBase.New(id)
  End Sub

  ''' <summary>
  ''' シリアライズされた情報とコンテキストから新しい<see cref="Community"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="info">必要なデータを保持する<see cref="SerializationInfo"/>インスタンス。</param>
  ''' <param name="context">シリアライズされた情報に関するコンテキスト</param>
  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    ' The parameterless IdObject constructor runs implicitly here, so the Id is set through
    ' Builder from the text that GetObjectData writes.
    If info Is Nothing Then
      Throw New ArgumentNullException("info")
    End If

    Dim idString = info.GetString("Id")
    If idString <> "" Then
      Me.Builder.Id = New Id(idString)
    End If
    Me.Name = info.GetString("Name")

    Dim iconUriString = info.GetString("IconUri")
    ' An empty string stands for no icon, matching what GetObjectData writes.
    If iconUriString <> "" Then
      Me._IconUri = New Uri(iconUriString)
    End If
  End Sub

  ''' <summary>
  ''' シリアライズに必要なデータをシリアライズ情報オブジェクトに追加します。
  ''' </summary>
  ''' <param name="info"><see cref="SerializationInfo"/>フィールド</param>
  ''' <param name="context">この操作の Serialization 先と Deserialization 元を表す<see cref="StreamingContext"/>フィールド。</param>
  <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
  Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
    info.AddValue("Id", If(Me.Id Is Nothing, "", Me.Id.ToString()))
    info.AddValue("Name", Me.Name)
    ' Nothing is written as an empty string; AbsoluteUri keeps the full form so New(Uri) can
    ' rebuild the same address.
    info.AddValue("IconUri", If(Me._IconUri Is Nothing, "", Me._IconUri.AbsoluteUri))
  End Sub


  ''' <summary>
  ''' コミュニティー名
  ''' </summary>
  Private _Name As String

  ''' <summary>
  ''' コミュニティの名前
  ''' </summary>
  ''' <value>コミュニティの名前</value>
  ''' <returns>コミュニティの名前</returns>
  Public Property Name() As String
    Get
      Return Me._Name
    End Get
    Set(ByVal value As String)
      Me._Name = value
    End Set
  End Property

  ''' <summary>
  ''' コミュニティのアイコンURI
  ''' </summary>
  Private _IconUri As Uri

  ''' <summary>
  ''' コミュニティのアイコンURI
  ''' </summary>
  ''' <value>コミュニティのアイコンURI</value>
  ''' <returns>コミュニティのアイコンURI</returns>
  Public Property IconUri() As Uri
    Get
      Return Me._IconUri
    End Get
    Set(ByVal value As Uri)
      Me._IconUri = value
    End Set
  End Property

End Class
