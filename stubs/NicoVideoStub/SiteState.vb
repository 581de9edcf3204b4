' Stand-in for the site's servers (see README): the site's state, loaded from data.xml, the
' answers computed from it, and the message servers' threads fed from it.
Imports System.Web.Script.Serialization

''' <summary>
''' Holds the site's state and answers every request from it. Every member locks the state, so
''' requests, message server connections and console commands may come from any thread.
''' </summary>
Public Class SiteState
    Private ReadOnly Data As XDocument
    Private ReadOnly MessagePort As Integer
    Private ReadOnly Sessions As New Dictionary(Of String, XElement)
    Private ReadOnly Tickets As New Dictionary(Of String, XElement)
    Private ReadOnly Seats As New Dictionary(Of String, List(Of String))
    Private ReadOnly Tokens As New Dictionary(Of String, String)
    Private ReadOnly Readers As New List(Of KeyValuePair(Of String, TcpClient))

    ''' <param name="messagePort">The port of the message servers, which getplayerstatus and the alert API hand out.</param>
    Public Sub New(ByVal data As XDocument, ByVal messagePort As Integer)
        Me.Data = data
        Me.MessagePort = messagePort
    End Sub

    Private Shared Function NewToken() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    Private Shared Function UnixNow() As Long
        Return CLng((Date.UtcNow - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

    Private Function Program(ByVal liveId As String) As XElement
        Return Data.Root.<program>.FirstOrDefault(Function(p) p.@id = liveId)
    End Function

    Private Function Station(ByVal program As XElement) As XElement
        Return Data.Root.<station>.First(Function(s) s.@id = program.@station)
    End Function

    Private Function SessionAccount(ByVal request As StubRequest) As XElement
        Dim account As XElement = Nothing
        Dim session As String = request.Cookie("user_session")
        If session IsNot Nothing Then Sessions.TryGetValue(session, account)
        Return account
    End Function

    ''' <summary>The answer of the site to one request; 404 for anything it does not serve.</summary>
    Public Function Answer(ByVal request As StubRequest) As StubResponse
        SyncLock Data
            Dim path As String = request.Url.Host & request.Url.AbsolutePath
            Dim query = request.Query()
            If path = "secure.nicovideo.jp/secure/login" AndAlso request.Method = "POST" Then
                Return Login(request.Form(), query("site") = "nicolive_antenna")
            ElseIf path = "live.nicovideo.jp/api/getalertinfo" Then
                Return AlertStatus(Nothing, False)
            ElseIf path = "live.nicovideo.jp/api/getalertstatus" AndAlso request.Method = "POST" Then
                Return AlertStatus(request.Form()("ticket"), True)
            ElseIf path = "live.nicovideo.jp/api/getplayerstatus" Then
                Return PlayerStatus(SessionAccount(request), Program(query("v")))
            ElseIf path = "live.nicovideo.jp/api/getpublishstatus" Then
                Return PublishStatus(SessionAccount(request), Program(query("v")))
            ElseIf path = "watch.live.nicovideo.jp/api/configurengword" Then
                Return ConfigureNGWord(SessionAccount(request), Program(query("video")), query)
            ElseIf path.StartsWith("live.nicovideo.jp/api/getstreaminfo/") Then
                Return StreamInfo(Program(request.Url.Segments.Last()))
            ElseIf path.StartsWith("live.nicovideo.jp/embed/") AndAlso Program(request.Url.Segments.Last()) IsNot Nothing Then
                Return Embed(Program(request.Url.Segments.Last()))
            ElseIf path.StartsWith("www.nicovideo.jp/user/") Then
                Return UserPage(Data.Root.<account>.FirstOrDefault(Function(a) a.@user_id = request.Url.Segments.Last()))
            ElseIf path = "www.nicovideo.jp/api/deflist/list" Then
                Return DefaultList(SessionAccount(request))
            ElseIf path.StartsWith("ext.nicovideo.jp/api/getthumbinfo/") Then
                Return ThumbInfo(Data.Root.<video>.FirstOrDefault(Function(v) v.@id = request.Url.Segments.Last()))
            End If
            Return New StubResponse("text/plain", "Not Found") With {.StatusCode = 404}
        End SyncLock
    End Function

    Private Function Login(ByVal form As Specialized.NameValueCollection, ByVal forAntenna As Boolean) As StubResponse
        Dim account = Data.Root.<account>.FirstOrDefault(Function(a) a.@mail = form("mail") AndAlso a.@password = form("password"))
        If forAntenna Then
            If account Is Nothing Then
                Return StubResponse.Xml(<nicovideo_user_response status="fail"><error><code>1</code><description>mail or password is wrong</description></error></nicovideo_user_response>)
            End If
            Dim ticket As String = "nicolive_antenna_" & NewToken()
            Tickets(ticket) = account
            Return StubResponse.Xml(<nicovideo_user_response status="ok"><ticket><%= ticket %></ticket></nicovideo_user_response>)
        End If

        Dim response As New StubResponse("text/html", "<html><body>" & If(account Is Nothing, "login failed", "logged in") & "</body></html>")
        If account IsNot Nothing Then
            Dim session As String = "user_session_" & account.@user_id & "_" & NewToken()
            Sessions(session) = account
            response.SetCookie = "user_session=" & session & "; domain=.nicovideo.jp; path=/"
        End If
        Return response
    End Function

    ''' <summary>The alert server; with a ticket only for one that a login handed out.</summary>
    Private Function AlertStatus(ByVal ticket As String, ByVal ticketNeeded As Boolean) As StubResponse
        If ticketNeeded AndAlso (ticket Is Nothing OrElse Not Tickets.ContainsKey(ticket)) Then
            Return StubResponse.Xml(<getalertstatus status="fail"><error><code>incorrect_account_data</code><description>unknown ticket</description></error></getalertstatus>)
        End If
        Return StubResponse.Xml(<getalertstatus status="ok" time=<%= UnixNow() %>>
                                    <ms><addr>127.0.0.1</addr><port><%= MessagePort %></port><thread><%= Data.Root.<alerts>.@thread %></thread></ms>
                                </getalertstatus>)
    End Function

    ''' <summary>The program's visitors: those of the data and those seated since.</summary>
    Private Function Visitors(ByVal program As XElement) As Integer
        Return CInt(program.@watch_count) + If(Seats.ContainsKey(program.@id), Seats(program.@id).Count, 0)
    End Function

    Private Function Joined(ByVal account As XElement, ByVal program As XElement) As Boolean
        Return account.@joined.Split(" "c).Contains(program.@station)
    End Function

    Private Function PlayerStatus(ByVal account As XElement, ByVal program As XElement) As StubResponse
        Dim failure As String = Nothing
        If account Is Nothing Then
            failure = "notlogin"
        ElseIf program Is Nothing Then
            failure = "notfound"
        ElseIf program.@onair <> "1" Then
            failure = "closed"
        ElseIf program.@memberonly = "1" AndAlso Not Joined(account, program) Then
            failure = "require_community_member"
        End If
        If failure IsNot Nothing Then
            Return StubResponse.Xml(<getplayerstatus status="fail" time=<%= UnixNow() %>><error><code><%= failure %></code></error></getplayerstatus>)
        End If

        If Not Seats.ContainsKey(program.@id) Then Seats(program.@id) = New List(Of String)
        Dim seated = Seats(program.@id)
        If Not seated.Contains(account.@user_id) Then seated.Add(account.@user_id)
        Dim isJoined As Boolean = Joined(account, program)

        Return StubResponse.Xml(
            <getplayerstatus status="ok" time=<%= UnixNow() %>>
                <stream>
                    <id><%= program.@id %></id>
                    <title><%= program.@title %></title>
                    <description><%= program.@description %></description>
                    <watch_count><%= Visitors(program) %></watch_count>
                    <comment_count><%= program.<chat>.Count() %></comment_count>
                    <default_community><%= program.@station %></default_community>
                    <owner_id><%= program.@caster %></owner_id>
                    <start_time><%= program.@start_time %></start_time>
                </stream>
                <user>
                    <room_label><%= If(isJoined, program.@station, "立ち見A列") %></room_label>
                    <room_seetno><%= seated.IndexOf(account.@user_id) + 1 %></room_seetno>
                    <userAge><%= account.@userAge %></userAge>
                    <userSex><%= account.@userSex %></userSex>
                    <userPrefecture><%= account.@userPrefecture %></userPrefecture>
                    <nickname><%= account.@nickname %></nickname>
                    <is_premium><%= account.@is_premium %></is_premium>
                    <user_id><%= account.@user_id %></user_id>
                    <is_join><%= If(isJoined, "1", "0") %></is_join>
                </user>
                <ms><addr>127.0.0.1</addr><port><%= MessagePort %></port><thread><%= program.@thread %></thread></ms>
            </getplayerstatus>)
    End Function

    ''' <summary>Only the program's caster may read it.</summary>
    Private Function PublishStatus(ByVal account As XElement, ByVal program As XElement) As StubResponse
        Dim failure As String = Nothing
        If account Is Nothing Then
            failure = "notlogin"
        ElseIf program Is Nothing Then
            failure = "notfound"
        ElseIf program.@caster <> account.@user_id Then
            failure = "notpermitted"
        End If
        If failure IsNot Nothing Then
            Return StubResponse.Xml(<getpublishstatus status="fail" time=<%= UnixNow() %>><error><code><%= failure %></code></error></getpublishstatus>)
        End If

        If Not Tokens.ContainsKey(program.@id) Then Tokens(program.@id) = NewToken()
        Return StubResponse.Xml(
            <getpublishstatus status="ok" time=<%= UnixNow() %>>
                <stream>
                    <id><%= program.@id %></id>
                    <token><%= Tokens(program.@id) %></token>
                    <start_time><%= program.@start_time %></start_time>
                    <watch_count><%= Visitors(program) %></watch_count>
                    <comment_count><%= program.<chat>.Count() %></comment_count>
                    <allow_vote><%= program.@allow_vote %></allow_vote>
                </stream>
                <user>
                    <nickname><%= account.@nickname %></nickname>
                    <is_premium><%= account.@is_premium %></is_premium>
                    <user_id><%= account.@user_id %></user_id>
                </user>
            </getpublishstatus>)
    End Function

    ''' <summary>mode=get lists the program's entries; mode=add stores one of type WORD, COMMAND or ID.</summary>
    Private Function ConfigureNGWord(ByVal account As XElement, ByVal program As XElement, ByVal query As Specialized.NameValueCollection) As StubResponse
        Dim failure As String = Nothing
        Dim type As String = If(query("type"), "").ToLowerInvariant()
        If account Is Nothing Then
            failure = "NOTLOGIN"
        ElseIf program Is Nothing Then
            failure = "NOTFOUND"
        ElseIf query("mode") = "add" AndAlso (Not {"word", "command", "id"}.Contains(type) OrElse query("source") = "") Then
            failure = "INVALID_PARAMETER"
        ElseIf query("mode") <> "add" AndAlso query("mode") <> "get" Then
            failure = "INVALID_MODE"
        End If
        If failure IsNot Nothing Then
            Return StubResponse.Xml(<response_ngword status="fail"><error><code><%= failure %></code><description>configurengword failed</description></error></response_ngword>)
        End If

        If query("mode") = "add" Then
            program.Add(<ngclient is_regex="false" use_case_unify=<%= If(query("use_case_unify") = "true", "true", "false") %>>
                            <type><%= type %></type><source><%= query("source") %></source><register_time><%= UnixNow() %></register_time>
                        </ngclient>)
            Return StubResponse.Xml(<response_ngword status="ok"/>)
        End If
        Return StubResponse.Xml(<response_ngword status="ok"><%= program.<ngclient> %></response_ngword>)
    End Function

    ''' <summary>A member-only program is not told.</summary>
    Private Function StreamInfo(ByVal program As XElement) As StubResponse
        Dim failure As String = If(program Is Nothing, "notfound", If(program.@memberonly = "1", "not_permitted", Nothing))
        If failure IsNot Nothing Then
            Return StubResponse.Xml(<getstreaminfo status="fail"><error><code><%= failure %></code><description>no stream info</description></error></getstreaminfo>)
        End If
        Dim station As XElement = Me.Station(program)
        Return StubResponse.Xml(
            <getstreaminfo status="ok">
                <request_id><%= program.@id %></request_id>
                <streaminfo><title><%= program.@title %></title><description><%= program.@description %></description></streaminfo>
                <communityinfo><name><%= station.@name %></name><thumbnail><%= station.@thumbnail %></thumbnail></communityinfo>
            </getstreaminfo>)
    End Function

    Private Function Embed(ByVal program As XElement) As StubResponse
        Dim station As XElement = Me.Station(program)
        Dim encode As Func(Of String, String) = AddressOf Web.HttpUtility.HtmlEncode
        Return New StubResponse("text/html", String.Join(vbLf,
            "<html><body><div class=""embed"">",
            String.Format("<a href=""http://live.nicovideo.jp/{0}/{1}"" target=""_blank"" title=""{2}"">", If(program.@onair = "1", "watch", "gate"), program.@id, encode(program.@title)),
            String.Format("<img src=""{0}"" class=""banner"">", station.@thumbnail),
            "</a>",
            String.Format("<span class=""community"" title=""{0}"">{0}</span>", encode(station.@name)),
            String.Format("<p class=""small""  title=""{0}"">{0}</p>", encode(program.@description)),
            "</div></body></html>"))
    End Function

    Private Function UserPage(ByVal account As XElement) As StubResponse
        Dim profile As String = If(account Is Nothing, "<p>このユーザーは存在しません</p>",
            "<strong style=""font-size:18px; line-height:1;"">" & Web.HttpUtility.HtmlEncode(account.@nickname) & "</strong> さん")
        Return New StubResponse("text/html", "<html><body>" & profile & "</body></html>")
    End Function

    Private Function DefaultList(ByVal account As XElement) As StubResponse
        Dim result As New Dictionary(Of String, Object)
        If account Is Nothing Then
            result("status") = "fail"
            result("error") = New Dictionary(Of String, Object) From {{"code", "NOAUTH"}, {"description", "not logged in"}}
        Else
            result("status") = "ok"
            result("mylistitem") = account.<mylistitem>.Select(
                Function(item)
                    Dim video = Data.Root.<video>.First(Function(v) v.@id = item.@video)
                    Return New Dictionary(Of String, Object) From {
                        {"item_id", item.@item_id}, {"item_type", CInt(item.@item_type)}, {"description", item.@description},
                        {"watch", CInt(item.@watch)}, {"create_time", CLng(item.@create_time)}, {"update_time", CLng(item.@update_time)},
                        {"item_data", New Dictionary(Of String, Object) From {{"video_id", video.@id}, {"title", video.@title}, {"length_seconds", video.@length}}}}
                End Function).ToArray()
        End If
        Return New StubResponse("application/json", New JavaScriptSerializer().Serialize(result))
    End Function

    Private Function ThumbInfo(ByVal video As XElement) As StubResponse
        If video Is Nothing Then
            Return StubResponse.Xml(<nicovideo_thumb_response status="fail"><error><code>NOT_FOUND</code><description>not found or invalid</description></error></nicovideo_thumb_response>)
        End If
        Return StubResponse.Xml(
            <nicovideo_thumb_response status="ok">
                <thumb>
                    <video_id><%= video.@id %></video_id>
                    <title><%= video.@title %></title>
                    <description><%= video.@description %></description>
                    <thumbnail_url><%= video.@thumbnail_url %></thumbnail_url>
                    <length><%= video.@length %></length>
                    <view_counter><%= video.@view_counter %></view_counter>
                    <comment_num><%= video.@comment_num %></comment_num>
                    <mylist_counter><%= video.@mylist_counter %></mylist_counter>
                </thumb>
            </nicovideo_thumb_response>)
    End Function

#Region "Message servers"

    ''' <summary>The program or the alert list whose chats make up the thread.</summary>
    Private Function ThreadOwner(ByVal thread As String) As XElement
        Return Data.Root.Elements().FirstOrDefault(Function(e) e.@thread = thread AndAlso (e.Name = "program" OrElse e.Name = "alerts"))
    End Function

    Private Shared Sub Send(ByVal client As TcpClient, ByVal message As XElement)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(message.ToString(SaveOptions.DisableFormatting) & vbNullChar)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Function Chat(ByVal thread As String, ByVal stored As XElement) As XElement
        Dim message As New XElement(stored)
        message.SetAttributeValue("thread", thread)
        Return message
    End Function

    ''' <summary>
    ''' Answers a reader's thread request with the thread message and its last chats, then keeps the
    ''' connection to push later chats; an unknown thread is closed at once.
    ''' </summary>
    Public Sub Read(ByVal client As TcpClient, ByVal request As XElement)
        SyncLock Data
            Dim thread As String = request.@thread
            Dim owner As XElement = ThreadOwner(thread)
            If owner Is Nothing OrElse (owner.Name = "program" AndAlso owner.@onair <> "1") Then
                client.Close()
                Return
            End If
            Dim chats = owner.<chat>.ToList()
            Dim count As Integer = Math.Min(Math.Abs(CInt(request.@res_from)), chats.Count)
            ' This thread answer has no ticket attribute, which the site's message servers send so
            ' that a reader can post; here chats arrive only through AddComment and StartProgram.
            Send(client, <thread resultcode="0" thread=<%= thread %> last_res=<%= chats.Count %> revision="1" server_time=<%= UnixNow() %>/>)
            For Each stored In chats.Skip(chats.Count - count)
                Send(client, Chat(thread, stored))
            Next
            Readers.Add(New KeyValuePair(Of String, TcpClient)(thread, client))
        End SyncLock
    End Sub

    ''' <summary>Stores a chat in the thread and pushes it to its readers; those gone are dropped.</summary>
    Private Sub Post(ByVal owner As XElement, ByVal userId As String, ByVal premium As String, ByVal text As String)
        Dim stored = <chat no=<%= owner.<chat>.Count() + 1 %> date=<%= UnixNow() %> mail="" user_id=<%= userId %> premium=<%= premium %>><%= text %></chat>
        owner.Add(stored)
        For Each reader In Readers.Where(Function(r) r.Key = owner.@thread).ToList()
            Try
                Send(reader.Value, Chat(owner.@thread, stored))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException
                Readers.Remove(reader)
            End Try
        Next
    End Sub

    ''' <summary>Adds a comment to a program on air. False for an unknown or ended program.</summary>
    Public Function AddComment(ByVal liveId As String, ByVal userId As String, ByVal text As String) As Boolean
        SyncLock Data
            Dim program As XElement = Me.Program(liveId)
            If program Is Nothing OrElse program.@onair <> "1" Then Return False
            Dim account = Data.Root.<account>.FirstOrDefault(Function(a) a.@user_id = userId)
            Post(program, userId, If(account Is Nothing, "0", account.@is_premium), text)
            Return True
        End SyncLock
    End Function

    ''' <summary>Puts a program on air and sends its alert. False for an unknown or running program.</summary>
    Public Function StartProgram(ByVal liveId As String) As Boolean
        SyncLock Data
            Dim program As XElement = Me.Program(liveId)
            If program Is Nothing OrElse program.@onair = "1" Then Return False
            program.@onair = "1"
            program.@start_time = UnixNow().ToString()
            Post(Data.Root.<alerts>.First(), "394", "2", liveId.Substring(2) & "," & program.@station & "," & program.@caster)
            Return True
        End SyncLock
    End Function

    ''' <summary>Ends a program on air and closes its comment connections.</summary>
    Public Function EndProgram(ByVal liveId As String) As Boolean
        SyncLock Data
            Dim program As XElement = Me.Program(liveId)
            If program Is Nothing OrElse program.@onair <> "1" Then Return False
            program.@onair = "0"
            CloseReaders(program.@thread)
            Return True
        End SyncLock
    End Function

    ''' <summary>Closes the readers of one thread, or of every thread for Nothing.</summary>
    Public Sub CloseReaders(ByVal thread As String)
        SyncLock Data
            For Each reader In Readers.Where(Function(r) thread Is Nothing OrElse r.Key = thread).ToList()
                reader.Value.Close()
                Readers.Remove(reader)
            Next
        End SyncLock
    End Sub

#End Region

End Class
