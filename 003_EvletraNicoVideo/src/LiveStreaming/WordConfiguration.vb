' Keeps a local list of a live program's NG entries, loaded from the configurengword API and used
' to flag comments. The constructor that takes an Id sends a get request, and Fill parses the XML
' reply into the private list. AddNGWord sends an add request and appends the entry only after the
' reply shows no error, while RemoveNGWord and RemoveNGWordFrom change just the local list.
' BuildComment reads that same list to set the NG flags and the highlighted text of each comment
' passed to it.
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Namespace LiveStreaming
    ''' <summary>NGワードの設定を取得・変更するクラス。</summary>
    Public Class WordConfiguration : Inherits IdClientBase
        ''' <summary>
        ''' Placeholders are, in order, the live Id, the mode (get or add), the source text, the
        ''' entry type and the use_case_unify flag; a get request leaves the last three empty.
        ''' </summary>
        Protected Const WordConfigurationUrlFormat As String = "http://watch.live.nicovideo.jp/api/configurengword?video={0}&mode={1}&source={2}&type={3}&use_case_unify={4}"

        Private _NGWords As New List(Of NGWord)
        Public ReadOnly Property NGWords As ReadOnlyCollection(Of NGWord)
            Get
                ' Each read wraps the private list itself, so callers cannot add or remove through
                ' it but do see later changes made by this class.
                Return New ReadOnlyCollection(Of NGWord)(_NGWords)
            End Get
        End Property

        Public Sub New()
        End Sub
        Public Sub New(ByVal liveId As Id, ByVal userSession As Net.Cookie)
            MyBase.New(liveId, userSession)

            Dim xml As String = GetContent(New Uri(String.Format(WordConfigurationUrlFormat, liveId, "get", "", "", "")))
            Fill(xml)
        End Sub

        Public Shared Function Load(ByVal liveId As Id, ByVal userSession As Net.Cookie) As WordConfiguration
            Return New WordConfiguration(liveId, userSession)
        End Function

        Private Sub Fill(ByVal xmlDocumentText As String)
            Dim ns As XNamespace = "" ' なぜ名前空間が付与されているかはわかりません
            Dim xmlRoot As XName = ns.GetName("response_ngword")
            Dim xmlError As XName = ns.GetName("error")
            Dim xmlStatus As XName = ns.GetName("status")
            Dim xmlCode As XName = ns.GetName("code")
            Dim xmlDescription As XName = ns.GetName("description")
            Dim xmlNGClient As XName = ns.GetName("ngclient")
            Dim xmlType As XName = ns.GetName("type")
            Dim xmlRegTime As XName = ns.GetName("register_time")
            Dim xmlSource As XName = ns.GetName("source")
            Dim xmlIsRegex As XName = ns.GetName("is_regex")
            Dim xmlUseCaseUnify As XName = ns.GetName("use_case_unify")

            Dim doc As XDocument = Nothing
            Try
                ' Malformed XML is rethrown as a NicoVideoException with no status, code or
                ' description, keeping the XmlException as the inner exception.
                doc = XDocument.Parse(xmlDocumentText)
            Catch ex As XmlException
                Throw New NicoVideoException(Nothing, ex)
            End Try

            ' The VB axis Value is Nothing only when no error element exists, so any error
            ' element, even an empty one, aborts the load before any entry is read.
            If doc.Elements(xmlRoot).Elements(xmlError).Value IsNot Nothing Then
                Throw New NicoVideoException(doc.Elements(xmlRoot).AttributeValue(xmlStatus), _
                                             doc.Elements(xmlRoot).Elements(xmlError).Elements(xmlCode).Value, _
                                             doc.Elements(xmlRoot).Elements(xmlError).Elements(xmlDescription).Value, _
                                             Nothing)
            End If

            ' Each entry is parsed in its own Try, and a failing entry is dropped silently, so one
            ' bad ngclient never stops the rest from loading.
            For Each ngclient In doc.Descendants(xmlNGClient)
                Try
                    ' 種類
                    Dim typeElement As String = ngclient.Elements(xmlType).Value
                    Dim wordType As NGWordSourceType
                    ' Matching is case-sensitive on lower-case names; any other text, including a
                    ' missing type element, gives None.
                    If typeElement = "command" Then
                        wordType = NGWordSourceType.Command
                    ElseIf typeElement = "id" Then
                        wordType = NGWordSourceType.Id
                    ElseIf typeElement = "word" Then
                        wordType = NGWordSourceType.Word
                    Else
                        wordType = NGWordSourceType.None
                    End If

                    ' 登録日時 (UNIX time)
                    Dim registerUnixTime As Int64
                    ' A missing or non-numeric register_time leaves the value at 0.
                    Int64.TryParse(ngclient.Elements(xmlRegTime).Value, registerUnixTime)

                    ' source is read from a child element, but is_regex and use_case_unify come
                    ' from attributes, and each flag is true only for the exact text true.
                    Dim word As New NGWord(wordType, _
                                           ngclient.Elements(xmlSource).Value, _
                                           ngclient.AttributeValue(xmlIsRegex) = "true", _
                                           ngclient.AttributeValue(xmlUseCaseUnify) = "true", _
                                           registerUnixTime)
                    _NGWords.Add(word)
                Catch ex As Exception
                End Try
            Next
        End Sub

        Public Sub AddNGWord(ByVal word As NGWord)
            If word Is Nothing Then Throw New ArgumentNullException("word")
            ' Regex entries are refused before any request is made, so neither the server nor the
            ' list changes.
            If word.SourceIsRegEx Then Throw New NotSupportedException()

            ' Any SourceType other than the three below, such as None, sends the type parameter
            ' empty.
            Dim typeElement As String = ""
            Select Case word.SourceType
                Case NGWordSourceType.Word
                    typeElement = "WORD"
                Case NGWordSourceType.Command
                    typeElement = "COMMAND"
                Case NGWordSourceType.Id
                    typeElement = "ID"
            End Select

            ' GetContent runs before the local add, so a request that throws, or a reply that
            ' holds an error element, such as for a rejected word, leaves the list unchanged.
            Dim result As String = GetContent(New Uri(String.Format(WordConfigurationUrlFormat, _
                                                                    Id, "add", Uri.EscapeDataString(word.Source), _
                                                                    typeElement, _
                                                                    If(word.SourceNeedNormalization, "true", "false"))))
            ' Unlike Fill, this does not wrap a malformed reply, which surfaces as the
            ' XmlException from Parse.
            Dim reply As IEnumerable(Of XElement) = XDocument.Parse(result).Elements("response_ngword")
            If reply.Elements("error").Value IsNot Nothing Then
                Throw New NicoVideoException(reply.AttributeValue("status"), _
                                             reply.Elements("error").Elements("code").Value, _
                                             reply.Elements("error").Elements("description").Value, _
                                             Nothing)
            End If
            _NGWords.Add(word)
        End Sub

        Public Sub RemoveNGWord(ByVal word As NGWord)
            If word Is Nothing Then Throw New ArgumentNullException("word")

            ' Only the local list changes and no request is sent; List.Remove drops just the first
            ' entry equal to word.
            _NGWords.Remove(word)
        End Sub

        ''' <summary>コメントからNGワードの追加を行います。</summary>
        Public Sub AddNGWordFrom(ByVal comment As LiveCommentMessage)
            ' Builds a non-regex Id entry for the comment's author, stamped with the current UTC
            ' seconds since 1970, and sends it through AddNGWord, so the server request and error
            ' check apply too.
            AddNGWord(New NGWord(NGWordSourceType.Id, comment.UserId, False, False, CLng((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)))
        End Sub

        ''' <summary>コメントからNGワードの削除を行います。</summary>
        Public Sub RemoveNGWordFrom(ByVal comment As LiveCommentMessage)
            ' Unlike AddNGWordFrom, this touches only the local list, and it removes every Id
            ' entry for that user, not just one.
            _NGWords.RemoveAll(Function(word) word.SourceType = NGWordSourceType.Id AndAlso word.Source = comment.UserId)
        End Sub

        ''' <summary>コメントにNGワードを評価して、このクラスに反映します。</summary>
        Friend Sub BuildComment(ByVal comment As LiveCommentMessage)
            ' Commands are matched against whole space-separated tokens; for example Mail "a  b"
            ' splits to {"a", "b"} because empty entries are dropped.
            Dim args() As String = comment.Mail.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

            For Each word As NGWord In NGWords
                Select Case word.SourceType
                    Case NGWordSourceType.Word
                        ' Only the first match's text is added to NGWords, but the Replace below
                        ' marks every match.
                        Dim regexMatch As Match = Regex.Match(comment.Text, word.RegExPattern)
                        If regexMatch.Success = False Then
                            Continue For
                        End If
                        comment.ContainsNGWords = True
                        comment.NGWords.Add(regexMatch.Groups(0).Value)
                        ' Seeding from Text on the first hit lets later Word entries add their
                        ' markers to the already marked text instead of starting over.
                        If comment.HighlightedText = "" Then
                            comment.HighlightedText = comment.Text
                        End If
                        ' Each whole match ($0) is wrapped between the private-use characters
                        ' U+E000 and U+E001.
                        comment.HighlightedText = Regex.Replace(comment.HighlightedText, word.RegExPattern, ChrW(&HE000) & "$0" & ChrW(&HE001))
                    Case NGWordSourceType.Id
                        If comment.UserId = word.Source Then
                            comment.IsByNGUser = True
                        End If
                    Case NGWordSourceType.Command
                        ' A command counts only as an exact whole token, so a Source found inside
                        ' a longer token does not set the flag.
                        If args.Contains(word.Source) Then
                            comment.ContainsNGCommands = True
                        End If
                End Select
            Next
        End Sub
    End Class
End Namespace
