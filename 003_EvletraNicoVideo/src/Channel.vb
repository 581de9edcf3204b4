''' <summary>
''' ニコニコ動画のチャンネルを表現します。
''' </summary>
Public Class Channel
  Inherits IdObject

  ''' <summary>
  ''' 指定したIDを持つ、新しい<see cref="Channel"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">チャンネルID</param>
  Public Sub New(ByVal id As Id)
    ' The ID is passed to IdObject without a Nothing check. Unlike Community, Channel is not
    ' serializable, and Name and IconUri stay Nothing until assigned.
    MyBase.New(id)
  End Sub

  ''' <summary>
  ''' チャンネルの名前
  ''' </summary>
  Private _Name As String

  ''' <summary>
  ''' チャンネルの名前
  ''' </summary>
  ''' <value>チャンネルの名前</value>
  ''' <returns>チャンネルの名前</returns>
  Public Property Name() As String
    Get
      Return Me._Name
    End Get
    Set(ByVal value As String)
      Me._Name = value
    End Set
  End Property

  ''' <summary>
  ''' チャンネルのアイコンURI
  ''' </summary>
  Private _IconUri As Uri

  ''' <summary>
  ''' チャンネルのアイコンURI
  ''' </summary>
  ''' <value>チャンネルのアイコンURI</value>
  ''' <returns>チャンネルのアイコンURI</returns>
  Public Property IconUri() As Uri
    Get
      Return Me._IconUri
    End Get
    Set(ByVal value As Uri)
      Me._IconUri = value
    End Set
  End Property

End Class
