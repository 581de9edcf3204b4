''' <summary>他のユーザーが作成したニコ動の動画に関する情報を表します。</summary>
Public Class VideoInfo : Inherits IdObject
    Public Sub New(ByVal id As Id)
        MyBase.New(id)
    End Sub

    ''' <summary>このクラスの新しいインスタンスを初期化します。</summary>
    Friend Sub New()
    End Sub

    ''' <summary>動画の説明文を取得します。</summary>
    Public Property Description As String
    ''' <summary>動画のタイトルを取得します。</summary>
    Public Property Title As String
    Public Property ThumbnailUri As Uri
    ''' <summary>
    ''' VideoClient builds this from the minutes:seconds length text.
    ''' </summary>
    Public Property Duration As TimeSpan
    ''' <summary>
    ''' Set by VideoClient from the thumb counters, together with the two below; each stays 0 when
    ''' its counter text does not parse.
    ''' </summary>
    Public Property ViewCount As Integer
    Public Property CommentCount As Integer
    Public Property MyListCount As Integer
    Public Property Uri As System.Uri
End Class
