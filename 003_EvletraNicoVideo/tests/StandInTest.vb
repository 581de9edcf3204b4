' Test helper, linked into the tests of all three parts.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts a fresh stand-in of stubs/ for each test and sends every web request of the process
''' through it as the proxy; tests run one at a time, since that proxy is process-wide.
''' </summary>
Public MustInherit Class StandInTest
    Implements IDisposable

    Protected Const CasterMail As String = "caster@example.com"
    Protected Const CasterPassword As String = "caster-pass"
    Protected Const ViewerMail As String = "viewer@example.com"
    Protected Const ViewerPassword As String = "viewer-pass"

    Protected ReadOnly Server As New NicoVideoStub.StubServer(0)

    Protected Sub New()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", Server.Port)
    End Sub

    ''' <summary>Waits up to ten seconds for the condition; False when it never held.</summary>
    Protected Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim watch = Stopwatch.StartNew()
        While Not condition()
            If watch.Elapsed > TimeSpan.FromSeconds(10) Then Return False
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>A session cookie that the stand-in never handed out.</summary>
    Protected Shared Function UnknownSession() As Net.Cookie
        Return New Net.Cookie("user_session", "user_session_0_unknown", "/", ".nicovideo.jp")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class
