' Fetches HTML pages and pulls fields out of them with regular expressions. LoadUser returns a
' User only when the name pattern matches, and Nothing otherwise. LoadLiveProgram always returns a
' program and fills each field only when its own pattern matches, so unmatched fields keep their
' defaults. Any change in the page markup makes the matching pattern miss without an error.
Imports System.Web
Imports System.Text.RegularExpressions

''' <summary>HTMLページをスクレイプするクラス。</summary>
Public Class Scrape : Inherits ClientBase
    Public Sub New()
    End Sub
    Public Sub New(ByVal userSession As Net.Cookie)
        MyBase.New(userSession)
    End Sub

    ''' <summary>Webページへアクセスし、ユーザー情報を読み込みます。</summary>
    Public Function LoadUser(ByVal id As Id) As User
        Dim html As String = GetContent(New Uri("http://www.nicovideo.jp/user/" & id.ToString()))

        ' The match needs this exact inline style and the trailing さん text, so any other markup
        ' makes LoadUser return Nothing.
        Dim namePattern As String = "<strong style=""font-size:18px; line-height:1;"">(?<name>.*?)</strong> さん"
        Dim regexMatch As Match = Regex.Match(html, namePattern)
        Dim result As User = Nothing
        If regexMatch.Success Then
            result = New User(id)
            ' The captured name is HTML-decoded, e.g. "&amp;" becomes "&".
            result.Name = HttpUtility.HtmlDecode(regexMatch.Groups("name").Value)
        End If
        Return result
    End Function

    ''' <summary>Webページへアクセスし、生放送の情報を読み込みます。</summary>
    Public Function LoadLiveProgram(ByVal id As Id) As LiveStreaming.LiveProgram
        Dim html As String = GetContent(New Uri("http://live.nicovideo.jp/embed/" & id.ToString()))
        Dim titlePattern, stationIdPattern, stationNamePattern As String
        Dim regexMatch As Match
        Dim result As New LiveStreaming.LiveProgram(id)

        ' The dir group tells watch from gate, and only watch sets IsOnAir; otherwise it is left
        ' untouched. Singleline lets .*? cross line breaks.
        titlePattern = "<a href=""http://live.nicovideo.jp/(?<dir>watch|gate)/lv\d+"" target=""_blank"" title=""(?<title>.*?)"">"
        regexMatch = Regex.Match(html, titlePattern, RegexOptions.Singleline)
        If regexMatch.Success Then
            result.Title = HttpUtility.HtmlDecode(regexMatch.Groups("title").Value)
            If regexMatch.Groups("dir").Value = "watch" Then
                result.IsOnAir = True
            End If
        End If

        ' The station id is the co or ch prefix plus its digits found in the banner src; without a
        ' match, the Station is created with no id.
        stationIdPattern = "<img src=""[\w:/\?\.]*?(?<id>(co|ch)\d+)[\w:/\?\.]*?"" class=""banner"">"
        regexMatch = Regex.Match(html, stationIdPattern, RegexOptions.Singleline)
        If regexMatch.Success Then
            result.Builder.Station = New LiveStreaming.Station(New Id(regexMatch.Groups("id").Value))
        Else
            result.Builder.Station = New LiveStreaming.Station
        End If

        stationNamePattern = "<span class=""community"" title=""(?<name>.*?)"">"
        regexMatch = Regex.Match(html, stationNamePattern, RegexOptions.Singleline)
        If regexMatch.Success Then
            result.Station.Name = HttpUtility.HtmlDecode(regexMatch.Groups("name").Value)
        End If

        Dim iconPattern As String = "<img src=""(?<icon>[\w:/\?\.]*?)"" class=""banner"">"
        regexMatch = Regex.Match(html, iconPattern, RegexOptions.Singleline)
        If regexMatch.Success Then
            Dim icon As String = regexMatch.Groups("icon").Value
            If icon.StartsWith("http://") = False Then
                icon = "http://live.nicovideo.jp/" + icon
            End If
            result.Station.IconUri = New Uri(icon, UriKind.RelativeOrAbsolute)
        End If

        ' The pattern expects two spaces between small" and title, exactly as written.
        Dim descriptionPattern As String = "<p class=""small""  title=""(?<desc>.*?)"""
        regexMatch = Regex.Match(html, descriptionPattern, RegexOptions.Singleline)
        If regexMatch.Success Then
            result.Description = HttpUtility.HtmlDecode(regexMatch.Groups("desc").Value)
        End If

        Return result
    End Function
End Class
