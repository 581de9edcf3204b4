''' <summary>
''' ニコニコ動画上の通信において、クライアントとサーバー間で交換されるデータを定義します。
''' </summary>
Public MustInherit Class Message

    ''' <summary>
    ''' 新しいメッセージインスタンスを初期化します。
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' 解析できていない生の文字列データを使用して、新しいメッセージインスタンスを初期化します。
    ''' </summary>
    ''' <param name="rawValue">メッセージが表す文字列値</param>
    Protected Sub New(rawValue As String)
        ' RawValue stays Nothing when the public parameterless constructor is used; only a
        ' derived class can supply the unparsed text, and it is never changed afterwards.
        Me._RawValue = rawValue
    End Sub

    Private _RawValue As String
    ''' <summary>
    ''' 解析できていない生のデータの文字列表現を取得します。
    ''' </summary>
    ''' <returns>生の文字列データ</returns>
    Public ReadOnly Property RawValue() As String
        Get
            Return Me._RawValue
        End Get
    End Property
End Class
