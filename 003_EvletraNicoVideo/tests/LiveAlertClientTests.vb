''' <summary>Live alerts from the stand-in's alert server.</summary>
Public Class LiveAlertClientTests
    Inherits StandInTest

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test has its own client, and the handlers
    ''' are attached before any Connect.
    ''' </summary>
    Private ReadOnly Client As New LiveAlertClient()
    Private ReadOnly Previews As New List(Of PreviewLiveProgramStartEventArgs)
    Private ReadOnly Started As New List(Of LiveProgramStartedEventArgs)
    Private ReadOnly ConnectedChanges As New List(Of Boolean)

    Public Sub New()
        AddHandler Client.LiveProgramPreviewStart, Sub(sender, e) Keep(Previews, e)
        AddHandler Client.LiveProgramStarted, Sub(sender, e) Keep(Started, e)
        ' Connected is read when the event is raised, so the list records each transition's new
        ' state.
        AddHandler Client.ConnectedChanged, Sub(sender, e) Keep(ConnectedChanges, Client.Connected)
    End Sub

    ''' <summary>The events come from the client's reading thread.</summary>
    Private Shared Sub Keep(Of T)(ByVal list As List(Of T), ByVal item As T)
        ' Events arrive on the client's reading thread while the test thread reads the lists, so
        ' both sides lock the list.
        SyncLock list
            list.Add(item)
        End SyncLock
    End Sub

    Private Function StartedIds() As String()
        ' Returns a snapshot taken under the lock, so WaitUntil never enumerates a list that is
        ' being changed.
        SyncLock Started
            Return Started.Select(Function(e) e.LiveProgram.Id.ToString()).ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub ConnectWithAccountReportsRecentAndNewPrograms()
        ' The third argument is 2, and lv1 and lv2 arrive as started programs.
        Client.Connect(ViewerMail, ViewerPassword, 2)
        Assert.True(WaitUntil(Function() StartedIds().Length = 2))
        Assert.Equal({"lv1", "lv2"}, StartedIds())

        Dim first = Started(0)
        Assert.Null(first.Error)
        Assert.Equal("雑談 <初回>", first.LiveProgram.Title)
        Assert.Equal("ゆっくり話します", first.LiveProgram.Description)
        Assert.Equal(New Id("co1"), first.LiveProgram.Station.Id)
        Assert.Equal("テスト & コミュニティ", first.LiveProgram.Station.Name)
        Assert.Equal(1001, first.LiveProgram.CasterId)
        Assert.True(first.LiveProgram.IsOnAir)

        ' A member-only program still raises LiveProgramStarted, with a not_permitted error and no
        ' title.
        Dim memberOnly = Started(1)
        Assert.True(memberOnly.LiveProgram.IsMemberOnly)
        Assert.Equal("not_permitted", CType(memberOnly.Error, NicoVideoException).ErrorCode)
        Assert.Null(memberOnly.LiveProgram.Title)

        ' Starting lv3 on the server pushes a third start. Previews reaches 3, one for each
        ' started program.
        Assert.True(Server.Site.StartProgram("lv3"))
        Assert.True(WaitUntil(Function() StartedIds().Length = 3))
        Assert.Equal("これから始まる放送", Started(2).LiveProgram.Title)
        Assert.Equal(3, Previews.Count)

        ' Close raises ConnectedChanged once more, so the recorded states are exactly True then
        ' False.
        Client.Close()
        Assert.True(WaitUntil(Function() ConnectedChanges.Count = 2))
        Assert.Equal({True, False}, ConnectedChanges)
    End Sub

    <Fact>
    Public Sub HandledPreviewSkipsTheStartedEvent()
        ' This handler runs after the constructor's handler, so the preview is still recorded
        ' before Handled is set. Setting Handled stops every LiveProgramStarted.
        AddHandler Client.LiveProgramPreviewStart, Sub(sender, e) e.Handled = True
        Client.Connect()
        Assert.True(WaitUntil(Function() Previews.Count = 1))
        Assert.Equal(New Id("lv2"), Previews(0).LiveProgram.Id)
        Server.Site.StartProgram("lv3")
        Assert.True(WaitUntil(Function() Previews.Count = 2))
        Assert.Empty(Started)
    End Sub

    <Fact>
    Public Sub ServerClosingTheConnectionEndsIt()
        Client.Connect()
        Assert.True(WaitUntil(Function() Started.Count = 1))
        ' The server closing the socket ends the connection and raises ConnectedChanged with
        ' False.
        Server.Dispose()
        Assert.True(WaitUntil(Function() Not Client.Connected))
        Assert.Equal({True, False}, ConnectedChanges)
    End Sub

    ''' <summary>Close comes before the reading thread has opened its socket, which then reads nothing.</summary>
    <Fact>
    Public Sub CloseRightAfterConnectEndsTheConnection()
        Client.Connect()
        Client.Close()
        ' The pause gives the reading thread time to run. No preview arrives, and the states are
        ' still one True and one False.
        Threading.Thread.Sleep(1000)
        Assert.Empty(Previews)
        Assert.Equal({True, False}, ConnectedChanges)
    End Sub

    <Fact>
    Public Sub ConnectRefusesBadCallsAndAccounts()
        ' 201 and -1 are both rejected with ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Client.Connect(201))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Client.Connect(ViewerMail, ViewerPassword, -1))
        ' A wrong password throws the ticket error with code "1" and leaves the client
        ' unconnected.
        Assert.Equal("1", Assert.Throws(Of NicoVideoException)(Sub() Client.Connect(ViewerMail, "wrong")).ErrorCode)
        Assert.False(Client.Connected)

        Client.Connect()
        ' A second Connect while connected throws InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() Client.Connect())
        ' Dispose ends the connection. Any later Connect throws ObjectDisposedException.
        Client.Dispose()
        Assert.False(Client.Connected)
        Assert.Throws(Of ObjectDisposedException)(Sub() Client.Connect())
    End Sub
End Class
