' Loads, edits and applies a live program's NG word settings. Load blocks on LoadAsync, which
' fetches the list on a worker thread, parses it with Fill into a private list and raises
' LoadCompleted. AddNGWord sends an entry to the server and then records it locally, while the
' removal methods change only the local list. BuildComment runs every stored entry against one
' comment, flagging NG words, NG users and NG commands. LoadAsync has to run first, since it
' stores the Id that AddNGWord puts in its request.
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace LiveStreaming

    Public Class WordConfiguration
        Inherits IdClientBase

        ''' <summary>
        ''' Placeholders: {0} program Id, {1} mode ("get" or "add"), {2} escaped source, {3} entry
        ''' type, {4} case-unify flag; loading passes empty strings for the last three.
        ''' </summary>
        Protected Const WordConfigurationUrlFormat As String = "http://watch.live.nicovideo.jp/api/configurengword?video={0}&mode={1}&source={2}&type={3}&use_case_unify={4}"

        ''' <summary>
        ''' Raised once per LoadAsync call, on its worker thread rather than the caller's, with
        ''' Error set when the request or Fill failed.
        ''' </summary>
        Public Event LoadCompleted As EventHandler(Of AsyncCompletedEventArgs)
        Protected Sub OnLoadCompleted(e As AsyncCompletedEventArgs)
            RaiseEvent LoadCompleted(Me, e)
        End Sub


        ''' <summary>
        ''' 新しいインスタンスを初期化します。
        ''' </summary>
        Public Sub New()
            ' Points CookieUri at the live host; MyListClient sets the www host instead.
            Me.CookieUri = New Uri("http://live.nicovideo.jp")
        End Sub


        ''' <summary>
        ''' Backing list shared by Fill, AddNGWord, the removal methods and BuildComment; Fill
        ''' appends without clearing, so a second LoadAsync on one instance adds the server list
        ''' again.
        ''' </summary>
        Private _NGWords As New List(Of NGWord)
        Public ReadOnly Property NGWords() As ReadOnlyCollection(Of NGWord)
            Get
                ' The wrapper is over the live list, not a copy, so additions and removals made
                ' later show through a collection returned earlier.
                Return New ReadOnlyCollection(Of NGWord)(Me._NGWords)
            End Get
        End Property


        ''' <summary>
        ''' 指定された生放送の NG ワードを読込み、NG ワード設定を初期化します。
        ''' </summary>
        ''' <param name="liveId">初期化に使用する NG ワード設定の Id</param>
        ''' <returns>初期化された NG ワード設定</returns>
        ''' <exception cref="ArgumentNullException"><paramref name="liveId"/>が null です。</exception>
        ''' <exception cref="System.Threading.ThreadAbortException">ネットワークアクセスが中止されました。</exception>
        ''' <exception cref="NicoVideoException">サーバーがエラーを返しています。</exception>
        Public Overloads Shared Function Load(liveId As Id, userSession As System.Net.Cookie) As WordConfiguration
            ' Turns the asynchronous load into a blocking call: the handler is attached before
            ' LoadAsync starts the thread, so the event cannot be missed, and the error it
            ' captures is rethrown here on the caller's thread.
            Dim manual As New System.Threading.ManualResetEvent(False)
            Dim result As New WordConfiguration
            Dim exception As Exception = Nothing
            AddHandler result.LoadCompleted, Sub(sender, e)
                                                 exception = e.Error
                                                 manual.Set()
                                             End Sub
            result.LoadAsync(liveId, userSession)
            manual.WaitOne()
            manual.Close()
            If exception IsNot Nothing Then
                Throw exception
            End If
            Return result
        End Function

        ''' <summary>
        ''' 指定された生放送の NG ワード設定を読み込みます。
        ''' </summary>
        ''' <param name="liveId">取得する NG ワードの放送番号</param>
        ''' <param name="userSession">公開生放送にアクセスするためのユーザーセッション Cookie</param>
        Public Sub LoadAsync(liveId As Id, userSession As System.Net.Cookie)
            ' Both checks run on the caller's thread, so null arguments throw at once instead of
            ' arriving through LoadCompleted.
            If liveId Is Nothing Then Throw New ArgumentNullException("liveId")
            If userSession Is Nothing Then Throw New ArgumentNullException("userSession")

            ' Stored before the thread starts; AddNGWord later reads this Id for its request.
            MyBase.Id = liveId
            Me.UserSession = userSession
            Dim thread As New Threading.Thread(Sub()
                                                   Dim e As AsyncCompletedEventArgs = Nothing
                                                   Try
                                                       ' Any failure, from the request or from Fill, is
                                                       ' caught and handed to LoadCompleted, because an
                                                       ' exception on this worker thread could not reach
                                                       ' the caller.
                                                       Dim result As String = Me.GetContent(New Uri(String.Format(WordConfigurationUrlFormat, liveId, "get", "", "", "")))
                                                       Me.Fill(result)
                                                       e = New AsyncCompletedEventArgs(Nothing, False, False)
                                                   Catch ex As Exception
                                                       e = New AsyncCompletedEventArgs(ex, False, False)
                                                   End Try
                                                   Me.OnLoadCompleted(e)
                                               End Sub)
            thread.Start()
        End Sub

        ''' <summary>
        ''' Reads a response_ngword document: an error element becomes a NicoVideoException,
        ''' otherwise each ngclient element anywhere in the document becomes an NGWord appended to
        ''' the list.
        ''' </summary>
        Private Sub Fill(xmlDocumentText As String)
            ' The empty namespace makes these names match the unqualified element names in the
            ' reply.
            Dim ns As System.Xml.Linq.XNamespace = ""
            Dim wordNode As System.Xml.Linq.XName = ns.GetName("response_ngword")
            Dim errorNode As System.Xml.Linq.XName = ns.GetName("error")
            Dim codeNode As System.Xml.Linq.XName = ns.GetName("code")
            Dim descriptionNode As System.Xml.Linq.XName = ns.GetName("description")
            Dim itemNode As System.Xml.Linq.XName = ns.GetName("ngclient")
            Dim typeNode As System.Xml.Linq.XName = ns.GetName("type")
            Dim timeNode As System.Xml.Linq.XName = ns.GetName("register_time")
            Dim sourceNode As System.Xml.Linq.XName = ns.GetName("source")

            Dim doc As System.Xml.Linq.XDocument = Nothing
            Try
                doc = System.Xml.Linq.XDocument.Parse(xmlDocumentText)
            Catch ex As System.Xml.XmlException
                ' Recovery for extra text around the XML: the greedy Singleline match keeps
                ' everything from the declaration to the last closing response_ngword tag and
                ' parses only that, so a reply with text trailing the root still loads.
                Dim m As Match = Regex.Match(xmlDocumentText, "<\?xml.*</response_ngword>", RegexOptions.Singleline)
                If m.Success Then
                    Try
                        doc = System.Xml.Linq.XDocument.Parse(m.Groups(0).Value)
                    Catch ex2 As System.Xml.XmlException
                        Throw New NicoVideoException(message:=Nothing, innerException:=ex)
                    End Try
                Else
                    Throw New NicoVideoException(message:=Nothing, innerException:=ex)
                End If
            End Try
            ' The Value axis property yields Nothing when no error element exists, so only a
            ' present error element, even an empty one, throws.
            If doc.Elements(wordNode).Elements(errorNode).Value IsNot Nothing Then
                Throw New NicoVideoException(status:=doc.Elements(wordNode).@status, _
                                             errorCode:=doc.Elements(wordNode).Elements(errorNode).Elements(codeNode).Value, _
                                             errorDescription:=doc.Elements(wordNode).Elements(errorNode).Elements(descriptionNode).Value, _
                                             innerException:=Nothing)
            End If
            ' Each entry is parsed in its own Try, so a malformed ngclient is dropped and the rest
            ' still load.
            For Each item As System.Xml.Linq.XElement In doc.Descendants(itemNode)
                Try
                    Dim type As String = item.Elements(typeNode).Value
                    Dim sourceType As NGWordSourceType
                    ' Any type text other than these three maps to None.
                    If type = "command" Then
                        sourceType = NGWordSourceType.Command
                    ElseIf type = "id" Then
                        sourceType = NGWordSourceType.Id
                    ElseIf type = "word" Then
                        sourceType = NGWordSourceType.Word
                    Else
                        sourceType = NGWordSourceType.None
                    End If
                    Dim registerTime As Long
                    ' An absent or non-numeric register_time leaves registerTime at 0.
                    Long.TryParse(item.Elements(timeNode).Value, registerTime)
                    ' A missing source element gives an empty string, and a missing is_regex or
                    ' use_case_unify attribute gives false.
                    Dim word = New NGWord(sourceType, If(item.Elements(sourceNode).Value, ""), item.@is_regex = "true", item.@use_case_unify = "true", registerTime)
                    Me._NGWords.Add(word)
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' NGワードを追加します。Regex(Exp) はサポートされていません。
        ''' </summary>
        Public Sub AddNGWord(word As NGWord)
            If word Is Nothing Then Throw New ArgumentNullException("word")
            ' Regex entries are refused before any request is sent.
            If word.SourceIsRegEx Then Throw New NotSupportedException

            ' A SourceType outside the three cases, such as None, sends an empty type in the
            ' request.
            Dim type As String = ""
            Select Case word.SourceType
                Case NGWordSourceType.Word : type = "WORD"
                Case NGWordSourceType.Command : type = "COMMAND"
                Case NGWordSourceType.Id : type = "ID"
            End Select
            ' The word is added locally only after the server has taken it; if the request throws,
            ' or the reply holds an error element, such as for a rejected word, the list is
            ' unchanged.
            Dim result As String = Me.GetContent(New Uri(String.Format(WordConfigurationUrlFormat, Me.Id, "add", Uri.EscapeDataString(word.Source), type, If(word.SourceNeedNormalization, "true", "false"))))
            ' Checks the same response_ngword error shape as Fill, but without Fill's recovery for
            ' text around the XML.
            Dim reply = System.Xml.Linq.XDocument.Parse(result).<response_ngword>
            If reply.<error>.Value IsNot Nothing Then
                Throw New NicoVideoException(reply.@status, reply.<error>.<code>.Value, reply.<error>.<description>.Value, Nothing)
            End If
            Me._NGWords.Add(word)
        End Sub

        ''' <summary>
        ''' Changes only the local list; List.Remove drops the first entry it finds equal and does
        ''' nothing when none matches.
        ''' </summary>
        Public Sub RemoveNGWord(word As NGWord)
            If word Is Nothing Then Throw New ArgumentNullException("word")

            Me._NGWords.Remove(word)
        End Sub

        ''' <summary>
        ''' Adds, through <see cref="AddNGWord" />, an Id entry for the comment's user.
        ''' </summary>
        Public Sub AddNGWordFrom(comment As LiveCommentMessage)
            ' Registration time is now, as whole seconds since the Unix epoch; for example, 90
            ' seconds after the epoch gives 90.
            Me.AddNGWord(New NGWord(NGWordSourceType.Id, comment.UserId, False, False, CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)))
        End Sub

        ''' <summary>
        ''' Removes the Id entries for the comment's user from the local list, as RemoveNGWord does.
        ''' </summary>
        Public Sub RemoveNGWordFrom(comment As LiveCommentMessage)
            ' Unlike RemoveNGWord, this removes every matching Id entry, so duplicates left by
            ' repeated adds all go.
            Me._NGWords.RemoveAll(Function(item) item.SourceType = NGWordSourceType.Id AndAlso item.Source = comment.UserId)
        End Sub

#Region "処理機構"

        ''' <summary>
        ''' NG ワード設定に従って生コメントに含まれるNG 要素を検知します。
        ''' </summary>
        Friend Sub BuildComment(comment As LiveCommentMessage)
            ' Mail holds the comment's commands separated by spaces; a Mail of two words yields
            ' two tokens, and a Command entry matches only a whole token, never part of one.
            Dim splitComment As String() = comment.Mail.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Enumerates the wrapper over the live list, so the list must not change while this
            ' runs, or the enumeration fails.
            For Each item As NGWord In Me.NGWords
                Select Case item.SourceType
                    Case NGWordSourceType.Word
                        ' Only the first match of each entry is recorded in NGWords, while the
                        ' Replace below marks every match.
                        Dim m As Match = Regex.Match(comment.Text, item.RegExPattern)
                        If m.Success Then
                            comment.ContainsNGWords = True
                            comment.NGWords.Add(m.Groups(0).Value)
                            ' HighlightedText starts as a copy of Text at the first hit; later
                            ' entries mark their matches in the already marked string, each match
                            ' wrapped in the private-use characters U+E000 and U+E001.
                            If comment.HighlightedText = "" Then comment.HighlightedText = comment.Text
                            comment.HighlightedText = Regex.Replace(comment.HighlightedText, item.RegExPattern, ChrW(&HE000) & "$0" & ChrW(&HE001))
                        End If
                    Case NGWordSourceType.Id
                        ' Plain comparison of the comment's user Id against the entry's source.
                        If comment.UserId = item.Source Then comment.IsByNGUser = True
                    Case NGWordSourceType.Command
                        If splitComment.Contains(item.Source) Then comment.ContainsNGCommands = True
                End Select
            Next
        End Sub

#End Region

    End Class
End Namespace
