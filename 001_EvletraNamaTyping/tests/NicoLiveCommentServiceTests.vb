''' <summary>Live comments of the stand-in's programs through the service.</summary>
Public Class NicoLiveCommentServiceTests
    Inherits StandInTest

    Private ReadOnly Service As New NicoLiveCommentService()
    Private ReadOnly Comments As New List(Of LiveComment)

    Public Sub New()
        AddHandler Service.LiveCommentReceived,
            Sub(sender, e)
                SyncLock Comments
                    Comments.Add(e.Comment)
                End SyncLock
            End Sub
    End Sub

    Private Function Received() As LiveComment()
        SyncLock Comments
            Return Comments.OrderBy(Function(c) c.No).ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub CommentsArriveWithTheirFieldsUntilTheProgramEnds()
        Service.Mail = ViewerMail
        Service.Password = ViewerPassword
        Service.Connect("lv1")
        Assert.True(Service.IsConnected)
        Assert.True(WaitUntil(Function() Received().Length = 3))

        Dim first = Received()(0)
        Assert.Equal("こんにちは & はじめまして", first.Message)
        Assert.Equal("1002", first.UserId)
        Assert.Equal("0", first.Premium)
        Assert.Equal("2001", first.Thread)
        Assert.Equal(New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(1700000010).ToLocalTime(), first.Date)
        Assert.Equal({False, False, True}, Received().Select(Function(c) c.IsNG))

        Assert.True(Server.Site.AddComment("lv1", "1001", "&lt;b&gt; 追加のNGワード"))
        Assert.True(WaitUntil(Function() Received().Length = 4))
        Dim pushed = Received()(3)
        Assert.Equal(4, pushed.No)
        Assert.Equal("<b> 追加のNGワード", pushed.Message)
        Assert.Equal("1", pushed.Premium)
        Assert.True(pushed.IsNG)

        Assert.True(Server.Site.EndProgram("lv1"))
        Assert.True(WaitUntil(Function() Not Service.IsConnected))
    End Sub

    <Theory>
    <InlineData("wrong", "lv1")>
    <InlineData(ViewerPassword, "lv3")>
    <InlineData(ViewerPassword, "lv404")>
    Public Sub NoCommentWithoutSessionOrProgram(ByVal password As String, ByVal liveId As String)
        Service.Mail = ViewerMail
        Service.Password = password
        Service.Connect(liveId)
        Assert.True(WaitUntil(Function() Not Service.IsConnected))
        Assert.Empty(Comments)
    End Sub
End Class
