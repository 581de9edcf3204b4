Imports System.Net

''' <summary>
''' ID情報を持つクライアントクラスを実装するための基本機能を提供します。
''' </summary>
Public MustInherit Class IdClientBase
  Inherits ClientBase

  ''' <summary>
  ''' クライアントのID
  ''' </summary>
  Private _Id As Id
  ''' <summary>
  ''' クライアントのID
  ''' </summary>
  ''' <value>クライアントのID</value>
  ''' <returns>クライアントのID</returns>
  Public ReadOnly Property Id() As Id
    Get
      Return Me._Id
    End Get
  End Property


  ''' <summary>
  ''' 新しい<see cref="IdClientBase"/>インスタンスを初期化します。
  ''' </summary>
  Protected Sub New()

  End Sub

  ''' <summary>
  ''' 指定したIDを持つ新しい<see cref="IdClientBase"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">クライアントのID</param>
  Protected Sub New(ByVal id As Id)
    If id Is Nothing Then
      Throw New ArgumentNullException("id")
    End If

    Me._Id = id
  End Sub

  ''' <summary>
  ''' 指定したIDとログインセッションを持つ、新しい<see cref="IdClientBase"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">クライアントのID</param>
  ''' <param name="userSession">ユーザーのログインセッション</param>
  Protected Sub New(ByVal id As Id, ByVal userSession As Cookie)
    ' The base constructor checks userSession first, so a Nothing session throws before id is
    ' checked, and the cookie is already in the container when the id check fails.
    MyBase.New(userSession)

    If id Is Nothing Then
      Throw New ArgumentNullException("id")
    End If

    Me.Construct(id)
  End Sub

  ''' <summary>
  ''' 指定したビデオIDを持つ新しい<see cref="IdClientBase"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">クライアントのID</param>
  Protected Sub Construct(ByVal id As Id)
    ' Unlike the constructors, Construct accepts Nothing without a check.
    Me._Id = id
  End Sub

  ''' <summary>
  ''' 指定したビデオIDとログインセッションを持つ新しい<see cref="IdClientBase"/>インスタンスを初期化します。
  ''' </summary>
  ''' <param name="id">クライアントのID</param>
  ''' <param name="userSession">ユーザーのログインセッション</param>
  Protected Sub Construct(ByVal id As Id, ByVal userSession As Cookie)
    ' The ID is set before the cookie is added, so if Add throws, Id has already changed.
    Me._Id = id
    MyBase.Construct(userSession)
  End Sub
End Class
