' Linked into the tests of 002 too: both versions of the library answer these calls alike.

Public Class IdTests

    <Fact>
    Public Sub IdParsesAndFormats()
        ' The letters become Prefix and the digits become Number.
        Dim live As New Id("lv124567")
        Assert.Equal("lv", live.Prefix)
        Assert.Equal(124567, live.Number)
        Assert.Equal("lv124567", live.ToString())
        ' Digits alone give a Nothing prefix.
        Assert.Null(New Id("66200").Prefix)
        ' The number is kept as an integer, so leading zeros are dropped and "sm009" formats as
        ' "sm9".
        Assert.Equal("sm9", New Id("sm009").ToString())
        Assert.Equal("co1", New Id("co", 1).ToString())
    End Sub

    ''' <summary>
    ''' Each text must throw ArgumentException: an uppercase prefix, the prefix abc, an embedded
    ''' space, and 2147483648, which is Integer.MaxValue + 1.
    ''' </summary>
    <Theory>
    <InlineData("SM9")>
    <InlineData("abc1")>
    <InlineData("lv 1")>
    <InlineData("lv2147483648")>
    Public Sub IdRejectsMalformedText(ByVal text As String)
        Assert.Throws(Of ArgumentException)(Function() New Id(text))
    End Sub

    <Fact>
    Public Sub IdComparesPrefixAndNumber()
        ' A number alone equals the same digits parsed from text. Equal ids built in different
        ' ways must hash alike, and the same number with another prefix is unequal.
        Assert.Equal(New Id(66200), New Id("66200"))
        Assert.Equal(New Id("lv1").GetHashCode(), New Id("lv", 1).GetHashCode())
        Assert.NotEqual(New Id("lv1"), New Id("co1"))
        ' A negative number throws ArgumentOutOfRangeException, not ArgumentException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Id("lv", -1))
    End Sub
End Class

''' <summary>
''' The jobs of the library against the stand-in of the site; each version's SiteTests runs them.
''' </summary>
Public MustInherit Class JobTests
    Inherits StandInTest

    ''' <summary>
    ''' Returns Nothing for a wrong password. Return inside Using still disposes the Authentication.
    ''' </summary>
    Protected Function SignIn(ByVal mail As String, ByVal password As String) As Cookie
        Using authentication As New Authentication()
            Return authentication.GetUserSession(mail, password)
        End Using
    End Function

    <Fact>
    Public Sub GetUserSessionGivesTheCookieForTheRightPasswordOnly()
        Dim session = SignIn(CasterMail, CasterPassword)
        Assert.Equal("user_session", session.Name)
        ' The cookie value starts with the user id 1001 of the caster account.
        Assert.StartsWith("user_session_1001_", session.Value)
        Assert.Null(SignIn(CasterMail, "wrong"))
    End Sub

    <Fact>
    Public Sub GetLiveAlertTicketThrowsTheFailStatus()
        Using authentication As New Authentication()
            Assert.StartsWith("nicolive_antenna_", authentication.GetLiveAlertTicket(ViewerMail, ViewerPassword))
            Dim ex = Assert.Throws(Of NicoVideoException)(Function() authentication.GetLiveAlertTicket(ViewerMail, "wrong"))
            Assert.Equal("fail", ex.Status)
            Assert.Equal("1", ex.ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub PlayerStatusFillsEveryProperty()
        Dim status = PlayerStatus.Load(New Id("lv1"), SignIn(ViewerMail, ViewerPassword))
        ' 1700000000 seconds is 19675 days plus 80000 seconds, and 80000 seconds is 22:13:20. Day
        ' 19675 after 1970-01-01 is 2023-11-14, so both properties describe the same UTC instant.
        Assert.Equal(New Date(2023, 11, 14, 22, 13, 20, DateTimeKind.Utc), status.StartDateTime)
        Assert.Equal(1700000000L, status.StartUnixTime)
        Assert.Equal(3, status.CommentCount)
        Assert.Equal(11, status.VisitorCount)
        Assert.Equal(New Id("co1"), status.StationId)
        Assert.Equal("127.0.0.1", status.MessageServer.Address)
        Assert.Equal(2001L, status.MessageServer.Thread)
        With status.User
            Assert.Equal(New Id("1002"), .Id)
            Assert.Equal("視聴者", .Name)
            Assert.Equal("立ち見A列", .RoomLabel)
            Assert.Equal(1, .RoomSeatNo)
            ' Age, Sex and PrefectureId are compared as one array, so any mismatch fails this
            ' single assert.
            Assert.Equal({20, 2, 27}, {.Age, .Sex, .PrefectureId})
            Assert.False(.IsPremium OrElse .Joined)
        End With

        ' The caster signs in to the same program and gets premium, joined, the room label co1 and
        ' seat 2.
        Dim caster = PlayerStatus.Load(New Id("lv1"), SignIn(CasterMail, CasterPassword)).User
        Assert.True(caster.IsPremium AndAlso caster.Joined)
        Assert.Equal("co1", caster.RoomLabel)
        Assert.Equal(2, caster.RoomSeatNo)
    End Sub

    <Theory>
    <InlineData("lv3", "closed")>
    <InlineData("lv2", "require_community_member")>
    <InlineData("lv404", "notfound")>
    Public Sub PlayerStatusThrowsTheErrorCode(ByVal liveId As String, ByVal code As String)
        ' For each row, a valid viewer session still gets status "fail" with the program's own
        ' error code.
        Dim ex = Assert.Throws(Of NicoVideoException)(Function() PlayerStatus.Load(New Id(liveId), SignIn(ViewerMail, ViewerPassword)))
        Assert.Equal("fail", ex.Status)
        Assert.Equal(code, ex.ErrorCode)
        ' The unknown-session check runs on every row, independent of liveId.
        Assert.Equal("notlogin", Assert.Throws(Of NicoVideoException)(Function() PlayerStatus.Load(New Id("lv1"), UnknownSession())).ErrorCode)
    End Sub

    <Fact>
    Public Sub WordConfigurationAddsAndRemovesEntries()
        Dim session = SignIn(CasterMail, CasterPassword)
        Dim words = WordConfiguration.Load(New Id("lv1"), session)
        ' The initial list holds two entries: a word and an id.
        Assert.Equal({"Word", "Id"}, words.NGWords.Select(Function(w) w.SourceType.ToString()))
        Assert.Equal("NGワード", words.NGWords(0).Source)
        Assert.Equal(1700000005L, words.NGWords(0).RegisteredUnixTime)

        ' Adds a command entry, then an id entry taken from the comment's user_id u9.
        words.AddNGWord(New NGWord(NGWordSourceType.Command, "red&size=big#1", False, True, 0))
        words.AddNGWordFrom(New LiveCommentMessage("<chat user_id=""u9"" mail=""184"">hi</chat>"))
        ' An empty word is refused by the server with INVALID_PARAMETER, so the count stays 4: two
        ' initial entries plus two added.
        Assert.Equal("INVALID_PARAMETER", Assert.Throws(Of NicoVideoException)(Sub() words.AddNGWord(New NGWord(NGWordSourceType.Word, "", False, False, 0))).ErrorCode)
        Assert.Equal(4, words.NGWords.Count)
        Dim loaded = WordConfiguration.Load(New Id("lv1"), session).NGWords
        ' A fresh load returns the entries in server order, and the ampersand and hash in the
        ' command survive the round trip.
        Assert.Equal({"NGワード", "anon-bad", "red&size=big#1", "u9"}, loaded.Select(Function(w) w.Source))
        Assert.Equal({"Command", "Id"}, loaded.Skip(2).Select(Function(w) w.SourceType.ToString()))
        ' The second flag given to the command entry comes back as SourceNeedNormalization.
        Assert.True(loaded(2).SourceNeedNormalization)

        ' RemoveNGWordFrom matches the comment's user_id anon-bad against the id entry. The
        ' command is then removed by passing the entry itself.
        words.RemoveNGWordFrom(New LiveCommentMessage("<chat user_id=""anon-bad"">x</chat>"))
        words.RemoveNGWord(words.NGWords.First(Function(w) w.Source = "red&size=big#1"))
        Assert.Equal({"NGワード", "u9"}, words.NGWords.Select(Function(w) w.Source))
        ' A word with the first flag set throws NotSupportedException rather than a
        ' NicoVideoException.
        Assert.Throws(Of NotSupportedException)(Sub() words.AddNGWord(New NGWord(NGWordSourceType.Word, "a.*", True, False, 0)))
        ' This API reports NOTLOGIN in upper case, while PlayerStatus gives notlogin, so each
        ' error code is compared with its own casing.
        Assert.Equal("NOTLOGIN", Assert.Throws(Of NicoVideoException)(Function() WordConfiguration.Load(New Id("lv1"), UnknownSession())).ErrorCode)
    End Sub

    <Fact>
    Public Sub StreamInfoTellsTitleAndStationButNotOfMemberOnlyPrograms()
        ' Load and the constructor are both used. The member-only program lv2 makes the
        ' constructor throw not_permitted.
        Dim info = StreamInfo.Load(New Id("lv1"))
        Assert.Equal("雑談 <初回>", info.Title)
        Assert.Equal("ゆっくり話します", info.Description)
        Assert.Equal("テスト & コミュニティ", info.StationName)
        Assert.Equal(New Uri("http://icon.nimg.jp/community/co1.jpg"), info.StationIconUri)
        Assert.Equal("not_permitted", Assert.Throws(Of NicoVideoException)(Function() New StreamInfo(New Id("lv2"))).ErrorCode)
    End Sub

    <Fact>
    Public Sub LoadUserReadsTheProfilePage()
        Using scrape As New Scrape()
            Assert.Equal("配信者 & 仲間", scrape.LoadUser(New Id("1001")).Name)
            ' An unknown user gives Nothing rather than an exception.
            Assert.Null(scrape.LoadUser(New Id("999")))
        End Using
    End Sub

    <Fact>
    Public Sub DefaultListNeedsASession()
        ' With a session, the default list returns two items. The second item's Data is a
        ' VideoInfo for sm10.
        Using client As New MyListClient(SignIn(CasterMail, CasterPassword))
            Dim items = client.GetDefaultList()
            Assert.Equal({New Id("5001"), New Id("5002")}, items.Select(Function(i) i.Id))
            Assert.Equal("最初の動画", items(0).Description)
            Assert.Equal(3, items(0).MyViewCount)
            Assert.Equal({1700000100L, 1700000200L}, {items(0).CreateUnixTime, items(0).UpdateUnixTime})
            Dim video = Assert.IsType(Of VideoInfo)(items(1).Data)
            Assert.Equal(New Id("sm10"), video.Id)
            Assert.Equal("二本目", video.Title)
        End Using
        Using client As New MyListClient()
            ' Without a session, the same call throws with the code NOAUTH.
            Assert.Equal("NOAUTH", Assert.Throws(Of NicoVideoException)(Function() client.GetDefaultList()).ErrorCode)
        End Using
    End Sub
End Class
