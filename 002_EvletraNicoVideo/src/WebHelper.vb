''' <summary>Web ページの文字列を扱います。</summary>
Friend Module WebHelper
    Friend Function HtmlDecode(ByVal value As String) As String
        Return Web.HttpUtility.HtmlDecode(value)
    End Function
End Module
