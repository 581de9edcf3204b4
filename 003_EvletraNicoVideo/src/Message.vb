''' <summary>サーバーから配信されるメッセージの基底クラスです。</summary>
Public MustInherit Class Message
    Public ReadOnly Property RawValue As String

    Protected Sub New(ByVal rawValue As String)
        _RawValue = rawValue
    End Sub

    ''' <summary>
    ''' Leaves RawValue as Nothing for derived types built without raw text.
    ''' </summary>
    Protected Friend Sub New()
    End Sub
End Class
