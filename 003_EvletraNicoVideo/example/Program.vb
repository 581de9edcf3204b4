''' <summary>Prints each program that starts, until the alert connection ends.</summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: EvletraNicoVideo.Example.exe MAIL PASSWORD")
            Return 2
        End If

        ' Using disposes the client once the wait ends.
        Using client As New LiveStreaming.LiveAlertClient()
            AddHandler client.LiveProgramStarted,
                Sub(sender, e)
                    Dim program = e.LiveProgram
                    ' Member-only programs come with an error and no title, so they are checked
                    ' before the error.
                    If program.IsMemberOnly Then
                        Console.WriteLine("{0}: (member only) on {1}", program.Id, program.Station.Id)
                    ElseIf e.Error IsNot Nothing Then
                        Console.WriteLine("{0}: {1}", program.Id, e.Error.Message)
                    Else
                        Console.WriteLine("{0}: {1} on {2} ({3})", program.Id, program.Title, program.Station.Name, program.Station.Id)
                    End If
                End Sub
            ' Set from the ConnectedChanged handler when Connected turns False. The main thread
            ' blocks on it, and the handler is attached before Connect so an early drop is not
            ' missed.
            Dim ended As New Threading.ManualResetEvent(False)
            AddHandler client.ConnectedChanged, Sub(sender, e) If Not client.Connected Then ended.Set()

            client.Connect(args(0), args(1))
            Console.WriteLine("waiting for programs to start")
            ended.WaitOne()
            Console.WriteLine("alert connection ended")
        End Using
        Return 0
    End Function
End Module
