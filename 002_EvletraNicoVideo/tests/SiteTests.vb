Imports System.ComponentModel

''' <summary>The jobs that only this version of the library has, or answers in its own way.</summary>
Public Class SiteTests
    Inherits JobTests

    ''' <summary>Runs a LoadAsync and returns what its LoadCompleted carried.</summary>
    Private Shared Function Completed(ByVal start As Action(Of EventHandler(Of AsyncCompletedEventArgs))) As AsyncCompletedEventArgs
        ' The handler only stores the event args. WaitUntil polls until they are set, so a timeout
        ' fails the assert instead of hanging the test.
        Dim result As AsyncCompletedEventArgs = Nothing
        ' start gets the handler and must attach it before starting the load, or a quick
        ' completion would be missed.
        start(Sub(sender, e) result = e)
        Assert.True(WaitUntil(Function() result IsNot Nothing))
        Return result
    End Function

    <Fact>
    Public Sub GetLiveAlertTicketAsyncRaisesTheTicketOrTheError()
        Dim authentication As New Authentication()
        ' The async calls raise GetLiveAlertTicketCompleted even when they fail, so each outcome
        ' is read from the event args and not from an exception.
        Dim results As New List(Of GetLiveAlertTicketCompletedEventArgs)
        AddHandler authentication.GetLiveAlertTicketCompleted, Sub(sender, e) results.Add(e)
        authentication.GetLiveAlertTicketAsync(ViewerMail, ViewerPassword)
        Assert.True(WaitUntil(Function() results.Count = 1))
        Assert.StartsWith("nicolive_antenna_", results(0).Ticket)
        authentication.GetLiveAlertTicketAsync(ViewerMail, "wrong")
        Assert.True(WaitUntil(Function() results.Count = 2))
        ' A wrong password arrives in Error as a NicoVideoException with code "1", the same code
        ' that the synchronous call throws.
        Assert.Equal("1", Assert.IsType(Of NicoVideoException)(results(1).Error).ErrorCode)
        ' With the server disposed, the third call fails at the network level, so Error holds a
        ' WebException.
        Server.Dispose()
        authentication.GetLiveAlertTicketAsync(ViewerMail, ViewerPassword)
        Assert.True(WaitUntil(Function() results.Count = 3))
        Assert.IsType(Of WebException)(results(2).Error)
    End Sub

    <Fact>
    Public Sub PlayerStatusLoadAsyncCompletesWithTheStatusOrTheError()
        Dim loaded As New PlayerStatus()
        Dim e = Completed(Sub(handler)
                              AddHandler loaded.LoadCompleted, handler
                              loaded.LoadAsync(New Id("lv1"), SignIn(CasterMail, CasterPassword))
                          End Sub)
        Assert.Null(e.Error)
        Assert.Equal("配信者 & 仲間", loaded.User.Name)

        Dim failed As New PlayerStatus()
        e = Completed(Sub(handler)
                          AddHandler failed.LoadCompleted, handler
                          failed.LoadAsync(New Id("lv1"), UnknownSession())
                      End Sub)
        ' An unknown session gives the error code notlogin.
        Assert.Equal("notlogin", Assert.IsType(Of NicoVideoException)(e.Error).ErrorCode)
        ' After a failed load, reading User throws InvalidOperationException and does not return
        ' Nothing.
        Assert.Throws(Of InvalidOperationException)(Function() failed.User)
    End Sub

    <Fact>
    Public Sub PublishStatusIsTheCastersOnly()
        Dim status = PublishStatus.Load(New Id("lv1"), SignIn(CasterMail, CasterPassword))
        ' The caster's token is checked only for its length of 32 characters.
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
        ' A viewer's load fails with notpermitted, and Token stays Nothing.
        Assert.Equal("notpermitted", Assert.IsType(Of NicoVideoException)(e.Error).ErrorCode)
        Assert.Null(viewer.Token)
    End Sub

    <Fact>
    Public Sub WordConfigurationLoadAsyncSeesAnEscapedWord()
        Dim session = SignIn(CasterMail, CasterPassword)
        ' The word is added through a synchronously loaded configuration. A fresh instance then
        ' loads asynchronously, so the word must come back from the server with the ampersand in
        ' its original form.
        WordConfiguration.Load(New Id("lv1"), session).AddNGWord(New NGWord(NGWordSourceType.Word, "テスト & 語", False, False, 0))
        Dim loaded As New WordConfiguration()
        Dim e = Completed(Sub(handler)
                              AddHandler loaded.LoadCompleted, handler
                              loaded.LoadAsync(New Id("lv1"), session)
                          End Sub)
        Assert.Null(e.Error)
        Assert.Equal("テスト & 語", loaded.NGWords.Last().Source)
    End Sub

    <Fact>
    Public Sub LoadLiveProgramReadsTheEmbedPage()
        Using scrape As New Scrape()
            ' Scrape reads title, community and description from the embed page. lv3 comes back as
            ' not on air rather than throwing.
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
End Class
