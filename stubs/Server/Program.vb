' Stand-in server for Facebook (Graph API and login dialog) and Twitter (REST API and PIN sign-in),
' on 127.0.0.1; it is neither service. The stand-ins in stubs/ reach it through STUBS_URL, which
' turns https://HOST/PATH?QUERY into http://127.0.0.1:PORT/HOST/PATH?QUERY.
' Start: Server.exe PORT DATAFILE. The data file (JSON) holds the signed-in Facebook user's pages
' and the statuses already on the Twitter timeline; uploaded photos are saved in the folder
' "uploads" beside it. One line is printed per request handled.
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Web
Imports Newtonsoft.Json.Linq

''' <summary>
''' Answers the Facebook and Twitter calls of the stub clients over HTTP. Handle takes the first
''' path segment as the service's host and hands the request to the Facebook dialog, Graph or
''' Twitter handler. These handlers share the in-memory token table and the parsed data file. Tokens
''' exist only in memory, and new statuses are added to the parsed data but never written back to
''' the file.
''' </summary>
Module Program

    Private Class Token
        Public Kind As String
        Public Expires As Date
        Public PageId As String
        Public Pin As String
    End Class

    Private ReadOnly _Tokens As New Dictionary(Of String, Token)
    Private _Data As JObject
    Private _DataFolder As String
    Private _UploadFolder As String
    Private _Root As String
    Private _PostCount As Integer

    Sub Main(args As String())
        _Data = JObject.Parse(File.ReadAllText(args(1)))
        _DataFolder = Path.GetDirectoryName(Path.GetFullPath(args(1)))
        _UploadFolder = Path.Combine(_DataFolder, "uploads")
        Directory.CreateDirectory(_UploadFolder)
        _Root = $"http://127.0.0.1:{args(0)}/"
        Dim listener As New HttpListener
        listener.Prefixes.Add(_Root)
        listener.Start()
        Console.WriteLine("Listening on " & _Root)
        Do
            Dim context As HttpListenerContext = listener.GetContext
            Try
                Handle(context)
            Catch ex As Exception
                Say("ERROR " & ex.Message)
                Reply(context, 500, "text/plain", ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim parts As String() = context.Request.Url.AbsolutePath.TrimStart("/"c).Split({"/"c}, 2)
        Dim host As String = parts(0)
        Dim route As String = If(parts.Length > 1, parts(1), "")
        Dim query As NameValueCollection = context.Request.QueryString
        Dim form As New NameValueCollection
        Dim files As New Dictionary(Of String, Byte())
        ReadBody(context.Request, form, files)
        For Each key As String In query
            If form(key) Is Nothing Then form(key) = query(key)
        Next
        Select Case host
            Case "www.facebook.com"
                FacebookDialog(context, route, form)
            Case "graph.facebook.com"
                FacebookGraph(context, route, form, files)
            Case "api.twitter.com"
                Twitter(context, route, form)
            Case "pbs.twimg.com"
                Dim photo As String = Path.Combine(_DataFolder, Path.GetFileName(route))
                Say($"TWITTER media {route}")
                If File.Exists(photo) Then Reply(context, 200, MimeMapping.GetMimeMapping(photo), File.ReadAllBytes(photo)) Else Reply(context, 404, "text/plain", "Not found")
            Case Else
                Reply(context, 404, "text/plain", "Unknown host " & host)
        End Select
    End Sub

#Region "Facebook"

    Private Sub FacebookDialog(context As HttpListenerContext, route As String, form As NameValueCollection)
        If route = "dialog/oauth" Then
            ' The dialog issues a token and redirects at once, with no login or consent page,
            ' unlike Facebook, which first asks the user to sign in and approve the app.
            Dim value As String = NewToken("short", Setting("facebook", "short_expires_in", 7200))
            Dim seconds As Integer = CInt((_Tokens(value).Expires - Date.UtcNow).TotalSeconds)
            Say($"FACEBOOK login for {form("client_id")} scope={form("scope")}")
            context.Response.RedirectLocation = $"{form("redirect_uri")}#access_token={value}&expires_in={seconds}"
            Reply(context, 302, "text/plain", "")
        Else
            Reply(context, 200, "text/html", "<html><body><p>Success</p></body></html>")
        End If
    End Sub

    Private Sub FacebookGraph(context As HttpListenerContext, route As String, form As NameValueCollection, files As Dictionary(Of String, Byte()))
        If route = "oauth/access_token" Then
            ' The exchange checks only the short-lived token: client_id is just logged and no
            ' client_secret is checked, whereas Facebook requires the app's secret.
            If CheckToken(context, form("fb_exchange_token"), "short", "long") Is Nothing Then Exit Sub
            Dim value As String = NewToken("long", Setting("facebook", "long_expires_in", 5184000))
            Say($"FACEBOOK long-lived token for {form("client_id")}")
            Reply(context, 200, "application/json", New JObject From {{"access_token", value}, {"token_type", "bearer"}, {"expires_in", CInt((_Tokens(value).Expires - Date.UtcNow).TotalSeconds)}}.ToString)
            Exit Sub
        End If
        Dim token As Token = CheckToken(context, form("access_token"), "short", "long", "page")
        If token Is Nothing Then Exit Sub
        Dim target As String = route.Split("/"c)(0)
        Dim edge As String = If(route.Contains("/"), route.Split("/"c)(1), target)
        If route = "me/accounts" Then
            Dim accounts As New JArray
            For Each page As JObject In Pages()
                Dim pageToken As String = NewToken("page", Setting("facebook", "long_expires_in", 5184000))
                _Tokens(pageToken).PageId = CStr(page("id"))
                accounts.Add(New JObject From {{"id", page("id")}, {"name", page("name")}, {"access_token", pageToken}, {"category", "Page"}})
            Next
            Say($"FACEBOOK accounts: {accounts.Count} page(s)")
            Reply(context, 200, "application/json", New JObject From {{"data", accounts}}.ToString)
            Exit Sub
        End If
        ' Apart from the token exchange and me/accounts, only a POST to a feed or photos edge is
        ' served. Any other Graph path, or a GET, gets error 100, though Facebook answers many
        ' such reads.
        If context.Request.HttpMethod <> "POST" OrElse Not {"feed", "photos"}.Contains(edge) Then
            GraphError(context, 400, $"Unknown path or method: {route}", "GraphMethodException", 100)
            Exit Sub
        End If
        If target = "me" OrElse target = "photos" Then
            If token.Kind = "page" Then
                GraphError(context, 403, "(#200) A page access token cannot post to the user's wall", "OAuthException", 200)
                Exit Sub
            End If
            target = "wall"
        ElseIf Not Pages().Any(Function(page) CStr(page("id")) = target) Then
            GraphError(context, 404, $"Unsupported post request. Object with ID '{target}' does not exist", "GraphMethodException", 100)
            Exit Sub
        ElseIf token.PageId <> target Then
            GraphError(context, 403, $"(#200) The access token cannot post to page {target}", "OAuthException", 200)
            Exit Sub
        End If
        _PostCount += 1
        Dim postId As String = $"{If(target = "wall", "1", target)}_{_PostCount}"
        If edge = "photos" Then
            If Not files.ContainsKey("source") Then
                GraphError(context, 400, "(#324) Requires upload file", "OAuthException", 324)
                Exit Sub
            End If
            Dim saved As String = Path.Combine(_UploadFolder, $"{postId}{Path.GetExtension(form("source.filename"))}")
            File.WriteAllBytes(saved, files("source"))
            Using photo As Image = Image.FromFile(saved)
                Say($"FACEBOOK photo to {target}: caption=""{OneLine(form("caption"))}"" file={saved} size={photo.Width}x{photo.Height} type={form("source.type")}")
            End Using
        Else
            Say($"FACEBOOK feed to {target}: message=""{OneLine(form("message"))}""")
        End If
        Reply(context, 200, "application/json", New JObject From {{"id", postId}}.ToString)
    End Sub

    Private Function Pages() As IEnumerable(Of JObject)
        Return If(_Data.SelectToken("facebook.pages"), New JArray).OfType(Of JObject)
    End Function

    Private Function CheckToken(context As HttpListenerContext, value As String, ParamArray kinds As String()) As Token
        Dim token As Token = Nothing
        If String.IsNullOrEmpty(value) OrElse Not _Tokens.TryGetValue(value, token) OrElse Not kinds.Contains(token.Kind) Then
            GraphError(context, 400, "Invalid OAuth access token.", "OAuthException", 190)
            Return Nothing
        End If
        If token.Expires < Date.UtcNow Then
            GraphError(context, 400, "Error validating access token: Session has expired.", "OAuthException", 190)
            Return Nothing
        End If
        Return token
    End Function

    Private Sub GraphError(context As HttpListenerContext, status As Integer, message As String, type As String, code As Integer)
        Say($"FACEBOOK error: {message}")
        Reply(context, status, "application/json", New JObject From {{"error", New JObject From {{"message", message}, {"type", type}, {"code", code}}}}.ToString)
    End Sub

#End Region

#Region "Twitter"

    Private Sub Twitter(context As HttpListenerContext, route As String, form As NameValueCollection)
        ' Only the token is taken from the OAuth header. Its signature, nonce, timestamp and
        ' consumer key are never checked, whereas Twitter refuses a request whose signature does
        ' not verify.
        Dim auth As NameValueCollection = OAuthHeader(context.Request.Headers("Authorization"))
        For Each key As String In auth
            If form(key) Is Nothing Then form(key) = auth(key)
        Next
        Select Case route
            Case "oauth/request_token"
                Dim value As String = NewToken("request", 900)
                _Tokens(value).Pin = New Random().Next(1000000, 9999999).ToString
                Say("TWITTER request token")
                Reply(context, 200, "text/plain", $"oauth_token={value}&oauth_token_secret={Guid.NewGuid:N}&oauth_callback_confirmed=true")
            Case "oauth/authorize"
                Dim token As Token = Nothing
                If Not _Tokens.TryGetValue(form("oauth_token") & "", token) OrElse token.Kind <> "request" Then
                    Reply(context, 401, "text/html", "<html><body><p>This page is no longer valid.</p></body></html>")
                    Exit Sub
                End If
                Say("TWITTER authorize page")
                Reply(context, 200, "text/html", $"<html><body><h1>Authorise app</h1><p>You've granted access. Enter this PIN to complete the authorisation process:</p><p><b>{token.Pin}</b></p></body></html>")
            Case "oauth/access_token"
                Dim token As Token = Nothing
                If Not _Tokens.TryGetValue(form("oauth_token") & "", token) OrElse token.Kind <> "request" OrElse token.Pin <> form("oauth_verifier") Then
                    Say("TWITTER access token refused")
                    Reply(context, 401, "text/plain", "Invalid request token or PIN.")
                    Exit Sub
                End If
                _Tokens.Remove(form("oauth_token"))
                Dim value As String = NewToken("access", 3650 * 86400)
                Say("TWITTER access token for " & ScreenName())
                Reply(context, 200, "text/plain", $"oauth_token={value}&oauth_token_secret={Guid.NewGuid:N}&user_id=1&screen_name={ScreenName()}")
            Case "1.1/statuses/update.json", "1.1/statuses/home_timeline.json"
                Dim token As Token = Nothing
                If Not _Tokens.TryGetValue(form("oauth_token") & "", token) OrElse token.Kind <> "access" Then
                    Say("TWITTER refused: invalid or expired token")
                    Reply(context, 401, "application/json", "{""errors"":[{""code"":89,""message"":""Invalid or expired token.""}]}")
                ElseIf route.Contains("update") Then
                    Dim statuses As JArray = TwitterStatuses()
                    ' A new id is one more than the highest stored id, so ids run in sequence,
                    ' unlike Twitter's time-based ids.
                    Dim status As New JObject From {{"id", statuses.Select(Function(s) CLng(s("id"))).DefaultIfEmpty(0).Max + 1}, {"created_at", Date.UtcNow.ToString("o")}, {"screen_name", ScreenName()}, {"text", form("status")}}
                    statuses.Add(status)
                    Say($"TWITTER status {status("id")} by {ScreenName()}: ""{OneLine(form("status"))}""")
                    Reply(context, 200, "application/json", StatusJson(status).ToString)
                Else
                    Dim since As Long = CLng(Val(form("since_id")))
                    Dim count As Integer = If(form("count") Is Nothing, 20, CInt(form("count")))
                    ' Here screen_name filters the home timeline, though Twitter's home_timeline
                    ' takes no such parameter. The count is not capped, where Twitter limits it to
                    ' 200.
                    Dim found = TwitterStatuses.OfType(Of JObject).Where(Function(s) CLng(s("id")) > since AndAlso (form("screen_name") Is Nothing OrElse String.Equals(CStr(s("screen_name")), form("screen_name"), StringComparison.OrdinalIgnoreCase))).OrderByDescending(Function(s) CLng(s("id"))).Take(count).ToList
                    Say($"TWITTER home timeline since {since}, count {count}: {found.Count} status(es)")
                    Reply(context, 200, "application/json", New JArray(found.Select(AddressOf StatusJson)).ToString)
                End If
            Case Else
                Reply(context, 404, "application/json", "{""errors"":[{""code"":34,""message"":""Sorry, that page does not exist.""}]}")
        End Select
    End Sub

    Private Function TwitterStatuses() As JArray
        If _Data.SelectToken("twitter.statuses") Is Nothing Then _Data("twitter") = New JObject From {{"statuses", New JArray}}
        Return CType(_Data.SelectToken("twitter.statuses"), JArray)
    End Function

    Private Function ScreenName() As String
        Return If(CStr(_Data.SelectToken("twitter.screen_name")), "user")
    End Function

    ''' <summary>
    ''' A stored status in the form the timeline answers with; its photo is served by this server.
    ''' </summary>
    Private Function StatusJson(status As JObject) As JObject
        Dim media As New JArray
        If status("photo") IsNot Nothing Then
            Dim url As String = _Root & "pbs.twimg.com/media/" & CStr(status("photo"))
            media.Add(New JObject From {{"id", status("id")}, {"type", "photo"}, {"media_url", url}, {"media_url_https", url}})
        End If
        Return New JObject From {
            {"id", status("id")}, {"id_str", CStr(status("id"))},
            {"created_at", CDate(status("created_at")).ToUniversalTime.ToString("ddd MMM dd HH:mm:ss +0000 yyyy", System.Globalization.CultureInfo.InvariantCulture)},
            {"text", status("text")}, {"user", New JObject From {{"id", 1}, {"screen_name", status("screen_name")}}},
            {"entities", New JObject From {{"hashtags", New JArray}, {"urls", New JArray}, {"user_mentions", New JArray}, {"media", media}}}}
    End Function

    Private Function OAuthHeader(header As String) As NameValueCollection
        Dim values As New NameValueCollection
        If header IsNot Nothing AndAlso header.StartsWith("OAuth ") Then
            For Each pair As String In header.Substring(6).Split(","c)
                Dim kv As String() = pair.Trim.Split({"="c}, 2)
                If kv.Length = 2 Then values(kv(0)) = Uri.UnescapeDataString(kv(1).Trim(""""c))
            Next
        End If
        Return values
    End Function

#End Region

    Private Function Setting(section As String, name As String, fallback As Integer) As Integer
        Return If(_Data.SelectToken(section & "." & name)?.Value(Of Integer), fallback)
    End Function

    Private Function NewToken(kind As String, seconds As Integer) As String
        Dim value As String = Guid.NewGuid.ToString("N")
        _Tokens(value) = New Token With {.Kind = kind, .Expires = Date.UtcNow.AddSeconds(seconds)}
        Return value
    End Function

    ''' <summary>
    ''' Reads a form or multipart body; a file part is kept in files, with its file name and type in
    ''' form as NAME.filename and NAME.type.
    ''' </summary>
    Private Sub ReadBody(request As HttpListenerRequest, form As NameValueCollection, files As Dictionary(Of String, Byte()))
        If Not request.HasEntityBody Then Exit Sub
        Dim body As New MemoryStream
        request.InputStream.CopyTo(body)
        Dim type As String = If(request.ContentType, "")
        If Not type.StartsWith("multipart/form-data") Then
            form.Add(HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body.ToArray)))
            Exit Sub
        End If
        Dim bytes As Byte() = body.ToArray
        Dim text As String = Encoding.GetEncoding(28591).GetString(bytes)
        Dim boundary As String = "--" & type.Substring(type.IndexOf("boundary=") + 9).Trim(""""c)
        For Each part As String In text.Split({boundary}, StringSplitOptions.None).Skip(1)
            Dim split As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If split < 0 Then Continue For
            Dim head As String = part.Substring(0, split)
            Dim content As String = part.Substring(split + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Dim name As String = Field(head, "name")
            If Field(head, "filename") Is Nothing Then
                form(name) = Encoding.UTF8.GetString(Encoding.GetEncoding(28591).GetBytes(content))
            Else
                files(name) = Encoding.GetEncoding(28591).GetBytes(content)
                form(name & ".filename") = Field(head, "filename")
                form(name & ".type") = head.Substring(head.IndexOf("Content-Type:") + 13).Trim
            End If
        Next
    End Sub

    Private Function Field(head As String, name As String) As String
        Dim match = RegularExpressions.Regex.Match(head, $"[; ]{name}=""([^""]*)""")
        Return If(match.Success, match.Groups(1).Value, Nothing)
    End Function

    Private Function OneLine(text As String) As String
        Return (text & "").Replace(vbCr, "").Replace(vbLf, "\n")
    End Function

    Private Sub Say(line As String)
        Console.WriteLine(line)
        Console.Out.Flush()
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, type As String, text As String)
        Reply(context, status, type, Encoding.UTF8.GetBytes(text))
    End Sub

    Private Sub Reply(context As HttpListenerContext, status As Integer, type As String, bytes As Byte())
        context.Response.StatusCode = status
        context.Response.ContentType = type & If(type.StartsWith("text") OrElse type.EndsWith("json"), "; charset=utf-8", "")
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

End Module
