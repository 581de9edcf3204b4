' Keeps a socket open to the alert message server and turns each chat announcement it receives
' into LiveProgramPreviewStart and LiveProgramStarted events. Connect checks its arguments, builds
' an AlertInfo and starts a background worker. The worker opens the socket from
' AlertInfo.MessageServer, sends the thread request, splits incoming bytes at zero bytes into
' UTF-8 documents and passes each chat document to ParseComment. Close tears down the stream and
' client and is called both by callers and by the worker when reading ends, so the two threads
' share Client, NetworkStream and _Connected. Both program events are raised on the worker thread.
Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Namespace LiveStreaming
    Public Class LiveAlertClient
        Inherits IdClientBase
        ''' <summary>
        ''' Sent once after connecting; {0} takes the message server thread and {1} the res_from
        ''' value. The trailing null character ends the request, the same zero-byte framing the read
        ''' loop expects on replies.
        ''' </summary>
        Private Const ThreadFormat As String = "<thread thread=""{0}"" version=""20061206"" res_from=""{1}"" />" + vbNullChar

        Private Client As TcpClient
        Private NetworkStream As NetworkStream

        ''' <summary>
        ''' Holds the negated count given to Connect and is used only as res_from, so Connect()
        ''' formats res_from="-1" and Connect(200) formats "-200".
        ''' </summary>
        Private _InitialReadCount As Integer
        ''' <summary>
        ''' Replaced by every Connect; the worker reads the server address, port and thread from it,
        ''' and Dispose disposes it.
        ''' </summary>
        Private AlertInfo As AlertInfo

        ''' <summary>
        ''' True from ConnectInternal until Close; it blocks a second Connect and tells the worker
        ''' whether Close already ran.
        ''' </summary>
        Private _Connected As Boolean

        Public ReadOnly Property Connected() As Boolean
            Get
                Return _Connected
            End Get
        End Property

        Public Event LiveProgramStarted As EventHandler(Of LiveProgramStartedEventArgs)
        Protected Sub OnLiveProgramStarted(ByVal e As LiveProgramStartedEventArgs)
            RaiseEvent LiveProgramStarted(Me, e)
        End Sub

        Public Event LiveProgramPreviewStart As EventHandler(Of PreviewLiveProgramStartEventArgs)
        Protected Sub OnLiveProgramPreviewStart(ByVal e As PreviewLiveProgramStartEventArgs)
            RaiseEvent LiveProgramPreviewStart(Me, e)
        End Sub

        Public Event ConnectedChanged As EventHandler(Of EventArgs)
        Protected Sub OnConnectedChanged(ByVal e As EventArgs)
            RaiseEvent ConnectedChanged(Me, e)
        End Sub

        Public Sub Connect()
            Connect(1)
        End Sub

        ''' <summary>
        ''' Accepts 0 to 200 inclusive. The range check runs before the disposed check, and a client
        ''' that is still connected must be closed before it connects again.
        ''' </summary>
        Public Sub Connect(ByVal initialReadCount As Integer)
            If initialReadCount < 0 OrElse initialReadCount > 200 Then
                Throw New ArgumentOutOfRangeException("initialReadCount")
            End If

            If Disposed Then
                Throw New ObjectDisposedException(Me.GetType.FullName)
            End If

            If Me._Connected Then
                Throw New InvalidOperationException()
            End If

            Me._InitialReadCount = -initialReadCount

            Me.AlertInfo = New AlertInfo

            Me.ConnectInternal()
        End Sub

        Public Sub Connect(ByVal email As String, ByVal password As String)
            Connect(email, password, 1)
        End Sub

        ''' <summary>
        ''' Same checks as the overload without credentials, plus null checks; email and password go
        ''' only into the new AlertInfo.
        ''' </summary>
        Public Sub Connect(ByVal email As String, ByVal password As String, ByVal initialReadCount As Integer)
            If email Is Nothing Then Throw New ArgumentNullException("email")
            If password Is Nothing Then Throw New ArgumentNullException("password")
            If initialReadCount < 0 OrElse initialReadCount > 200 Then
                Throw New ArgumentOutOfRangeException("initialReadCount")
            End If

            If Disposed Then
                Throw New ObjectDisposedException(Me.GetType.FullName)
            End If

            If Me._Connected Then
                Throw New InvalidOperationException()
            End If

            Me._InitialReadCount = -initialReadCount
            Me.AlertInfo = New AlertInfo(email, password)

            Me.ConnectInternal()
        End Sub

        ''' <summary>
        ''' The socket is opened on the worker thread, so Connected becomes True and
        ''' ConnectedChanged fires before any connection exists, and before the worker starts. A
        ''' failed connection shows up later as ConnectedChanged to False, raised from the worker
        ''' thread by Close. The worker is a background thread, so it does not keep the process alive.
        ''' </summary>
        Private Sub ConnectInternal()
            Dim alertThread As New Thread(AddressOf DoAlertProcedure)
            alertThread.Name = "DoAlertProcedure"
            alertThread.IsBackground = True

            Me._Connected = True
            Me.OnConnectedChanged(EventArgs.Empty)

            alertThread.Start()
        End Sub

        ''' <summary>
        ''' May run twice for one connection: a caller's Close closes the stream, the worker's
        ''' blocked ReadByte then fails, and the worker's Finally calls Close again, which finds
        ''' both fields Nothing.
        ''' </summary>
        Public Sub Close()
            Try
                If Me.NetworkStream IsNot Nothing Then
                    Me.NetworkStream.Close()
                End If
            Catch ex As IO.IOException
                ' stream already closed.
            Catch ex As InvalidOperationException
                ' not connected.
            Finally
                Me.NetworkStream = Nothing
            End Try

            Try
                If Me.Client IsNot Nothing Then
                    Me.Client.Close()
                End If
            Finally
                Me.Client = Nothing
            End Try

            ' ConnectedChanged(False) fires only on the change from True, so repeated Close calls,
            ' or a Close before any Connect, raise nothing.
            If Me._Connected Then
                Me._Connected = False
                Me.OnConnectedChanged(EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Every exit path, including a failed TcpClient connect or a failed write, ends in Close
        ''' through Finally, so a connection failure is seen only as ConnectedChanged.
        ''' </summary>
        Private Sub DoAlertProcedure()
            Try
                Dim threadCmd As String = String.Format(ThreadFormat, _
                                                        Me.AlertInfo.MessageServer.Thread, Me._InitialReadCount)

                Me.Client = New TcpClient(Me.AlertInfo.MessageServer.Address, Me.AlertInfo.MessageServer.Port)
                Me.NetworkStream = Me.Client.GetStream()
                ' Close may have run while the socket was being opened; Finally then closes it.
                If Not Me._Connected Then Return

                Dim buffer() As Byte = (Encoding.UTF8.GetBytes(threadCmd))
                Me.NetworkStream.Write(buffer, 0, buffer.Length)

                Me.NetworkStream.Flush()

                ' Collects one message; a zero byte ends it. For the bytes of "<chat>x</chat>"
                ' followed by 0, the buffer is decoded and parsed, then truncated for the next
                ' message.
                Using ms As New MemoryStream()
                    While True
                        Dim value As Integer = -1
                        Try
                            ' A read failure, such as the stream being closed by Close, ends the
                            ' loop just as end of stream does.
                            value = Me.NetworkStream.ReadByte()
                        Catch ex As Exception
                            Exit While
                        End Try

                        If value = 0 Then
                            ms.Position = 0

                            Try
                                Dim xmlText As String = Encoding.UTF8.GetString(ms.ToArray())
                                ' Text not starting with "<chat" is dropped, and so are malformed
                                ' XML and any exception that escapes ParseComment.
                                If xmlText.StartsWith("<chat") Then
                                    Dim document As XDocument = XDocument.Parse(xmlText)
                                    ParseComment(document)
                                End If
                            Catch ex As Exception
                            End Try
                            ms.SetLength(0)
                        ElseIf value = -1 Then
                            Exit While
                        Else
                            ms.WriteByte(Convert.ToByte(value))
                        End If
                    End While
                End Using
            Catch ex As Exception
            Finally
                Me.Close()
            End Try
        End Sub

        ''' <summary>
        ''' The chat text is split at commas with empty fields removed: "1234567,co1,42" gives live
        ''' ID lv1234567, station ID co1 and caster ID 42, while "lv7,co1,42" keeps lv7 as it is.
        ''' Fewer than three fields returns with no event, so "1234567,,42" is ignored.
        ''' </summary>
        Private Sub ParseComment(ByVal document As XDocument)
            Dim ns As XNamespace = XNamespace.None

            Dim chatName As XName = ns.GetName("chat")

            Dim program As LiveProgram = Nothing
            Dim parseError As Exception = Nothing

            Try
                Dim text As String = document.Elements(chatName).Value
                Dim parameters() As String = text.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

                If parameters.Length < 3 Then
                    Return
                End If

                Dim liveId As Id
                If Regex.IsMatch(parameters(0), "^\d+$") Then
                    liveId = New Id("lv" & parameters(0))
                Else
                    liveId = New Id(parameters(0))
                End If

                program = New LiveProgram(liveId)
                '放送主は数値だけが返ってくる
                program.CasterId = Convert.ToInt32(parameters(2))
                program.IsOnAir = True

                If parameters(1) <> "" Then
                    '詳しい情報がわかる（完全一致するかは要注意）
                    Dim stationId As New Id(parameters(1))

                    program.Builder.Station = New Station(stationId)
                Else
                    program.Builder.Station = New Station()
                End If
            Catch ex As Exception
                parseError = ex
            End Try

            ' The preview sees the program (Nothing if building it failed first) and any parse
            ' error; a handler that sets Handled skips the StreamInfo lookup and
            ' LiveProgramStarted.
            Dim e As New PreviewLiveProgramStartEventArgs(program, parseError)
            OnLiveProgramPreviewStart(e)

            If e.Handled Then
                Return
            End If

            Try
                Dim info As StreamInfo

                ' not_permitted marks the program member-only and still reports it as started,
                ' with the exception attached; any other NicoVideoException goes to the outer
                ' Catch.
                Try
                    info = StreamInfo.Load(program.Id)
                Catch ex As NicoVideoException
                    If ex.ErrorCode = "not_permitted" Then
                        ' 会員限定放送
                        program.IsMemberOnly = True
                        OnLiveProgramStarted(New LiveProgramStartedEventArgs(program, ex))

                        Return
                    End If

                    Throw
                End Try

                ' Station is the one set from the second field above; its name and icon come from
                ' StreamInfo.
                program.Title = info.Title
                program.Description = info.Description
                program.Station.Name = info.StationName
                program.Station.IconUri = info.StationIconUri

                OnLiveProgramStarted(New LiveProgramStartedEventArgs(program))
            Catch ex As Exception
                ' Any other failure, including a rethrown one, is also reported through
                ' LiveProgramStarted, so a preview that is not handled is followed by a started
                ' event whether or not the lookup worked.
                OnLiveProgramStarted(New LiveProgramStartedEventArgs(program, ex))
            End Try
        End Sub

        Private Disposed As Boolean

        ''' <summary>
        ''' Disposed is set last; afterwards every Connect overload throws ObjectDisposedException.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Me.AlertInfo IsNot Nothing Then
                    Me.AlertInfo.Dispose()
                End If
                Me.AlertInfo = Nothing

                Me.Close()

                Me.Disposed = True
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
