Imports System.Globalization
Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Downloads and parses the getstreaminfo XML for a live broadcast into its title, description,
''' community name and community icon URI. The constructor passes only the ID to the base. Fill()
''' then formats the request URL, fetches it with GetContent, and hands the text to Fill(String),
''' which checks the root status attribute before reading values. The properties return fields
''' directly, with no guard.
''' </summary>
Public Class StreamInfo : Inherits IdClientBase

    ''' <summary>
    ''' The ID becomes the last path segment of the URL, not a query parameter.
    ''' </summary>
    Protected Const StreamInfoUrlFormat As String = _
        "http://live.nicovideo.jp/api/getstreaminfo/{0}"

    Private _Title As String

    Private _Description As String

    Private _StationName As String

    Private _StationIconUri As Uri

    Public ReadOnly Property Title() As String

        Get

            Return _Title

        End Get

    End Property

    Public ReadOnly Property Description() As String

        Get

            Return _Description

        End Get

    End Property

    Public ReadOnly Property StationName() As String

        Get

            Return _StationName

        End Get

    End Property

    Public ReadOnly Property StationIconUri() As Uri

        Get

            Return _StationIconUri

        End Get

    End Property

    Public Sub New(ByVal liveId As Id)

        MyBase.New(liveId)

        Fill()

    End Sub

    Public Shared Function Load(ByVal liveId As Id) As StreamInfo

        Return New StreamInfo(liveId)

    End Function

    Private Sub Fill()

        ' InvariantCulture keeps the ID's formatting independent of the current thread's culture.
        Dim content As String = _
            GetContent(New Uri(String.Format(CultureInfo.InvariantCulture, StreamInfoUrlFormat, Id)))

        Fill(content)

    End Sub

    Private Sub Fill(ByVal xmlDocumentText As String)

        ' Declare namespaces for comparison

        Dim XmlNamespace As XNamespace = ""

        ' API namespace

        Dim GetStreamInfoName As XName = XmlNamespace.GetName("getstreaminfo")

        Dim StatusName As XName = XmlNamespace.GetName("status")

        Dim ErrorName As XName = XmlNamespace.GetName("error")

        Dim CodeName As XName = XmlNamespace.GetName("code")

        ' Used twice below: for the description under error and for the description under
        ' streaminfo.
        Dim DescriptionName As XName = XmlNamespace.GetName("description")

        Dim StreamInfoName As XName = XmlNamespace.GetName("streaminfo")

        Dim TitleName As XName = XmlNamespace.GetName("title")

        Dim CommunityInfoName As XName = XmlNamespace.GetName("communityinfo")

        Dim NameName As XName = XmlNamespace.GetName("name")

        Dim ThumbnailName As XName = XmlNamespace.GetName("thumbnail")

        ' Parse XML into XDocument

        Dim XmlDocument As XDocument = Nothing

        Try

            XmlDocument = XDocument.Parse(xmlDocumentText)

        Catch ex As XmlException

            ' Malformed XML becomes a NicoVideoException holding the XmlException; other
            ' exceptions from Parse pass through.
            Throw New NicoVideoException(Nothing, ex)

        End Try

        ' Raise exception if status isn't ok

        If XmlDocument.Elements(GetStreamInfoName).AttributeValue(StatusName).ToUpperInvariant <> "OK" Then

            ' A status of ok in any casing passes. Otherwise the status, error code and
            ' description are reported, and any of them may be Nothing if its element is absent.
            Throw New NicoVideoException(XmlDocument.Elements(GetStreamInfoName).AttributeValue(StatusName), _
                                         XmlDocument.Elements(GetStreamInfoName).Elements(ErrorName).Elements(CodeName).Value, _
                                         XmlDocument.Elements(GetStreamInfoName).Elements(ErrorName).Elements(DescriptionName).Value, _
                                         Nothing)

        End If

        ' Else...
        ' Get information

        ' Title and Description

        _Title = XmlDocument.Elements(GetStreamInfoName).Elements(StreamInfoName).Elements(TitleName).Value
        ' Title and description are plain strings and become Nothing when absent, since the VB
        ' Value property returns Nothing for an empty sequence.
        _Description = XmlDocument.Elements(GetStreamInfoName).Elements(StreamInfoName).Elements(DescriptionName).Value

        ' Station Name and Uri

        _StationName = XmlDocument.Elements(GetStreamInfoName).Elements(CommunityInfoName).Elements(NameName).Value
        ' These reads are not inside a Try, so New Uri's exceptions propagate unwrapped instead of
        ' as NicoVideoException. A missing thumbnail passes Nothing and gives
        ' ArgumentNullException, and a value that is not an absolute URI gives UriFormatException.
        _StationIconUri = New Uri(XmlDocument.Elements(GetStreamInfoName).Elements(CommunityInfoName).Elements(ThumbnailName).Value)

        ' Done

    End Sub

End Class
