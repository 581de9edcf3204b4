''' <summary>The jobs that only this version of the library has, or answers in its own way.</summary>
Public Class SiteTests
    Inherits JobTests

    <Fact>
    Public Sub PublishStatusIsTheCastersOnly()
        Dim status = PublishStatus.Load(New Id("lv1"), SignIn(CasterMail, CasterPassword))
        Assert.Equal(32, status.Token.Length)
        Assert.Equal(10, status.VisitorCount)
        Assert.Equal(3, status.CommentCount)
        Assert.True(status.AllowVote)
        ' An account that is not the program's caster gets the failure code notpermitted, and the
        ' exception carries it as ErrorCode.
        Dim ex = Assert.Throws(Of NicoVideoException)(Function() New PublishStatus(New Id("lv1"), SignIn(ViewerMail, ViewerPassword)))
        Assert.Equal("notpermitted", ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub LoadLiveProgramReadsTheEmbedPage()
        Using scrape As New Scrape()
            Dim program = scrape.LoadLiveProgram(New Id("lv1"))
            ' The angle brackets here and the ampersand below come HTML-encoded in the embed page,
            ' so these asserts check that they are decoded.
            Assert.Equal("雑談 <初回>", program.Title)
            Assert.True(program.IsOnAir)
            Assert.Equal(New Id("co1"), program.Station.Id)
            Assert.Equal("テスト & コミュニティ", program.Station.Name)
            Assert.Equal(New Uri("http://icon.nimg.jp/community/co1.jpg"), program.Station.IconUri)
            Assert.Equal("ゆっくり話します", program.Description)
            Assert.False(scrape.LoadLiveProgram(New Id("lv3")).IsOnAir)
        End Using
    End Sub

    <Fact>
    Public Sub VideoClientLoadsTheInfo()
        Dim info = VideoClient.CreateVideoInfo(New Id("sm9"))
        Assert.Equal("テスト動画 & 音楽", info.Title)
        Assert.Equal("一本目の動画", info.Description)
        Assert.Equal(New Uri("http://tn.smilevideo.jp/smile?i=9"), info.ThumbnailUri)
        ' This is 5 minutes 19 seconds, 319 seconds in all; sm10 below checks a length past one
        ' hour.
        Assert.Equal(New TimeSpan(0, 5, 19), info.Duration)
        Assert.Equal({1000, 200, 30}, {info.ViewCount, info.CommentCount, info.MyListCount})

        Using client As New VideoClient()
            client.Connect(New Id("sm10"))
            Assert.Equal(New TimeSpan(1, 15, 3), client.Info.Duration)
            client.Connect()
            Assert.Equal("二本目", client.Info.Title)
        End Using
        Dim ex = Assert.Throws(Of NicoVideoException)(Function() New VideoClient(New Id("sm404")))
        Assert.Equal("NOT_FOUND", ex.ErrorCode)
    End Sub
End Class
