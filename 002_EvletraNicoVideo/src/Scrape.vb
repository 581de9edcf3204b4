''' <summary>
''' 公式・非公式の各 API を経由しないで取得した情報を扱います。
''' </summary>
Public Class Scrape
    Inherits ClientBase

    ''' <summary>
    ''' ユーザー プロフィールを取得します。
    ''' </summary>
    ''' <param name="id">プロフィールを取得するユーザー ID</param>
    ''' <returns>取得されたユーザー プロフィール</returns>
    Public Function LoadUser(id As Id) As User
        ' Scrapes the public profile page; the result is Nothing when the name pattern is not
        ' found, for example when the page layout differs.
        Dim html As String = Me.GetContent(New Uri("http://www.nicovideo.jp/user/" & id.ToString))
        Dim m As System.Text.RegularExpressions.Match
        ' Without Singleline, .*? cannot cross a line break, so the name must sit on one line
        ' between the strong tag and the trailing さん.
        Const NamePattern As String = "<strong style=""font-size:18px; line-height:1;"">(?<name>.*?)</strong> さん"
        m = System.Text.RegularExpressions.Regex.Match(html, NamePattern)
        Dim user As User = Nothing
        If m.Success Then
            user = New User(id)
            ' The captured name is HTML-decoded, so an entity such as &amp; becomes its character.
            user.Name = Web.HttpUtility.HtmlDecode(m.Groups("name").Value)
        End If
        Return user
    End Function

    ''' <summary>
    ''' 埋め込み生放送を表す <see cref="LiveStreaming.LiveProgram"/> を取得します。
    ''' </summary>
    ''' <param name="id">取得する生放送の Id</param>
    ''' <returns>取得された生放送オブジェクト</returns>
    Public Function LoadLiveProgram(id As Id) As LiveStreaming.LiveProgram
        ' Each piece of the embed page is matched by its own pattern; a piece that is not found
        ' leaves its property at the default instead of failing the load.
        Dim announceText As String = Me.GetContent(New Uri("http://live.nicovideo.jp/embed/" & id.ToString))
        Dim result As New LiveStreaming.LiveProgram(id)
        Dim m As System.Text.RegularExpressions.Match
        Const TitlePattern As String = "<a href=""http://live.nicovideo.jp/(?<dir>watch|gate)/lv\d+"" target=""_blank"" title=""(?<title>.*?)"">"
        m = System.Text.RegularExpressions.Regex.Match(announceText, TitlePattern, System.Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then
            result.Title = Web.HttpUtility.HtmlDecode(m.Groups("title").Value)
            ' A watch link marks the program as on air; a gate link leaves IsOnAir unchanged.
            If m.Groups("dir").Value = "watch" Then
                result.IsOnAir = True
            End If
        End If
        ' Takes the co or ch number out of the banner image source; a path ending in co123.jpg
        ' yields co123.
        Const CommunityIdPattern As String = "<img src=""[\w:/\?\.]*?(?<id>(co|ch)\d+)[\w:/\?\.]*?"" class=""banner"">"
        m = System.Text.RegularExpressions.Regex.Match(announceText, CommunityIdPattern, System.Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then
            result.ChannelCommunity = New ChannelCommunity(m.Groups("id").Value)
        Else
            ' An empty ChannelCommunity keeps the Name and IconUri assignments below from hitting
            ' Nothing.
            result.ChannelCommunity = New ChannelCommunity()
        End If
        Const CommunityTitlePattern As String = "<span class=""community"" title=""(?<name>.*?)"">"
        m = System.Text.RegularExpressions.Regex.Match(announceText, CommunityTitlePattern, System.Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then
            result.ChannelCommunity.Name = Web.HttpUtility.HtmlDecode(m.Groups("name").Value)
        End If
        Const CommunityImageUriPattern As String = "<img src=""(?<icon>[\w:/\?\.]*?)"" class=""banner"">"
        m = System.Text.RegularExpressions.Regex.Match(announceText, CommunityImageUriPattern, System.Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then
            Dim imageJpUriString As String = m.Groups("icon").Value
            ' A relative banner path is joined to the live host, so img/a.jpg becomes that host
            ' followed by img/a.jpg.
            If Not imageJpUriString.StartsWith("http://") Then
                imageJpUriString = "http://live.nicovideo.jp/" & imageJpUriString
            End If
            result.ChannelCommunity.IconUri = New Uri(imageJpUriString, UriKind.RelativeOrAbsolute)
        End If

        ' The pattern holds two spaces between class and title, so it matches only that exact
        ' spacing.
        Const InfoTextPattern As String = "<p class=""small""  title=""(?<desc>.*?)"""
        m = System.Text.RegularExpressions.Regex.Match(announceText, InfoTextPattern, System.Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then
            result.Description = Web.HttpUtility.HtmlDecode(m.Groups("desc").Value)
        End If
        Return result
    End Function
End Class
