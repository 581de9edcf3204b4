' Downloads and parses the getpublishstatus XML for one live broadcast into a visitor count,
' comment count, token and vote flag. The constructor sets up the base with the ID and session
' cookie, fetches the text with GetContent and passes it to Fill. Fill validates the root status
' attribute, then copies values from the stream element. There is no filled flag: the getters
' return fields directly, and a failed Fill aborts construction instead.
Imports System.Xml
Imports System.Xml.Linq

Namespace LiveStreaming

    Public Class PublishStatus : Inherits IdClientBase

        ''' <summary>
        ''' The live ID fills {0} as the v query parameter; String.Format here uses the current
        ''' culture.
        ''' </summary>
        Protected Const PublishStatusUrlFormat As String = _
            "http://live.nicovideo.jp/api/getpublishstatus?v={0}"

        Private _VisitorCount As Integer

        Private _CommentCount As Integer

        ''' <summary>
        ''' Copied as-is from the token element; Nothing if that element is missing.
        ''' </summary>
        Private _Token As String

        Private _AllowVote As Boolean

        Public ReadOnly Property VisitorCount() As Integer

            Get

                Return _VisitorCount

            End Get

        End Property

        Public ReadOnly Property CommentCount() As Integer

            Get

                Return _CommentCount

            End Get

        End Property

        Public ReadOnly Property Token() As String

            Get

                Return _Token

            End Get

        End Property

        Public ReadOnly Property AllowVote() As Boolean

            Get

                Return _AllowVote

            End Get

        End Property

        ''' <summary>
        ''' 生放送の情報を元に <see cref="PublishStatus" /> クラスの新しいインスタンスを作成します。
        ''' </summary>
        ''' <param name="id">生放送のID</param>
        ''' <param name="userSession">ユーザーセッションのCookie（ログインが必要ならば）</param>
        ''' <remarks>指定されたCookieは、<see cref="Client" />クラスの<see cref="Client.UserSession" />プロパティを使用します。</remarks>
        Public Sub New(ByVal id As Id, ByVal userSession As System.Net.Cookie)

            MyBase.New(id, userSession)

            Dim Content As String = _
                GetContent(New Uri(String.Format(PublishStatusUrlFormat, id)))

            ' Any NicoVideoException from Fill leaves the constructor, so Load never returns a
            ' partly filled object.
            Fill(Content)

        End Sub

        ''' <summary>
        ''' 生放送の情報を取得します。
        ''' </summary>
        ''' <param name="liveId">生放送のID</param>
        ''' <param name="userSession">ユーザーセッションのCookie（ログインが必要ならば）</param>
        ''' <returns>取得された生放送の情報</returns>
        ''' <remarks>指定されたCookieは、<see cref="Client" />クラスの<see cref="Client.UserSession" />プロパティを使用します。</remarks>
        Public Shared Function Load( _
                                ByVal liveId As Id, _
                                ByVal userSession As System.Net.Cookie) _
                                        As PublishStatus

            Return New PublishStatus(liveId, userSession)

        End Function

        Private Sub Fill(ByVal xmlDocumentText As String)

            ' Declare namespaces for comparison

            Dim XmlNamespace As XNamespace = ""

            ' Declare names for comparison

            Dim GetPublishStatusName As XName = XmlNamespace.GetName("getpublishstatus")

            ' All names are in the empty namespace and must match the response's element names
            ' exactly.
            Dim StatusName As XName = XmlNamespace.GetName("status")

            Dim ErrorName As XName = XmlNamespace.GetName("error")

            Dim CodeName As XName = XmlNamespace.GetName("code")

            Dim DescriptionName As XName = XmlNamespace.GetName("description")

            Dim StreamName As XName = XmlNamespace.GetName("stream")

            Dim WatchCountName As XName = XmlNamespace.GetName("watch_count")

            Dim CommentCountName As XName = XmlNamespace.GetName("comment_count")

            Dim TokenName As XName = XmlNamespace.GetName("token")

            Dim AllowVoteName As XName = XmlNamespace.GetName("allow_vote")

            ' Parse XML into XDocument

            Dim XmlDocument As XDocument = Nothing

            Try

                XmlDocument = XDocument.Parse(xmlDocumentText)

            Catch ex As XmlException

                ' Malformed XML is wrapped with the XmlException as the inner exception; other
                ' exceptions from Parse pass through unchanged.
                Throw New NicoVideoException(Nothing, ex)

            End Try

            ' Raise exception if status isn't ok

            If XmlDocument.Elements(GetPublishStatusName).AttributeValue(StatusName).ToUpperInvariant <> "OK" Then

                ' The status is upper-cased before the comparison, so ok in any casing is
                ' accepted. On failure, the code and description are read from the error element,
                ' and either may be Nothing because Value returns Nothing for a missing element.
                Throw New NicoVideoException(XmlDocument.Elements(GetPublishStatusName).AttributeValue(StatusName), _
                                             XmlDocument.Elements(GetPublishStatusName).Elements(ErrorName).Elements(CodeName).Value, _
                                             XmlDocument.Elements(GetPublishStatusName).Elements(ErrorName).Elements(DescriptionName).Value, _
                                             Nothing)

            End If

            ' Else...
            ' Get information

            Try

                ' Integer.Parse throws when watch_count is missing or non-numeric, which sends
                ' control to the catch and fails the whole load. The TryParse on the same element
                ' that follows runs only after Parse has succeeded.
                _VisitorCount = _
                    Integer.Parse(XmlDocument.Elements(GetPublishStatusName).Elements(StreamName).Elements(WatchCountName).Value)

                Integer.TryParse(XmlDocument.Elements(GetPublishStatusName).Elements(StreamName).Elements(WatchCountName).Value, _
                                    _VisitorCount)

                ' comment_count is lenient: for a missing or non-numeric value, TryParse returns
                ' False and stores 0. Passing the field ByRef lets TryParse write it directly.
                Integer.TryParse(XmlDocument.Elements(GetPublishStatusName).Elements(StreamName).Elements(CommentCountName).Value, _
                                    _CommentCount)

                _Token = _
                    XmlDocument.Elements(GetPublishStatusName).Elements(StreamName).Elements(TokenName).Value

                ' Only the exact text 1 gives True; anything else, including a missing element,
                ' gives False.
                _AllowVote = _
                    XmlDocument.Elements(GetPublishStatusName).Elements(StreamName).Elements(AllowVoteName).Value = "1"

            Catch ex As Exception

                ' Wraps any reading failure, keeping the original exception as the inner exception
                ' and passing no code or description.
                Throw New NicoVideoException(XmlDocument.Elements(GetPublishStatusName).AttributeValue(StatusName), Nothing, Nothing, ex)

            End Try

        End Sub

    End Class

End Namespace
