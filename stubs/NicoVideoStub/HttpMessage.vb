' Stand-in for the site's servers (see README): one HTTP request read from a client, and the
' answer written back.
Imports System.Collections.Specialized

''' <summary>One HTTP request, as a proxy or, after CONNECT, the tunnelled server reads it.</summary>
Public Class StubRequest
    Public Property Method As String
    Public Property Url As Uri
    Public ReadOnly Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Body As String = ""

    ''' <summary>Reads one request; Nothing when the client closed first.</summary>
    ''' <param name="scheme">The scheme of a tunnel, whose request lines carry only the path.</param>
    Public Shared Function Read(ByVal stream As Stream, ByVal scheme As String) As StubRequest
        Dim head As String = ReadHead(stream)
        If head = "" Then Return Nothing

        Dim lines() As String = head.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim requestLine() As String = lines(0).Split(" "c)
        Dim request As New StubRequest With {.Method = requestLine(0)}
        For Each line In lines.Skip(1)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then request.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next

        If request.Method = "CONNECT" Then
            request.Url = New Uri("https://" & requestLine(1))
        ElseIf requestLine(1).StartsWith("/") Then
            request.Url = New Uri(scheme & "://" & request.Headers("Host") & requestLine(1))
        Else
            request.Url = New Uri(requestLine(1))
        End If

        If request.Header("Expect").ToLowerInvariant() = "100-continue" Then
            Dim continueLine() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(continueLine, 0, continueLine.Length)
        End If

        Dim length As Integer
        ' Only a Content-Length body is read, so a body sent with Transfer-Encoding chunked stays
        ' unread in this stub, unlike an HTTP/1.1 server, which must accept chunked bodies.
        If Integer.TryParse(request.Header("Content-Length"), length) AndAlso length > 0 Then
            Dim body(length - 1) As Byte
            Dim received As Integer = 0
            While received < length
                Dim count As Integer = stream.Read(body, received, length - received)
                If count = 0 Then Exit While
                received += count
            End While
            request.Body = Encoding.UTF8.GetString(body, 0, received)
        End If
        Return request
    End Function

    Private Shared Function ReadHead(ByVal stream As Stream) As String
        Dim bytes As New List(Of Byte)
        While bytes.Count < 4 OrElse Not (bytes(bytes.Count - 4) = 13 AndAlso bytes(bytes.Count - 3) = 10 AndAlso bytes(bytes.Count - 2) = 13 AndAlso bytes(bytes.Count - 1) = 10)
            Dim value As Integer = stream.ReadByte()
            If value < 0 Then Return ""
            bytes.Add(CByte(value))
        End While
        Return Encoding.ASCII.GetString(bytes.ToArray())
    End Function

    ''' <summary>The header's value, or "" when the request has none.</summary>
    Public Function Header(ByVal name As String) As String
        Dim value As String = Nothing
        Return If(Headers.TryGetValue(name, value), value, "")
    End Function

    Public Function Query() As NameValueCollection
        Return Web.HttpUtility.ParseQueryString(Url.Query)
    End Function

    ''' <summary>The posted fields, urlencoded or multipart/form-data.</summary>
    Public Function Form() As NameValueCollection
        Dim contentType As String = Header("Content-Type")
        If Not contentType.StartsWith("multipart/form-data") Then Return Web.HttpUtility.ParseQueryString(Body)

        Dim fields As New NameValueCollection
        ' A part matches only where its name attribute ends the header block, so a file part with
        ' a filename or its own Content-Type line is dropped, where a real multipart parser keeps
        ' it.
        For Each part As Match In Regex.Matches(Body, "name=""(?<name>[^""]*)""\r\n\r\n(?<value>.*?)\r\n--", RegexOptions.Singleline)
            fields(part.Groups("name").Value) = part.Groups("value").Value
        Next
        Return fields
    End Function

    ''' <summary>The value of the named cookie, or Nothing.</summary>
    Public Function Cookie(ByVal name As String) As String
        For Each pair In Header("Cookie").Split(";"c, ","c)
            Dim parts() As String = pair.Split(New Char() {"="c}, 2)
            If parts.Length = 2 AndAlso parts(0).Trim() = name Then Return parts(1).Trim()
        Next
        Return Nothing
    End Function
End Class

''' <summary>An answer with a body of UTF-8 text.</summary>
Public Class StubResponse
    Public Property StatusCode As Integer = 200
    Public Property ContentType As String
    Public Property Body As String
    Public Property SetCookie As String

    Public Sub New(ByVal contentType As String, ByVal body As String)
        Me.ContentType = contentType
        Me.Body = body
    End Sub

    Public Shared Function Xml(ByVal element As XElement) As StubResponse
        Return New StubResponse("text/xml", "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & element.ToString())
    End Function

    Public Sub Write(ByVal stream As Stream)
        Dim content() As Byte = Encoding.UTF8.GetBytes(Body)
        Dim head As New StringBuilder
        ' Every status but 200 gets the phrase Not Found, unlike HTTP, where each code has its own
        ' reason phrase.
        head.Append("HTTP/1.1 " & StatusCode & If(StatusCode = 200, " OK", " Not Found") & vbCrLf)
        head.Append("Content-Type: " & ContentType & "; charset=utf-8" & vbCrLf)
        head.Append("Content-Length: " & content.Length & vbCrLf)
        If SetCookie IsNot Nothing Then head.Append("Set-Cookie: " & SetCookie & vbCrLf)
        ' Mono keeps a proxied connection for the next request unless Proxy-Connection says close.
        head.Append("Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
        Dim headBytes() As Byte = Encoding.ASCII.GetBytes(head.ToString())
        stream.Write(headBytes, 0, headBytes.Length)
        stream.Write(content, 0, content.Length)
        stream.Flush()
    End Sub
End Class
