' Loads a video's title, description, thumbnail, length and counters from the getthumbinfo XML API
' into a VideoInfo. The Id constructor and Connect both create a fresh Info and call Fill, which
' downloads the XML and passes it to the parsing overload. Connect(videoId) first rebinds the
' client's Id through Construct, because the download URL is built from Id. CreateVideoInfo runs
' the Id constructor inside Using and hands back the filled Info.
Imports System.Globalization
Imports System.Xml
Imports System.Xml.Linq

''' <summary>他のニコニコのユーザーが作成した動画を操作します。</summary>
Public Class VideoClient : Inherits IdClientBase
    Private Const VideoInfoUrlFormat As String = "http://ext.nicovideo.jp/api/getthumbinfo/{0}"

    Public ReadOnly Property Info As VideoInfo

    ''' <summary>
    ''' Leaves Info as Nothing until Connect is called.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal videoId As Id)
        MyBase.New(videoId)

        _Info = New VideoInfo(videoId)
        Fill()
    End Sub

    ''' <summary>Loads the Info of the given video, as New(videoId) does.</summary>
    Public Sub Connect(ByVal videoId As Id)
        ' Construct must run before Fill, because the URL is built from Id.
        Construct(videoId)
        _Info = New VideoInfo(videoId)
        Fill()
    End Sub
    ''' <summary>Loads the Info of this client's video again.</summary>
    Public Sub Connect()
        Connect(Id)
    End Sub

    Public Shared Function CreateVideoInfo(ByVal videoId As Id) As VideoInfo
        Dim result As VideoInfo
        ' The client is disposed on leaving Using, but the VideoInfo it built is still returned.
        Using client As New VideoClient(videoId)
            result = client.Info
        End Using
        Return result
    End Function

    Private Sub Fill()
        Dim xml As String = GetContent(New Uri(String.Format(CultureInfo.InvariantCulture, VideoInfoUrlFormat, Id)))
        Fill(xml)
    End Sub

    Private Sub Fill(ByVal xmlDocumentText As String)
        Dim ns As XNamespace = "" ' なぜ名前空間が付与されているかはわかりません
        Dim xmlRoot As XName = ns.GetName("nicovideo_thumb_response")
        Dim xmlStatus As XName = ns.GetName("status")
        Dim xmlError As XName = ns.GetName("error")
        Dim xmlCode As XName = ns.GetName("code")
        Dim xmlDescription As XName = ns.GetName("description")
        Dim xmlThumb As XName = ns.GetName("thumb")
        Dim xmlTitle As XName = ns.GetName("title")
        Dim xmlThumbnailUrl As XName = ns.GetName("thumbnail_url")
        Dim xmlLength As XName = ns.GetName("length")
        Dim xmlViewCounter As XName = ns.GetName("view_counter")
        Dim xmlCommentNum As XName = ns.GetName("comment_num")
        Dim xmlMyListCounter As XName = ns.GetName("mylist_counter")

        Dim doc As XDocument = Nothing
        Try
            doc = XDocument.Parse(xmlDocumentText)
        Catch ex As XmlException
            Throw New NicoVideoException(Nothing, ex)
        End Try

        ' Status is compared case-insensitively; anything but ok throws with the error element's
        ' code and description before Info is touched.
        If doc.Elements(xmlRoot).AttributeValue(xmlStatus).ToUpperInvariant() <> "OK" Then
            Throw New NicoVideoException(doc.Elements(xmlRoot).AttributeValue(xmlStatus), _
                                         doc.Elements(xmlRoot).Elements(xmlError).Elements(xmlCode).Value, _
                                         doc.Elements(xmlRoot).Elements(xmlError).Elements(xmlDescription).Value, _
                                         Nothing)
        End If

        Try
            _Info.Title = doc.Elements(xmlRoot).Elements(xmlThumb).Elements(xmlTitle).Value
            _Info.Description = doc.Elements(xmlRoot).Elements(xmlThumb).Elements(xmlDescription).Value
            _Info.ThumbnailUri = New Uri(doc.Elements(xmlRoot).Elements(xmlThumb).Elements(xmlThumbnailUrl).Value)

            Dim arr() As String
            Dim min As Integer
            Dim sec As String
            ' length holds minutes and seconds; for example 12:34 splits to {12, 34} and gives a
            ' TimeSpan of 12 minutes 34 seconds, the seconds reaching TimeSpan through implicit
            ' conversion.
            arr = doc.Elements(xmlRoot).Elements(xmlThumb).Elements(xmlLength).Value.Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
            min = arr(0)
            sec = arr(1)
            _Info.Duration = New TimeSpan(0, min, sec)

            Dim thumb As IEnumerable(Of XElement) = doc.Elements(xmlRoot).Elements(xmlThumb)
            ' A property passed ByRef is copied back after the call, so an unparsable counter sets
            ' the count to 0.
            Integer.TryParse(thumb.Elements(xmlViewCounter).Value, _Info.ViewCount)
            Integer.TryParse(thumb.Elements(xmlCommentNum).Value, _Info.CommentCount)
            Integer.TryParse(thumb.Elements(xmlMyListCounter).Value, _Info.MyListCount)

        Catch ex As Exception
            ' Any failure above, such as a missing thumb element or a bad thumbnail URL, is
            ' rethrown with the status and the original exception as inner; fields set before the
            ' failure keep their values.
            Throw New NicoVideoException(doc.Elements(xmlRoot).AttributeValue(xmlStatus), Nothing, Nothing, ex)
        End Try
    End Sub
End Class
