' Stand-in for the site's servers (see README): the console that starts the proxy and changes
' the site while it runs.
Module Program
    ''' <summary>
    ''' NicoVideoStub PORT. Commands on standard input, one a line: comment LV USER_ID TEXT,
    ''' start LV, end LV, quit. The end of the input also quits.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 8080)
        Using server As New StubServer(port)
            Console.WriteLine("NicoVideoStub: proxy on 127.0.0.1:{0}", server.Port)
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing AndAlso line.Trim() <> "quit"
                Dim words() As String = line.Trim().Split(New Char() {" "c}, 4)
                Dim done As Boolean
                Select Case words(0)
                    Case "comment"
                        done = words.Length = 4 AndAlso server.Site.AddComment(words(1), words(2), words(3))
                    Case "start"
                        done = words.Length = 2 AndAlso server.Site.StartProgram(words(1))
                    Case "end"
                        done = words.Length = 2 AndAlso server.Site.EndProgram(words(1))
                    Case Else
                        done = False
                End Select
                Console.WriteLine(If(done, "ok: ", "refused: ") & line)
                line = Console.ReadLine()
            End While
        End Using
        Return 0
    End Function
End Module
