''' <summary>Signs in and prints the player status of one live program.</summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        ' Exit codes: 2 for wrong usage, 1 for a failed sign-in or load, 0 for success.
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: EvletraNicoVideo.Example.exe MAIL PASSWORD LIVE_ID")
            Return 2
        End If

        Dim session As Net.Cookie
        ' The Authentication is disposed as soon as the session cookie is taken.
        Using authentication As New Authentication()
            session = authentication.GetUserSession(args(0), args(1))
        End Using
        ' GetUserSession gives Nothing for a wrong password instead of throwing.
        If session Is Nothing Then
            Console.Error.WriteLine("sign-in failed")
            Return 1
        End If

        Try
            Dim status = LiveStreaming.PlayerStatus.Load(New Id(args(2)), session)
            Console.WriteLine("{0}: started {1:u}, {2} visitors, {3} comments, station {4}", args(2), status.StartDateTime, status.VisitorCount, status.CommentCount, status.StationId)
            Console.WriteLine("you: {0} ({1}), {2} seat {3}", status.User.Name, status.User.Id, status.User.RoomLabel, status.User.RoomSeatNo)
            Console.WriteLine("comment server: {0}:{1} thread {2}", status.MessageServer.Address, status.MessageServer.Port, status.MessageServer.Thread)
            Return 0
        Catch ex As NicoVideoException
            Console.Error.WriteLine("{0}: {1} {2}", args(2), ex.Status, ex.ErrorCode)
            Return 1
        End Try
    End Function
End Module
