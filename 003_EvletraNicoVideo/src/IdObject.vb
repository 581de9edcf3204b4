''' <summary>
''' ID情報を持つオブジェクトを実装するための基本機能を提供します。
''' </summary>
Public MustInherit Class IdObject

  ''' <summary>
  ''' IDオブジェクトのID
  ''' </summary>
  Public ReadOnly Property Id() As Id
    Get
      ' Returns Nothing until an ID is set, either by New(id) or later through Builder by code
      ' in this assembly.
      Return Me.Builder.Id
    End Get
  End Property

  ''' <summary>
  ''' ID情報を持つ、新しい<see cref="IdObject"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">オブジェクトのID</param>
  Protected Sub New(ByVal id As Id)
    ' The ID is stored without a Nothing check.
    Me.Builder = New IdObject.InternalBuilder
    Me.Builder.Id = id
  End Sub

  ''' <summary>
  ''' ID情報を持たない、新しい<see cref="IdObject"/>インスタンスを初期化します。
  ''' </summary>
  Protected Friend Sub New()
    Me.Builder = New IdObject.InternalBuilder
  End Sub

  ''' <summary>
  ''' <see cref="IdObject"/>インスタンスの内部状態を構築するためのインターフェイスを提供します。
  ''' </summary>
  ''' <exclude/>
  Friend NotInheritable Class InternalBuilder
    Private _Id As Id
    Public Property Id() As Id
      Get
        Return Me._Id
      End Get
      Set(ByVal value As Id)
        Me._Id = value
      End Set
    End Property
  End Class
  ''' <summary>
  ''' Friend so code in this assembly can set the ID after construction without a public setter.
  ''' </summary>
  Friend Builder As InternalBuilder

End Class
