' Reads the comment stream of a live broadcast and raises LiveCommentReceived once for each chat
' comment. Connect starts one BackgroundWorker per broadcast id. The worker signs in for cookies,
' fetches the NG word list and the player status over HTTP, then opens a TCP connection to the
' message server named in that status. It splits the byte stream into zero-terminated XML messages
' and turns each chat element into a LiveComment flagged against the NG words. It hands each
' comment over through ReportProgress, so the event is raised from ProgressChanged. Workers and
' NgWord are shared by every connection, and Disconnect only asks the workers to stop.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports System.Threading
Imports System.Web

Public Class NicoLiveCommentService

    ''' <summary>
    ''' Raised from Worker_ProgressChanged, so handlers run wherever BackgroundWorker delivers
    ''' progress, which is the thread that called Connect if that thread has a synchronization
    ''' context.
    ''' </summary>
    Public Event LiveCommentReceived As EventHandler(Of LiveCommentEventArgs)

    ''' <summary>
    ''' One entry per Connect call, removed in Worker_RunWorkerCompleted; IsConnected is true while
    ''' any worker has not yet completed.
    ''' </summary>
    Private Workers As List(Of BackgroundWorker) = New List(Of BackgroundWorker)
    ''' <summary>
    ''' Written by every worker's DoWork, so with several connections each parse replaces the list
    ''' and all of them filter against whichever list was parsed last.
    ''' </summary>
    Private NgWord As XDocument

    ''' <summary>The account that GetCookies signs in with.</summary>
    Public Property Mail As String
    ''' <summary>
    ''' Read on the worker thread each time a connection signs in, so the values at that moment are
    ''' the ones posted.
    ''' </summary>
    Public Property Password As String

    Protected Overridable Sub OnLiveCommentReceived(e As LiveCommentEventArgs)
        RaiseEvent LiveCommentReceived(Me, e)
    End Sub

    ''' <summary>
    ''' lv is passed to DoWork as e.Argument and placed in both API URLs; each call opens a separate
    ''' connection even for an id already connected.
    ''' </summary>
    Public Sub Connect(lv As String)
        Dim Worker As BackgroundWorker = New BackgroundWorker
        Worker.WorkerSupportsCancellation = True
        Worker.WorkerReportsProgress = True

        AddHandler Worker.DoWork, AddressOf Worker_DoWork
        AddHandler Worker.ProgressChanged, AddressOf Worker_ProgressChanged
        AddHandler Worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted

        Workers.Add(Worker)

        Worker.RunWorkerAsync(lv)
    End Sub

    ''' <summary>
    ''' Only requests cancellation; workers leave Workers when they complete, so IsConnected stays
    ''' true until the blocked reads return.
    ''' </summary>
    Public Sub Disconnect()
        For Each Worker In Workers
            Worker.CancelAsync()
        Next
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return Workers.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Every failure path returns without raising anything, so the worker simply completes and the
    ''' caller sees only that IsConnected turns false.
    ''' </summary>
    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim lv = DirectCast(e.Argument, String)

        Dim Cookies = GetCookies()

        Dim ngWordContent As String = GetContent(New Uri(String.Format("http://watch.live.nicovideo.jp/api/configurengword?video={0}&mode=get", lv)), Cookies)
        ' GetContent returns an empty string for any failure, so an empty result here means the
        ' request did not succeed.
        If ngWordContent = "" Then
            Return
        End If
        Try
            NgWord = XDocument.Parse(ngWordContent)
        Catch ex As Exception
            Return
        End Try
        If NgWord.<response_ngword>.@status = "fail" Then
            Return
        End If

        Dim playerStatusContent As String = GetContent(New Uri("http://live.nicovideo.jp/api/getplayerstatus?v=" & lv), Cookies)
        If playerStatusContent = "" Then
            Return
        End If

        Try
            Dim xml As XDocument = XDocument.Parse(playerStatusContent)
            If xml.<getplayerstatus>.@status = "fail" Then
                Return
            End If

            Dim hostname As String = xml.<getplayerstatus>.<ms>.<addr>.Value
            Dim st As String = xml.<getplayerstatus>.<ms>.<port>.Value
            Dim port As Integer
            ' An empty port leaves port at 0, which the check below treats the same as a failed
            ' lookup.
            If st <> "" Then
                port = Integer.Parse(st)
            End If
            Dim thread As String = xml.<getplayerstatus>.<ms>.<thread>.Value
            If port = 0 Then
                Return
            End If

            ' Blocks for the life of the TCP connection; DoWork, and with it the worker, ends only
            ' when this returns.
            CommentGettingProcedure(hostname, port, thread, Cookies, DirectCast(sender, BackgroundWorker))
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' The cast holds because CommentParsingProcedure is the only caller of ReportProgress and
    ''' always passes a LiveComment.
    ''' </summary>
    Private Sub Worker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Dim TmpComm As LiveComment = DirectCast(e.UserState, LiveComment)
        ' マルチスレッドでのUIの変更はスレッドセーフじゃないから注意してください。
        ' ここで変更できないUIは、Worker_ProgressChangedがスレッドセーフになるように変更する必要があります。
        OnLiveCommentReceived(New LiveCommentEventArgs(TmpComm))
    End Sub

    ''' <summary>
    ''' Removing the worker here is what lets IsConnected become false once the last connection
    ''' ends.
    ''' </summary>
    Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim Worker As BackgroundWorker = DirectCast(sender, BackgroundWorker)

        Workers.Remove(Worker)

        RemoveHandler Worker.DoWork, AddressOf Worker_DoWork
        RemoveHandler Worker.ProgressChanged, AddressOf Worker_ProgressChanged
        RemoveHandler Worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
    End Sub

    ''' <summary>
    ''' Posts Mail and Password as a multipart form to the login URL with a fresh CookieContainer,
    ''' then returns the cookies that container holds for the request URI. A WebException leaves the
    ''' result Nothing.
    ''' </summary>
    Private Function GetCookies() As CookieCollection
        Const domain As String = "https://secure.nicovideo.jp/secure/login?site=niconico"
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(domain), HttpWebRequest)
        request.Method = "POST"
        Dim PostData As PostData = New PostData()
        PostData.Add("mail", Mail)
        PostData.Add("password", Password)
        '' ContentTypeにmultipart/form-dataとバウンダリーのヘッダーを設定する
        request.ContentType = "multipart/form-data; boundary=" & PostData.Boundary
        request.CookieContainer = New CookieContainer()

        '' MemoryStreamに書き込んだバイナリデータを取得する
        Dim bytes As Byte() = PostData.ToBytes()
        ' The body has to be written and the stream closed before GetResponse, which sends the
        ' request.
        Using stream As Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using

        Dim cookies As CookieCollection = Nothing
        Try
            Using response As WebResponse = request.GetResponse()
                cookies = request.CookieContainer.GetCookies(request.RequestUri)
            End Using
        Catch ex As WebException
            ' WebExceptionのStatusCodeを参照すれば"4xx"だとか"5xx"だとかがわかるので
            ' 404とかだったらリトライするとか考慮できる
        End Try

        Return cookies
    End Function

    ''' <summary>
    ''' Each call builds a new request with its own container holding the given cookies and reads
    ''' the body as UTF-8. Any exception is swallowed and yields an empty string.
    ''' </summary>
    Private Function GetContent(ByVal uri As Uri, ByVal cookies As CookieCollection) As String
        'HttpWebRequestの作成
        Dim req As HttpWebRequest = DirectCast(WebRequest.Create(uri), HttpWebRequest)

        'Cookieの設定
        req.CookieContainer = New CookieContainer()
        req.CookieContainer.Add(cookies)

        'サーバーからの応答を受信するためのHttpWebResponseを取得
        Dim content As String = ""
        Try
            Dim res As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)

            Using resStream As Stream = res.GetResponseStream()
                Using sr As New StreamReader(resStream, System.Text.Encoding.UTF8)
                    content = sr.ReadToEnd()
                End Using
            End Using
        Catch ex As WebException
        Catch ex As Exception
        End Try

        Return content
    End Function

    ''' <summary>
    ''' Sends the thread request as one XML tag followed by a zero byte, the same terminator the
    ''' incoming messages are split on below.
    ''' </summary>
    Private Sub CommentGettingProcedure(hostname As String, port As Integer, thread As String, cookies As CookieCollection, worker As BackgroundWorker)
        Const headtext As String = "<thread thread=""{0}"" version=""20061206"" res_from=""-10"" />" & Chr(0)
        Dim writed As String = String.Format(headtext, thread)
        Dim writeb As Byte() = encoding.UTF8.GetBytes(writed)

        Dim cli As TcpClient = New TcpClient(hostname, port)

        Using ns = cli.GetStream()
            ns.Write(writeb, 0, writeb.Length)

            Dim resSize As Integer
            Dim resText As String = ""
            Dim tmpbuf As List(Of Byte) = New List(Of Byte)()
            Dim afterTagEnd As Boolean
            While True
                ' Declaring resb(1413) gives 1414 bytes, and a new buffer is made on each pass.
                Dim resb(1413) As Byte

                resSize = ns.Read(resb, 0, resb.Length)
                ' Read returns 0 once the server closes the connection, and Disconnect sets
                ' CancellationPending, which is seen at the next read. Either ends the loop and
                ' lets the worker complete.
                If resSize < 1 OrElse worker.CancellationPending Then
                    Exit While
                End If
                ' The copy in test.txt is only for debugging: a folder that can't be written, or
                ' another connection writing at once, must not end this connection.
                Try
                    ' Append is False, so the file holds only the latest buffer, all 1414 bytes
                    ' including any beyond resSize.
                    My.Computer.FileSystem.WriteAllBytes("test.txt", resb, False)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try

                ' A message ends only at a zero byte that directly follows ">" (&H3E), and that
                ' terminator is not kept. tmpbuf and afterTagEnd persist across reads, so a message
                ' split between two reads is joined.
                For i As Integer = 0 To resSize - 1
                    ' Example: the bytes of <chat>hi</chat> followed by 0 arrive; the final ">"
                    ' sets afterTagEnd, so the 0 ends the message. A zero that follows any other
                    ' byte is kept in tmpbuf as data.
                    If afterTagEnd AndAlso resb(i) = 0 Then
                        resText = encoding.UTF8.GetString(tmpbuf.ToArray())

                        CommentParsingProcedure(resText, worker)

                        tmpbuf.Clear()
                        afterTagEnd = False
                    Else
                        If resb(i) = &H3E Then
                            afterTagEnd = True
                        Else
                            afterTagEnd = False
                        End If
                        tmpbuf.Add(resb(i))
                    End If
                Next

                If resSize < 1413 Then
                    resText = ""
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Handles one complete message. Elements other than chat are ignored, and any parse failure,
    ''' such as a missing no or date attribute, drops the message silently.
    ''' </summary>
    Private Sub CommentParsingProcedure(text As String, worker As BackgroundWorker)
        Try
            If text = "" Then
                Return
            End If

            Dim el As XElement = XElement.Parse(text)
            If el.Name = "chat" Then
                Dim comment As LiveComment = New LiveComment()
                comment.Message = HttpUtility.HtmlDecode(el.Value)
                comment.No = Integer.Parse(el.@no)
                comment.Premium = el.@premium
                comment.Thread = el.@thread
                comment.UserId = el.@user_id
                ' date is in seconds since 1970-01-01 UTC; for example 60 gives 00:01:00 UTC on
                ' that day, then converted to local time.
                comment.Date = (New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).AddSeconds(Integer.Parse(el.@date)).ToLocalTime()

                ' Only ngclient entries whose type is word are checked, each source being used as
                ' a regular expression; the first match flags the comment, and flagged comments
                ' are still reported.
                For Each e In NgWord...<ngclient>
                    If e.<type>.Value = "word" AndAlso
                        Regex.IsMatch(comment.Message, e.<source>.Value) Then
                        comment.IsNG = True
                        Exit For
                    End If
                Next

                ' Each comment is reported through the worker of its own connection.
                worker.ReportProgress(0, comment)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a multipart/form-data body in memory: each Add appends one part opened by the
    ''' boundary, and ToBytes returns those parts followed by the closing delimiter.
    ''' </summary>
    Private Class PostData
        Implements IDisposable

        Private ReadOnly MemoryStream As MemoryStream = New MemoryStream()
        Private disposedValue As Boolean

        Private ReadOnly _boundary As String
        Public ReadOnly Property Boundary() As String
            Get
                Return _boundary
            End Get
        End Property

        Public Sub New()
            ' The boundary is a run of dashes plus Environment.TickCount, so two instances made
            ' within the same tick share it.
            _boundary = "--------------------" & Environment.TickCount.ToString()
        End Sub

        Public Sub Add(ByVal name As String, ByVal value As String)
            Dim sb As StringBuilder = New StringBuilder()
            sb.Append("--" & Boundary & vbCrLf)
            sb.Append(String.Format("Content-Disposition: form-data; name=""{0}""", name) & vbCrLf & vbCrLf)
            sb.Append(value & vbCrLf)
            Dim text As String = sb.ToString()
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            MemoryStream.Write(buffer, 0, buffer.Length)
        End Sub

        ''' <summary>
        ''' Disposing the BinaryReader also closes the passed stream. If it holds fewer than size
        ''' bytes, ReadBytes returns a shorter array and the Write call throws.
        ''' </summary>
        Public Sub Add(ByVal name As String, ByVal stream As Stream, ByVal size As Integer, ByVal file As String, ByVal contentType As String)
            Dim sb As StringBuilder = New StringBuilder()
            sb.Append("--" & Boundary & vbCrLf)
            sb.Append(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""", name, file) & vbCrLf)
            sb.Append(String.Format("Content-Type: {0}", contentType) & vbCrLf & vbCrLf)
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(sb.ToString())
            MemoryStream.Write(buffer, 0, buffer.Length)

            Using br As BinaryReader = New BinaryReader(stream)
                MemoryStream.Write(br.ReadBytes(size), 0, size)
            End Using

            MemoryStream.Write(System.Text.Encoding.ASCII.GetBytes(vbCrLf), 0, vbCrLf.Length)
        End Sub

        Public Function ToBytes() As Byte()
            ' The closing delimiter is the boundary with two trailing dashes, for example "--" &
            ' boundary & "--" followed by CRLF.
            Dim endLine As String = "--" & _boundary & "--" & vbCrLf

            ' The parts are copied into a new stream, so the inner stream stays open and ToBytes
            ' can be called again or followed by more Add calls.
            Using stream As MemoryStream = New MemoryStream()
                MemoryStream.WriteTo(stream)
                stream.Write(System.Text.Encoding.ASCII.GetBytes(endLine), 0, endLine.Length)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Only the inner MemoryStream is released, and repeated calls do nothing after the first.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    MemoryStream.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
        Public Sub Dispose() Implements IDisposable.Dispose
            ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(disposing As Boolean) に記述します。
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

End Class
