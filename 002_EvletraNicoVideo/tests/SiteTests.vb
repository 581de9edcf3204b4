Imports System.ComponentModel

''' <summary>The jobs of the library against the stand-in of the site.</summary>
Public Class SiteTests
    Inherits StandInTest

    Private ReadOnly Authentication As New Authentication()

    Private Function SignIn(ByVal mail As String, ByVal password As String) As Cookie
        Return Authentication.GetUserSession(mail, password)
    End Function

    ''' <summary>Runs a LoadAsync and returns what its LoadCompleted carried.</summary>
    Private Shared Function Completed(ByVal start As Action(Of EventHandler(Of AsyncCompletedEventArgs))) As AsyncCompletedEventArgs
        Dim result As AsyncCompletedEventArgs = Nothing
        start(Sub(sender, e) result = e)
        Assert.True(WaitUntil(Function() result IsNot Nothing))
        Return result
    End Function

    <Fact>
    Public Sub GetUserSessionGivesTheCookieForTheRightPasswordOnly()
        Assert.StartsWith("user_session_1001_", SignIn(CasterMail, CasterPassword).Value)
        Assert.Null(SignIn(CasterMail, "wrong"))
    End Sub

    <Fact>
    Public Sub GetLiveAlertTicketSyncAndAsync()
        Assert.StartsWith("nicolive_antenna_", Authentication.GetLiveAlertTicket(ViewerMail, ViewerPassword))
        Dim ex = Assert.Throws(Of NicoVideoException)(Function() Authentication.GetLiveAlertTicket(ViewerMail, "wrong"))
        Assert.Equal("fail", ex.Status)
        Assert.Equal("1", ex.ErrorCode)

        Dim results As New List(Of GetLiveAlertTicketCompletedEventArgs)
        AddHandler Authentication.GetLiveAlertTicketCompleted, Sub(sender, e) results.Add(e)
        Authentication.GetLiveAlertTicketAsync(ViewerMail, ViewerPassword)
        Assert.True(WaitUntil(Function() results.Count = 1))
        Assert.StartsWith("nicolive_antenna_", results(0).Ticket)
        Authentication.GetLiveAlertTicketAsync(ViewerMail, "wrong")
        Assert.True(WaitUntil(Function() results.Count = 2))
        Assert.Equal("1", Assert.IsType(Of NicoVideoException)(results(1).Error).ErrorCode)
    End Sub

    <Fact>
    Public Sub PlayerStatusFillsEveryProperty()
        Dim status = PlayerStatus.Load(New Id("lv1"), SignIn(ViewerMail, ViewerPassword))
        Assert.Equal(New Date(2023, 11, 14, 22, 13, 20, DateTimeKind.Utc), status.StartDateTime)
        Assert.Equal(1700000000L, status.StartUnixTime)
        Assert.Equal(3, status.CommentCount)
        Assert.Equal(11, status.VisitorCount)
        Assert.Equal(New Id("co1"), status.StationId)
        Assert.Equal(2001L, status.MessageServer.Thread)
        With status.User
            Assert.Equal(New Id("1002"), .Id)
            Assert.Equal("視聴者", .Name)
            Assert.Equal("立ち見A列", .RoomLabel)
            Assert.Equal(1, .RoomSeatNo)
            Assert.Equal({20, 2, 27}, {.Age, .Sex, .PrefectureId})
            Assert.False(.IsPremium OrElse .Joined)
        End With

        Dim loaded As New PlayerStatus()
        Dim e = Completed(Sub(handler)
                              AddHandler loaded.LoadCompleted, handler
                              loaded.LoadAsync(New Id("lv1"), SignIn(CasterMail, CasterPassword))
                          End Sub)
        Assert.Null(e.Error)
        Assert.True(loaded.User.IsPremium AndAlso loaded.User.Joined)
        Assert.Equal(2, loaded.User.RoomSeatNo)
    End Sub

    <Fact>
    Public Sub PlayerStatusFailsWithTheErrorCode()
        Assert.Equal("closed", Assert.Throws(Of NicoVideoException)(Function() PlayerStatus.Load(New Id("lv3"), SignIn(ViewerMail, ViewerPassword))).ErrorCode)
        Dim failed As New PlayerStatus()
        Dim e = Completed(Sub(handler)
                              AddHandler failed.LoadCompleted, handler
                              failed.LoadAsync(New Id("lv1"), UnknownSession())
                          End Sub)
        Assert.Equal("notlogin", Assert.IsType(Of NicoVideoException)(e.Error).ErrorCode)
        Assert.Throws(Of InvalidOperationException)(Function() failed.User)
    End Sub

    <Fact>
    Public Sub PublishStatusIsTheCastersOnly()
        Dim status = PublishStatus.Load(New Id("lv1"), SignIn(CasterMail, CasterPassword))
        Assert.Equal(32, status.Token.Length)
        Assert.True(status.AllowVote)
        Assert.Equal(New Id("1001"), status.User.Id)
        Assert.Equal("配信者 & 仲間", status.User.Name)
        Assert.True(status.User.IsPremium)

        Dim viewer As New PublishStatus()
        Dim e = Completed(Sub(handler)
                              AddHandler viewer.LoadCompleted, handler
                              viewer.LoadAsync(New Id("lv1"), SignIn(ViewerMail, ViewerPassword))
                          End Sub)
        Assert.Equal("notpermitted", Assert.IsType(Of NicoVideoException)(e.Error).ErrorCode)
        Assert.Null(viewer.Token)
    End Sub

    <Fact>
    Public Sub WordConfigurationAddsAndRemovesEntries()
        Dim session = SignIn(CasterMail, CasterPassword)
        Dim words = WordConfiguration.Load(New Id("lv1"), session)
        Assert.Equal({"Word", "Id"}, words.NGWords.Select(Function(w) w.SourceType.ToString()))
        Assert.Equal("NGワード", words.NGWords(0).Source)

        words.AddNGWord(New NGWord(NGWordSourceType.Word, "テスト & 語", False, True, 0))
        words.AddNGWordFrom(New LiveCommentMessage("<chat user_id=""u9"" mail=""184"">hi</chat>"))
        Dim loaded As New WordConfiguration()
        Dim e = Completed(Sub(handler)
                              AddHandler loaded.LoadCompleted, handler
                              loaded.LoadAsync(New Id("lv1"), session)
                          End Sub)
        Assert.Null(e.Error)
        Assert.Equal({"NGワード", "anon-bad", "テスト & 語", "u9"}, loaded.NGWords.Select(Function(w) w.Source))
        Assert.True(loaded.NGWords(2).SourceNeedNormalization)
        Assert.Equal(NGWordSourceType.Id, loaded.NGWords(3).SourceType)

        words.RemoveNGWordFrom(New LiveCommentMessage("<chat user_id=""anon-bad"">x</chat>"))
        words.RemoveNGWord(words.NGWords.First(Function(w) w.Source = "テスト & 語"))
        Assert.Equal({"NGワード", "u9"}, words.NGWords.Select(Function(w) w.Source))
        Assert.Equal("NOTLOGIN", Assert.Throws(Of NicoVideoException)(Function() WordConfiguration.Load(New Id("lv1"), UnknownSession())).ErrorCode)
    End Sub

    <Fact>
    Public Sub StreamInfoTellsTitleAndStation()
        Dim info = StreamInfo.Load(New Id("lv1"))
        Assert.Equal("雑談 <初回>", info.Title)
        Assert.Equal("ゆっくり話します", info.Description)
        Assert.Equal("テスト & コミュニティ", info.StationName)
        Assert.Equal(New Uri("http://icon.nimg.jp/community/co1.jpg"), info.StationIconUri)
        Assert.Equal("not_permitted", Assert.Throws(Of NicoVideoException)(Function() New StreamInfo(New Id("lv2"))).ErrorCode)
    End Sub

    <Fact>
    Public Sub ScrapeReadsUserAndProgramPages()
        Using scrape As New Scrape()
            Assert.Equal("配信者 & 仲間", scrape.LoadUser(New Id("1001")).Name)
            Assert.Null(scrape.LoadUser(New Id("999")))

            Dim program = scrape.LoadLiveProgram(New Id("lv1"))
            Assert.Equal("雑談 <初回>", program.Title)
            Assert.True(program.IsOnAir)
            Assert.Equal(New Id("co1"), program.ChannelCommunity.Id)
            Assert.Equal("テスト & コミュニティ", program.ChannelCommunity.Name)
            Assert.Equal(New Uri("http://icon.nimg.jp/community/co1.jpg"), program.ChannelCommunity.IconUri)
            Assert.Equal("ゆっくり話します", program.Description)
            Assert.False(scrape.LoadLiveProgram(New Id("lv3")).IsOnAir)
        End Using
    End Sub

    <Fact>
    Public Sub DefaultListNeedsASession()
        Using client As New MyListClient(SignIn(CasterMail, CasterPassword))
            Dim items = client.GetDefaultList()
            Assert.Equal({New Id("5001"), New Id("5002")}, items.Select(Function(i) i.Id))
            Assert.Equal("最初の動画", items(0).Description)
            Assert.Equal(3, items(0).MyViewCount)
            Assert.Equal(1700000100L, items(0).CreateUnixTime)
            Dim video = Assert.IsType(Of VideoInfo)(items(1).Data)
            Assert.Equal(New Id("sm10"), video.Id)
            Assert.Equal("二本目", video.Title)
        End Using
        Using client As New MyListClient()
            Assert.Equal("NOAUTH", Assert.Throws(Of NicoVideoException)(Function() client.GetDefaultList()).ErrorCode)
        End Using
    End Sub
End Class
