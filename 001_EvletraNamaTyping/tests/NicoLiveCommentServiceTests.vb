''' <summary>Live comments of the stand-in's programs through the service.</summary>
Public Class NicoLiveCommentServiceTests
    Inherits StandInTest

    Private ReadOnly Comments As New List(Of LiveComment)

    ''' <summary>A new service, signed in as the viewer with the password, whose comments are collected.</summary>
    Private Function Connect(ByVal password As String, ByVal liveId As String) As NicoLiveCommentService
        Dim service As New NicoLiveCommentService() With {.Mail = ViewerMail, .Password = password}
        AddHandler service.LiveCommentReceived,
            Sub(sender, e)
                SyncLock Comments
                    Comments.Add(e.Comment)
                End SyncLock
            End Sub
        service.Connect(liveId)
        Return service
    End Function

    Private Function Received() As LiveComment()
        SyncLock Comments
            Return Comments.OrderBy(Function(c) c.No).ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub CommentsArriveWithTheirFieldsUntilTheProgramEnds()
        Dim service = Connect(ViewerPassword, "lv1")
        Assert.True(service.IsConnected)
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
        Assert.True(WaitUntil(Function() Not service.IsConnected))
    End Sub

    ''' <summary>
    ''' One stand-in, so one service point of the proxy for every Connect: each failing one ends with
    ''' no comment, and none keeps a connection that the next would wait for.
    ''' </summary>
    <Fact>
    Public Sub ConnectsInARowEachEndAndTheLastReceivesComments()
        For Each failing In {({"wrong", "lv1"}), ({ViewerPassword, "lv3"}), ({ViewerPassword, "lv404"})}
            Dim service = Connect(failing(0), failing(1))
            Assert.True(WaitUntil(Function() Not service.IsConnected), failing(1))
        Next
        Assert.Empty(Comments)
        Connect(ViewerPassword, "lv1")
        Assert.True(WaitUntil(Function() Received().Length = 3))
        ' xunit waits for the worker to complete before the stand-in is disposed.
        Server.Site.EndProgram("lv1")
    End Sub

    ''' <summary>Where test.txt can't be written (here it is a folder), the comments still arrive.</summary>
    <Fact>
    Public Sub CommentsArriveWhereTheWorkingFolderCannotBeWritten()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "test.txt"))
        Dim previous = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            Connect(ViewerPassword, "lv1")
            Assert.True(WaitUntil(Function() Received().Length = 3))
        Finally
            Environment.CurrentDirectory = previous
            IO.Directory.Delete(folder, True)
            Server.Site.EndProgram("lv1")
        End Try
    End Sub

    <Fact>
    Public Sub NoCommentAfterDisconnect()
        Dim service = Connect(ViewerPassword, "lv1")
        Assert.True(WaitUntil(Function() Received().Length = 3))
        service.Disconnect()
        Assert.True(Server.Site.AddComment("lv1", "1001", "after disconnect"))
        Assert.True(WaitUntil(Function() Not service.IsConnected))
        Assert.Equal(3, Received().Length)
    End Sub
End Class
