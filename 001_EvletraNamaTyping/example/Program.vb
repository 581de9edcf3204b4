''' <summary>Prints the comments of one live program until its connection ends.</summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: EvletraNamaTyping.Example.exe LIVE_ID MAIL PASSWORD")
            Return 2
        End If

        Dim service As New NicoLiveCommentService() With {.Mail = args(1), .Password = args(2)}
        AddHandler service.LiveCommentReceived,
            Sub(sender, e)
                SyncLock service
                    Console.WriteLine("{0,4} {1,-10} {2}{3}", e.Comment.No, e.Comment.UserId, e.Comment.Message, If(e.Comment.IsNG, "  [NG]", ""))
                End SyncLock
            End Sub
        service.Connect(args(0))
        While service.IsConnected
            Threading.Thread.Sleep(100)
        End While
        ' Comments are raised on the thread pool; the last ones may still be on their way.
        Threading.Thread.Sleep(500)
        Console.WriteLine("connection ended")
        Return 0
    End Function
End Module
