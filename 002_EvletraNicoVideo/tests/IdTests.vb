Public Class IdTests

    <Fact>
    Public Sub IdParsesAndFormats()
        Dim live As New Id("lv124567")
        Assert.Equal("lv", live.Prefix)
        Assert.Equal(124567, live.Number)
        Assert.Equal("lv124567", live.ToString())
        Assert.Null(New Id("66200").Prefix)
        Assert.Equal("co1", New Id("co", 1).ToString())
    End Sub

    <Theory>
    <InlineData("SM9")>
    <InlineData("lv 1")>
    <InlineData("lv2147483648")>
    Public Sub IdRejectsMalformedText(ByVal text As String)
        Assert.Throws(Of ArgumentException)(Function() New Id(text))
    End Sub

    <Fact>
    Public Sub IdComparesPrefixAndNumber()
        Assert.Equal(New Id(66200), New Id("66200"))
        Assert.Equal(New Id("lv1").GetHashCode(), New Id("lv", 1).GetHashCode())
        Assert.NotEqual(New Id("lv1"), New Id("co1"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Id("lv", -1))
    End Sub
End Class
